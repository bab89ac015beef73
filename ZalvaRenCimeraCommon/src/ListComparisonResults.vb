''' <summary>
''' Holds the outcome of comparing two string lists as three public sets: additions, deletions and
''' matches. Matches play no part in IsSame or DifferencesCount, so the lists count as the same when
''' both additions and deletions are empty; for example, 2 additions and 1 deletion give a
''' DifferencesCount of 3. The generic class and StringsListComparisonResults behave identically,
''' the generic one accepting any type derived from Strings.
''' </summary>
Public Class ListComparisonResults(Of t As Strings)
    Public Additions As t
    Public Deletions As t
    Public Matches As t

    Public Sub New(ByVal rzAdditions As t, ByVal rzDeletions As t, ByVal rzMatches As t)
        Additions = rzAdditions
        Deletions = rzDeletions
        Matches = rzMatches
    End Sub

    Public Function IsSame() As Boolean
        Return Additions.Count = 0 AndAlso Deletions.Count = 0
    End Function

    Public Function DifferencesCount() As Integer
        Return Additions.Count + Deletions.Count
    End Function
End Class

Public Class StringsListComparisonResults
    Public Additions As Strings
    Public Deletions As Strings
    Public Matches As Strings

    Public Sub New(ByVal rzAdditions As Strings, ByVal rzDeletions As Strings, ByVal rzMatches As Strings)
        Additions = rzAdditions
        Deletions = rzDeletions
        Matches = rzMatches
    End Sub

    Public Function IsSame() As Boolean
        Return Additions.Count = 0 AndAlso Deletions.Count = 0
    End Function

    Public Function DifferencesCount() As Integer
        Return Additions.Count + Deletions.Count
    End Function
End Class
