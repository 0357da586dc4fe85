Namespace Controls
Partial Public Class CueList
    
    '''<summary>
    '''CueListControl Name field
    '''</summary>
    Friend WithEvents CueListControl As Global.Q2Q.Controls.CueList
    
    '''<summary>
    '''Cues Name field
    '''</summary>
    Friend WithEvents Cues As Global.System.Windows.Controls.ListView
End Class
End Namespace
