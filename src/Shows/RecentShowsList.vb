' Remembers up to four recently opened show paths in four string slots, newest in Project1, and
' turns one slot into a WPF menu item. AddProject reorders the slots on each open, Items reads
' them back without blanks, and GetMenuItem builds the menu entry for one slot. XML serialization
' writes only the four slot properties, because Items is computed from them.
Imports System.Windows.Controls

Namespace Shows
    <Serializable()> _
    Public Class RecentShowsList

        Public Property Project1 As String = ""
        Public Property Project2 As String = ""
        Public Property Project3 As String = ""
        Public Property Project4 As String = ""

        ''' <summary>
        ''' The recent show paths, newest first, without the empty slots.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property Items As List(Of String)
            Get
                ' Slot order is kept, so an empty middle slot just closes the gap. When all four
                ' slots are empty the result is an empty list.
                Return New List(Of String)({Project1, Project2, Project3, Project4}).Where(Function(p) p <> "").ToList
            End Get
        End Property

        ''' <summary>
        ''' Moves PL to the front and shifts the slots that were ahead of it down by one. With slots
        ''' A,B,C,D, adding C gives C,A,B,D, and adding a new E gives E,A,B,C, so D is dropped. A PL
        ''' equal to Project4 takes the full shift, so it ends up only in Project1.
        ''' </summary>
        Public Sub AddProject(PL As String)
            If PL = Project1 Then Exit Sub
            If PL = Project2 Then
                Project2 = Project1
                Project1 = PL
                Exit Sub
            End If
            If PL = Project3 Then
                Project3 = Project2
                Project2 = Project1
                Project1 = PL
                Exit Sub
            End If
            Project4 = Project3
            Project3 = Project2
            Project2 = Project1
            Project1 = PL
        End Sub

        ''' <summary>
        ''' Returns Nothing when slot i (1 to 4) is empty, and a MenuItem with no header or tag for
        ''' any other i. Tag keeps the full path, while the header shows at most its last 35
        ''' characters: a 50-character path becomes "..." followed by characters 16 to 50.
        ''' </summary>
        Public Function GetMenuItem(i As Integer) As MenuItem
            Dim MI As New MenuItem
            Select Case i
                Case 1
                    If Project1 = "" Then Return Nothing
                    If Project1.Length > 35 Then
                        MI.Header = "..." & Project1.Substring(Project1.Length - 35)
                    Else
                        MI.Header = Project1
                    End If
                    MI.Tag = Project1
                Case 2
                    If Project2 = "" Then Return Nothing
                    If Project2.Length > 35 Then
                        MI.Header = "..." & Project2.Substring(Project2.Length - 35)
                    Else
                        MI.Header = Project2
                    End If
                    MI.Tag = Project2
                Case 3
                    If Project3 = "" Then Return Nothing
                    If Project3.Length > 35 Then
                        MI.Header = "..." & Project3.Substring(Project3.Length - 35)
                    Else
                        MI.Header = Project3
                    End If
                    MI.Tag = Project3
                Case 4
                    If Project4 = "" Then Return Nothing
                    If Project4.Length > 35 Then
                        MI.Header = "..." & Project4.Substring(Project4.Length - 35)
                    Else
                        MI.Header = Project4
                    End If
                    MI.Tag = Project4
            End Select
            Return MI
        End Function
    End Class
End Namespace
