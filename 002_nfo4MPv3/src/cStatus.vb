''' <summary>
''' Mutable holders: cStatus carries progress text, percentages and current task labels; cRefresh
''' flags whether images or NFO need refreshing.
''' </summary>
Class cStatus
    Public Text As String = ""
    Public Percent As Double = 0.0R
    Public OnePercent As Double = 0.0R
    Public ToDo As String = ""
    Public Typ As String = ""
    Public File As String
    Public Endtime As String = ""
    Public Runtime As String = ""
End Class

Class cRefresh
    Public Property Images As Boolean = False
    Public Property NFO As Boolean = False
End Class
