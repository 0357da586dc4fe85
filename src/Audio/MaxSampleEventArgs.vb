' Carries the minimum and maximum sample values to event handlers. Both values are set only by the
' constructor and are read-only to other code.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders


Namespace Audio
Public Class MaxSampleEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The arguments come in min, max order, the reverse of the assignment order below.
    ''' </summary>
    <DebuggerStepThrough>
    Public Sub New(minValue As Single, maxValue As Single)
        MaxSample = maxValue
        MinSample = minValue
    End Sub

    Public Property MaxSample As Single
        Get
            Return m_MaxSample
        End Get
        Private Set(value As Single)
            m_MaxSample = value
        End Set
    End Property

    Public Property MinSample As Single
        Get
            Return m_MinSample
        End Get
        Private Set(value As Single)
            m_MinSample = value
        End Set
    End Property

    Private m_MaxSample As Single
    Private m_MinSample As Single
End Class
End Namespace
