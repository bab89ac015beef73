Imports ZalvaRen.CimeraWeb.Common

Public Module GeneralCimeraFunctions

    ''' <summary>
    ''' Cimera uses 3 values for a TriState/NullBoolean column; 1, 0, and " " (for null). SqlServer uses 1, 0, and NULL.
    ''' Return the correct value depending on the value passed in
    ''' </summary>
    ''' <param name="roValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CTriState(ByVal roValue As Object) As String

        ' Only values whose string form is exactly "1" or "0" pass through. A Boolean True
        ' becomes "True" and so returns "", the same as null.
        Select Case CStr(roValue)
            Case "1"
                Return "1"
            Case "0"
                Return "0"
            Case Else
                Return ""
        End Select

    End Function

    Public Function CTriState(ByVal rstrValue As String) As ge_TriState

        ' rstrValue must not be Nothing, because ToUpper is called on it. Matching ignores
        ' case, so "true", "True" and "1" all give eTrue.
        Select Case rstrValue.ToUpper
            Case "1", "TRUE"
                Return ge_TriState.eTrue
            Case "0", "FALSE"
                Return ge_TriState.eFalse
            Case Else
                Return ge_TriState.eUndecided
        End Select

    End Function


    Public Function CBoolToInt(ByVal rblnValue As Boolean) As Integer

        If rblnValue Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Function ApplicationVersion() As String

        Dim lzAppVersion As System.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        ' Gives all four parts, e.g. 2.5.0.17.
        Return lzAppVersion.Major & "." & lzAppVersion.Minor & "." & lzAppVersion.Build & "." & lzAppVersion.Revision

    End Function

    ''' <summary>
    ''' Compare two strings that start with characters and end with numbers.
    ''' </summary>
    ''' <param name="strKeyA">The first string, expected to be of form 'Letters-Numbers'</param>
    ''' <param name="strKeyB">The second string</param>
    ''' <returns></returns>
    Public Function CompareStrings_Is_A_gt_B(ByVal strKeyA As String, ByVal strKeyB As String) As Boolean

        ' Splits each key into text runs and digit runs. Segments are compared in pairs, text
        ' by VB string comparison and digits as numbers, so "AB-10" is greater than "AB-9".
        Dim lzRegExA As RegExResults = strKeyA.SplitUsingRegularExpression("[0-9]+")
        Dim lzRegExB As RegExResults = strKeyB.SplitUsingRegularExpression("[0-9]+")
        Try
            For lintScan = 0 To lzRegExA.NonMatches.Count - 1
                If lintScan > lzRegExB.NonMatches.Count - 1 Then
                    ' When every shared segment is equal, A is greater only if it has more
                    ' text runs.
                    Return True  'lzArray A is longer than Array B
                ElseIf (lzRegExA.NonMatches(lintScan)) > (lzRegExB.NonMatches(lintScan)) Then
                    Return True
                ElseIf (lzRegExA.NonMatches(lintScan)) < (lzRegExB.NonMatches(lintScan)) Then
                    Return False
                ElseIf CDbl("0" & lzRegExA.Matches(lintScan)) > CDbl("0" & lzRegExB.Matches(lintScan)) Then
                    Return True
                ElseIf CDbl("0" & lzRegExA.Matches(lintScan)) < CDbl("0" & lzRegExB.Matches(lintScan)) Then
                    Return False
                End If
            Next
            Return False
        Catch ex As Exception
            ' Any exception, such as a key with fewer digit runs than text runs, makes the
            ' result False.
            Return False
        End Try

    End Function

    Public Class ValueAndLinkTargets

        Public Value As String
        Public LinkTargetList As KeyList

    End Class

    ''' <summary>
    ''' The value of a field of rzLiveObject (or the items linked through a link set) formatted for
    ''' export, with rstrFormatOverride in place of the display format; the link targets come back
    ''' in rzLinkTargetList.
    ''' </summary>
    Public Function GetValueFormattedFromLiveObject(ByVal rzLiveObject As LiveObject, ByVal rzCache As CacheBase, ByVal rzObjectBucket As LiveObjects, ByVal rstrFieldID As String, ByVal rstrFormatOverride As String, ByVal rintTruncateValueAtLength As Integer, ByVal rblnTruncateValueAtCRLF As Boolean, ByRef rzLinkTargetList As KeyList) As String
        Dim lzObjectSpecs As New ObjectSpecs
        If rzObjectBucket IsNot Nothing Then
            For Each lzObject As LiveObject In rzObjectBucket
                If TypeOf lzObject Is CIObject Then lzObjectSpecs.AddIfNotPresent(CType(lzObject, CIObject).ToObjectSpec)
            Next
        End If
        Dim lzValue As ValueAndLinkTargets = rzLiveObject.GetValueAndLinkTargets(LiveObject.Format.FormatValueForExport, rzCache, lzObjectSpecs, rstrFieldID, rstrFormatOverride, rintTruncateValueAtLength, rblnTruncateValueAtCRLF)
        rzLinkTargetList = lzValue.LinkTargetList
        Return lzValue.Value
    End Function

End Module
