Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property DefaultFadeIn() As Double
            Get
                Return CType(Me("DefaultFadeIn"),Double)
            End Get
            Set
                Me("DefaultFadeIn") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property DefaultFadeOut() As Double
            Get
                Return CType(Me("DefaultFadeOut"),Double)
            End Get
            Set
                Me("DefaultFadeOut") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property DefaultVolume() As Single
            Get
                Return CType(Me("DefaultVolume"),Single)
            End Get
            Set
                Me("DefaultVolume") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property DefaultDelay() As Double
            Get
                Return CType(Me("DefaultDelay"),Double)
            End Get
            Set
                Me("DefaultDelay") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Nothing")>  _
        Public Property DefaultAfterAction() As Global.Q2Q.Cues.CueActions
            Get
                Return CType(Me("DefaultAfterAction"),Global.Q2Q.Cues.CueActions)
            End Get
            Set
                Me("DefaultAfterAction") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("StopSpecificCue")>  _
        Public Property DefaultTransportCueAction() As Global.Q2Q.Cues.TransportActions
            Get
                Return CType(Me("DefaultTransportCueAction"),Global.Q2Q.Cues.TransportActions)
            End Get
            Set
                Me("DefaultTransportCueAction") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Nothing")>  _
        Public Property DefaultTransportCueAfterAction() As Global.Q2Q.Cues.CueActions
            Get
                Return CType(Me("DefaultTransportCueAfterAction"),Global.Q2Q.Cues.CueActions)
            End Get
            Set
                Me("DefaultTransportCueAfterAction") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public Property DefaultTransportAutoPanDuration() As Double
            Get
                Return CType(Me("DefaultTransportAutoPanDuration"),Double)
            End Get
            Set
                Me("DefaultTransportAutoPanDuration") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public Property DefaultTransportAutoFadeDuration() As Double
            Get
                Return CType(Me("DefaultTransportAutoFadeDuration"),Double)
            End Get
            Set
                Me("DefaultTransportAutoFadeDuration") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("8080")>  _
        Public Property PortNumber() As Integer
            Get
                Return CType(Me("PortNumber"),Integer)
            End Get
            Set
                Me("PortNumber") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("12")>  _
        Public Property DefaultCueFontSize() As Double
            Get
                Return CType(Me("DefaultCueFontSize"),Double)
            End Get
            Set
                Me("DefaultCueFontSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DebugVerbose() As Boolean
            Get
                Return CType(Me("DebugVerbose"),Boolean)
            End Get
            Set
                Me("DebugVerbose") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property EnableRemoteServer() As Boolean
            Get
                Return CType(Me("EnableRemoteServer"),Boolean)
            End Get
            Set
                Me("EnableRemoteServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property KeepBackupPackage() As Boolean
            Get
                Return CType(Me("KeepBackupPackage"),Boolean)
            End Get
            Set
                Me("KeepBackupPackage") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property OnlyAllowPackages() As Boolean
            Get
                Return CType(Me("OnlyAllowPackages"),Boolean)
            End Get
            Set
                Me("OnlyAllowPackages") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ShowConsole() As Boolean
            Get
                Return CType(Me("ShowConsole"),Boolean)
            End Get
            Set
                Me("ShowConsole") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ShowGoAndVolume() As Boolean
            Get
                Return CType(Me("ShowGoAndVolume"),Boolean)
            End Get
            Set
                Me("ShowGoAndVolume") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Wave")>  _
        Public Property PlayerType() As Global.Q2Q.Audio.Players.PlayerTypes
            Get
                Return CType(Me("PlayerType"),Global.Q2Q.Audio.Players.PlayerTypes)
            End Get
            Set
                Me("PlayerType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("300")>  _
        Public Property PlayerLatency() As Integer
            Get
                Return CType(Me("PlayerLatency"),Integer)
            End Get
            Set
                Me("PlayerLatency") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property AsioDriverIndex() As Integer
            Get
                Return CType(Me("AsioDriverIndex"),Integer)
            End Get
            Set
                Me("AsioDriverIndex") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property WaveFormResolution() As Integer
            Get
                Return CType(Me("WaveFormResolution"),Integer)
            End Get
            Set
                Me("WaveFormResolution") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property MasterVolume() As Single
            Get
                Return CType(Me("MasterVolume"),Single)
            End Get
            Set
                Me("MasterVolume") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Light")>  _
        Public Property Theme() As String
            Get
                Return CType(Me("Theme"),String)
            End Get
            Set
                Me("Theme") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>  _
        Public Property LastGoTime() As Date
            Get
                Return CType(Me("LastGoTime"),Date)
            End Get
            Set
                Me("LastGoTime") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100,100")>  _
        Public Property DesignWindowPosition() As Global.System.Windows.Point
            Get
                Return CType(Me("DesignWindowPosition"),Global.System.Windows.Point)
            End Get
            Set
                Me("DesignWindowPosition") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1024,768")>  _
        Public Property DesignWindowSize() As Global.System.Windows.Size
            Get
                Return CType(Me("DesignWindowSize"),Global.System.Windows.Size)
            End Get
            Set
                Me("DesignWindowSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Normal")>  _
        Public Property DesignWindowState() As Global.System.Windows.WindowState
            Get
                Return CType(Me("DesignWindowState"),Global.System.Windows.WindowState)
            End Get
            Set
                Me("DesignWindowState") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SettingsManageabilityAttribute(Global.System.Configuration.SettingsManageability.Roaming)>  _
        Public Property RecentProjects() As Global.Q2Q.Shows.RecentShowsList
            Get
                Return CType(Me("RecentProjects"),Global.Q2Q.Shows.RecentShowsList)
            End Get
            Set
                Me("RecentProjects") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column0Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column0Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column0Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column1Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column1Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column1Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column2Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column2Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column2Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column3Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column3Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column3Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column4Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column4Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column4Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column5Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column5Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column5Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column6Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column6Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column6Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column7Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column7Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column7Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column8Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column8Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column8Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column9Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column9Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column9Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column10Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column10Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column10Width") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("100")>  _
        Public Property Column11Width() As Global.System.Windows.GridLength
            Get
                Return CType(Me("Column11Width"),Global.System.Windows.GridLength)
            End Get
            Set
                Me("Column11Width") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.Q2Q.My.MySettings
            Get
                Return Global.Q2Q.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
