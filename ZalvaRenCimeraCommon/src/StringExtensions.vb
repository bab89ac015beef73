' Extension methods on String used throughout the program: case-aware replace and contains,
' null-to-empty helpers, control-character cleanup, SQL identifier sanitising, truncation with
' ellipses, regex splitting, numeric-suffix splitting, and object-ID prefix lookup. Most members
' stand alone. ToValidSqlObjectBracketedName builds on ToValidSqlObjectName, ToUpperIfNotNull
' builds on EmptyIfNull, and the object-ID validity checks delegate to CimeraObject. RegExResults
' and PrefixAndNumericSuffix only carry the results of the two split methods.
Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices

Public Module StringExtensions

#Region " Replace "

    <Extension()>
    Function Replace(ByVal this As String,
                     ByVal oldValue As String,
                     ByVal newValue As String,
                     ByVal comparisonType As StringComparison) As String

        ' Null or empty input, an empty search string, or a replacement equal to the search string
        ' under the given comparison returns the input unchanged.
        If String.IsNullOrEmpty(this) OrElse
           String.IsNullOrEmpty(oldValue) OrElse
           oldValue.Equals(newValue, comparisonType) Then
            Return this
        End If

        Dim lintStartIndex As Integer = 0
        Dim lintIndex As Integer = this.IndexOf(oldValue, lintStartIndex, comparisonType)

        While lintIndex <> -1
            ' Removing and inserting at the match position makes case-insensitive replacement
            ' possible: "aXbxc" with "x" to "-" under OrdinalIgnoreCase gives "a-b-c".
            this = this.Remove(lintIndex, oldValue.Length).
                        Insert(lintIndex, newValue)
            ' Searching resumes after the inserted text, so a replacement that contains the search
            ' string is not matched again: replacing "a" with "aa" in "a" gives "aa" and stops.
            lintStartIndex = lintIndex + newValue.Length
            lintIndex = this.IndexOf(oldValue, lintStartIndex, comparisonType)
        End While

        Return this
    End Function

    ''' <summary>
    ''' The three-argument form is Visual Basic's Replace, which files in this namespace call
    ''' unqualified; without it the overload above would hide it.
    ''' </summary>
    <Extension()>
    Function Replace(ByVal this As String,
                     ByVal oldValue As String,
                     ByVal newValue As String) As String
        Return Microsoft.VisualBasic.Strings.Replace(this, oldValue, newValue)
    End Function
#End Region

    <Extension()>
    Function Contains(ByVal this As String,
                      ByVal value As String,
                      ByVal comparisonType As StringComparison) As Boolean
        ' Null or empty input returns False, even when value is empty.
        If String.IsNullOrEmpty(this) Then
            Return False
        Else
            Return this.IndexOf(value, comparisonType) >= 0
        End If
    End Function

    <Extension>
    Public Function EmptyIfNull(this As String) As String
        If this Is Nothing Then
            Return ""
        Else
            Return this
        End If
    End Function

    <Extension>
    Public Function ToUpperIfNotNull(this As String) As String
        ' Null becomes ""; otherwise ToUpper with no arguments applies current-culture casing.
        Return this.EmptyIfNull.ToUpper
    End Function

    <Extension()>
    Public Function RemoveControlChars(this As String) As String
        ' Each CR-LF pair is first collapsed to one space, so "a" CR-LF "b" becomes "a b" and not
        ' two spaces; then every remaining character below a space, tabs included, becomes a
        ' space.
        Dim lachrConvertedStr As Char() = this.Replace(vbCrLf, " ").ToCharArray
        For lintNdx As Integer = 0 To lachrConvertedStr.Length - 1
            If lachrConvertedStr(lintNdx) < " "c Then
                lachrConvertedStr(lintNdx) = " "c
            End If
        Next
        Return New String(lachrConvertedStr)
    End Function


    <Extension()>
    Public Function ToValidSqlObjectBracketedName(ByVal this As String) As String
        ' Example: "WKS-1234" becomes "[WKS_1234]".
        Return "[" & this.ToValidSqlObjectName & "]"
    End Function

    <Extension()>
    Public Function ToValidSqlObjectName(ByVal this As String) As String
        Dim lstrRet As String = this

        ' Remove certain characters with _
        lstrRet = lstrRet.Replace("-"c, "_"c)
        lstrRet = lstrRet.Replace(" "c, "_"c)

        ' Replace all remaining disallowed chars with _
        Dim lachr As Char() = lstrRet.ToCharArray

        For lintNdx As Integer = 0 To lachr.Length - 1
            Dim lfAllowed As Boolean = True

            ' Because lfAllowed is True, each test passes only when its condition is False. A
            ' character is therefore replaced unless it is a letter or digit, "@", "$", "_", or
            ' "#" at a position other than the first.
            If lfAllowed <> Char.IsLetterOrDigit(lachr(lintNdx)) AndAlso
               lfAllowed <> (lachr(lintNdx) = "@"c) AndAlso
               lfAllowed <> (lachr(lintNdx) = "$"c) AndAlso
               lfAllowed <> (lachr(lintNdx) = "_"c) AndAlso
               lfAllowed <> ((lachr(lintNdx) = "#"c) AndAlso (lintNdx > 0)) Then
                lachr(lintNdx) = "_"c
            End If

        Next
        lstrRet = New String(lachr)

        ' If start of object name is a number, add _ at beginning.
        ' This wll concern only things like WKS-1234
        If lstrRet.Length > 0 AndAlso IsNumeric(lstrRet.Substring(0, 1)) Then
            lstrRet = "_" & lstrRet
        End If

        ' Remove any occurances of __
        Do While lstrRet.Contains("__")
            lstrRet = lstrRet.Replace("__", "_")
        Loop

        ' Remove any trailing __
        lstrRet = lstrRet.TrimEnd("_"c)

        Return lstrRet
    End Function

    <Extension()>
    Function TruncateWithEllipses(this As String,
                                  ByVal rintMaxLength As Integer) As String

        ' Once truncation happens the result is at most rintMaxLength characters, but never
        ' shorter than "..." itself: a limit of 2 yields "...".
        If this.Length <= rintMaxLength Then
            ' No truncation required...
            Return this
        Else
            Dim lintMaxLengthExcludingEllipses As Integer = Math.Max(rintMaxLength - 3, 0)
            Return this.Substring(0, lintMaxLengthExcludingEllipses) & "..."
        End If
    End Function

    <Extension()>
    Public Function SplitUsingRegularExpression(this As String, rstrRegularExpression As String) As RegExResults
        Dim lzResult As New RegExResults

        ' classes from System.Text.RegularExpressions namespace
        Dim lzRegEx As New Regex(rstrRegularExpression)
        Dim lzMatches As MatchCollection = lzRegEx.Matches(this)

        ' Trap the case where no matches

        If lzMatches.Count = 0 Then
            ' Even without a match the two lists keep their usual shape: one non-match piece and
            ' one empty match.
            lzResult.NonMatches.Add(this)
            lzResult.Matches.Add("")
            Return lzResult
        End If

        ' Iterate thru the collection of matches
        ' The other thing to be aware of here is that each group match
        ' has a Value property to retrieve the matched value,
        ' an Index property to retrieve the starting position of the match
        ' and a Length property to retrieve the matched length
        Dim lintPrevMatchEnd As Integer = 0

        ' For input "a1b22c" and pattern "\d+", NonMatches becomes "a","b","c" and Matches becomes
        ' "1","22",""; joining NonMatches(i) then Matches(i) in order rebuilds the input.
        For lintNdx As Integer = 0 To lzMatches.Count - 1
            lzResult.NonMatches.Add(this.Substring(lintPrevMatchEnd,
                                          lzMatches.Item(lintNdx).Index - lintPrevMatchEnd))
            lzResult.Matches.Add(lzMatches.Item(lintNdx).Value)
            lintPrevMatchEnd = lzMatches.Item(lintNdx).Index + lzMatches.Item(lintNdx).Length
        Next

        ' And capture last piece to right
        lzResult.NonMatches.Add(this.Substring(lintPrevMatchEnd))
        ' The empty entry keeps Matches the same length as NonMatches, so the lists can be read in
        ' pairs.
        lzResult.Matches.Add("")

        ' Get outta here...
        Return lzResult
    End Function

    <Extension()>
    Public Function SplitNumericSuffix(this As String) As PrefixAndNumericSuffix

        ' Trap special case where nothing passed
        If this = "" Then
            Return New PrefixAndNumericSuffix With {.Prefix = "",
                                                    .NumericSuffix = -1D}
        End If

        ' Find prefix and numeric suffix
        For lintNdx As Integer = this.Length To 1 Step -1
            If Not IsNumeric(this.Substring(lintNdx - 1, 1)) Then
                Dim lzPrefixAndNumericSuffix As New PrefixAndNumericSuffix
                lzPrefixAndNumericSuffix.Prefix = this.Substring(0, lintNdx)

                ' Trap case where no numeric suffix at all
                If lzPrefixAndNumericSuffix.Prefix = this Then
                    ' -1 marks the absence of a suffix, as for "ABC".
                    lzPrefixAndNumericSuffix.NumericSuffix = -1D
                Else
                    lzPrefixAndNumericSuffix.NumericSuffix = CDbl(this.Substring(lintNdx))
                End If

                ' Get outta here...
                Return lzPrefixAndNumericSuffix
            End If
        Next

        ' Trap case where whole thing is numeric
        Return New PrefixAndNumericSuffix With {.Prefix = "",
                                                .NumericSuffix = CDbl(this)}
    End Function

#Region " CimeraObjectID extensions "

    <Extension()>
    Function IsCimeraObjectType(this As String,
                                reCimeraObjectTypeRequired As CimeraObjectType) As Boolean

        Return this.GetCimeraObjectTypeFromObjectId = reCimeraObjectTypeRequired
    End Function

    <Extension()>
    Function GetCimeraObjectTypeFromObjectId(this As String) As CimeraObjectType
        Dim lstrCimeraObjectTypeString As String

        ' Only the text before the first colon is compared, in upper case, so "fld:x" maps to
        ' Field; input without a colon is compared whole, and unknown prefixes map to
        ' UnDefinedObjectType.
        lstrCimeraObjectTypeString = this.ToUpper.Split(":"c)(0)
        Select Case lstrCimeraObjectTypeString
            Case "CI"
                Return CimeraObjectType.CI
            Case "CIS"
                Return CimeraObjectType.CIStem
            Case "CIV"
                Return CimeraObjectType.VersionableCI
            Case "TYP"
                Return CimeraObjectType.ItemType
            Case "LCY"
                Return CimeraObjectType.LifeCycle
            Case "STA"
                Return CimeraObjectType.Status
            Case "LNK"
                Return CimeraObjectType.Link
            Case "VLK"
                Return CimeraObjectType.ValidLink
            Case "USR"
                Return CimeraObjectType.User
            Case "GRP"
                Return CimeraObjectType.Group
            Case "ROL"
                Return CimeraObjectType.Role
            Case "QRY"
                Return CimeraObjectType.UserQuery
            Case "DSH"
                Return CimeraObjectType.Dashboard
            Case "PUG"
                Return CimeraObjectType.PublishingGroup
            Case "PUB"
                Return CimeraObjectType.Publisher
            Case "FLD"
                Return CimeraObjectType.Field
            Case "TAB"
                Return CimeraObjectType.FormSection
            Case "BKT"
                Return CimeraObjectType.Bucket
            Case "JOB"
                Return CimeraObjectType.ScheduledJob
            Case "PRO"
                Return CimeraObjectType.SecurityProfile
            Case "EXT"
                Return CimeraObjectType.ExternalDataSource
            Case "OLK"
                Return CimeraObjectType.OLK
            Case Else
                Return CimeraObjectType.UnDefinedObjectType
        End Select
    End Function

    <Extension()>
    Public Function IsValidCimeraObjectId(this As String) As Boolean
        Return CimeraObject.IsValidCimeraObjectId(this)
    End Function

    <Extension()>
    Public Function IsCimeraSystemObjectId(this As String) As Boolean
        Return CimeraObject.IsCimeraSystemObjectId(this)
    End Function

#End Region

End Module

#Region " RegExResults "

' Holder of results from SplitUsingRegularExpression
Public Class RegExResults
    ''' <summary>
    ''' Matches and NonMatches are parallel lists filled by SplitUsingRegularExpression, with
    ''' NonMatches(i) preceding Matches(i) in the source text.
    ''' </summary>
    Public Matches As New Strings
    Public NonMatches As New Strings
End Class

#End Region

#Region " PrefixAndNumericSuffix "

' Holder of results from SplitNumericSuffix
Public Class PrefixAndNumericSuffix
    Public Prefix As String
    ''' <summary>
    ''' Holds -1 when the text has no numeric suffix.
    ''' </summary>
    Public NumericSuffix As Double
End Class

#End Region
