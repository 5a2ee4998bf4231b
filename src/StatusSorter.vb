''' <summary>
''' Orders Twitter statuses by their Created time for a sort. NewestLast puts the oldest first and
''' NewestFirst the reverse. Equal times compare as 0, and List.Sort is unstable, so the relative
''' order of equal times is not kept.
''' </summary>
Public Class StatusSorter
    Implements IComparer(Of TwitterVB.TwitterStatus)
    Enum SortMethod
        NewestLast = 0
        NewestFirst
    End Enum

    Private _SortOrder

    Public Sub New(ByVal SortOrder As SortMethod)
        _SortOrder = SortOrder
    End Sub

    ''' <summary>
    ''' With x older than y, NewestLast returns -1 and NewestFirst returns 1; any other stored value
    ''' falls through and returns 0.
    ''' </summary>
    Public Function Compare(ByVal x As Quitter.TwitterVB.TwitterStatus, ByVal y As Quitter.TwitterVB.TwitterStatus) As Integer Implements System.Collections.Generic.IComparer(Of Quitter.TwitterVB.TwitterStatus).Compare
        Select Case _SortOrder
            Case SortMethod.NewestLast
                If x.Created > y.Created Then
                    Return 1
                ElseIf x.Created < y.Created Then
                    Return -1
                Else
                    Return 0
                End If
            Case SortMethod.NewestFirst
                If x.Created < y.Created Then
                    Return 1
                ElseIf x.Created > y.Created Then
                    Return -1
                Else
                    Return 0
                End If
        End Select
    End Function
End Class
