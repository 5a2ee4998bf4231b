''' <summary>
''' A named set of accounts, chosen by hot key; statuses match members by ID.
''' </summary>
Public Class Group
    Public Name As String = String.Empty
    Public HotKey As String = String.Empty
    Public Members As New List(Of GroupMember)
End Class

Public Class GroupMember
    Public ScreenName As String = String.Empty
    Public ID As Long
End Class
