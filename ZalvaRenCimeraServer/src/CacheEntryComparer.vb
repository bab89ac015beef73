' Compares a cache update entry's level with a plain level number, so the update list can be
' binary-searched.
Imports System.Collections


Public Class CacheEntryComparer
    Implements IComparer

    Public Overridable Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements IComparer.Compare
        Dim entry1 As CacheUpdate = x
        Dim lintCacheLevel As Int32 = Convert.ToInt32(y)
        Compare = entry1.CacheLevel - lintCacheLevel
    End Function
End Class
