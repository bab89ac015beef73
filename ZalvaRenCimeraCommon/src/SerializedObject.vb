' Represents one object in the bracketed text format: a class name, an optional serialized base
' part, and an ordered list of values that are strings or nested SerializedObjects. Serializable
' classes build one from their fields, and read the fields back by position with GetString, GetSO
' and the other getters. ToString writes the class name as field 1 and the base part as field 2,
' left empty when absent, then one field per value. The string constructor reverses this and
' treats a value field whose content starts with an unescaped "[" as a child object. Text starting
' with ChrW(1) is read by DeSerializeOldStyle instead.
Option Explicit On
Public Class SerializedObject : Inherits SerializedBase

    Private mstrClassName As String
    ''' <summary>
    ''' Stays Nothing when field 2 of the parsed text is empty; ToString then writes "[]" in its
    ''' place.
    ''' </summary>
    Private mzSerializedBaseClass As SerializedObject
    ''' <summary>
    ''' Holds only Strings and SerializedObjects, because Add converts every other input and the
    ''' parsers add nothing else.
    ''' </summary>
    Private mzValues As ArrayList

    Private Sub New()
        MyBase.New()
        mzValues = New ArrayList
    End Sub

    ''' <summary>
    ''' Each value goes through Add, so objects are serialized and Nothing is stored as "" at
    ''' construction time.
    ''' </summary>
    Public Sub New(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As SerializedObject, ByVal ParamArray roValues() As Object)
        Me.New()
        mstrClassName = rstrClassName
        mzSerializedBaseClass = rzSerializedBaseClass
        For Each lo As Object In roValues
            Me.Add(lo)
        Next
    End Sub

    Public Sub New(ByVal rstrSerializedString As String)
        ' base constructor
        Me.New()

        If rstrSerializedString.StartsWith(START_FIELD_CHAR_OLD_FORMAT) Then
            DeSerializeOldStyle(rstrSerializedString)
            Exit Sub
        End If

        Dim mcaTrueSerializedString() As Char = rstrSerializedString.ToCharArray
        ' Counts the header fields: 1 means the class name is next, 2 the base part, and from 3 on
        ' every closed field becomes a value.
        Dim mintFieldCount As Int32 = 1
        Dim mintState As Int32 = 0 ' starting state 
        Dim mzStringBuilder As New Text.StringBuilder
        For ii As Int32 = 0 To mcaTrueSerializedString.Length - 1
            Dim lc As Char = mcaTrueSerializedString(ii)
            Dim lcIsEscapeChar As Boolean = False
            ' Consumes the escape character together with the next character, so an escaped "[" or
            ' "]" can neither start nor end a field.
            If lc = ESCAPE_CHAR Then
                lcIsEscapeChar = True
                ii = ii + 1
                lc = mcaTrueSerializedString(ii)
            End If
            Select Case mintState
                Case 0
                    If Not lcIsEscapeChar AndAlso lc = START_FIELD_CHAR Then
                        mintState = 1
                    Else
                        If lc = " "c Then
                            ' OK
                        Else
                            Throw New BadSerializedDataException
                        End If
                    End If
                Case 1
                    If Not lcIsEscapeChar AndAlso lc = END_FIELD_CHAR Then
                        Select Case mintFieldCount
                            Case 1
                                ' The class name is taken raw, without de-escaping, because
                                ' ToString also writes it raw.
                                mstrClassName = mzStringBuilder.ToString
                                mintFieldCount += 1
                            Case 2
                                ' An empty base field leaves mzSerializedBaseClass as Nothing;
                                ' otherwise the kept raw text, escapes included, is parsed again
                                ' as a whole object.
                                If mzStringBuilder.Length > 0 Then
                                    mzSerializedBaseClass = New SerializedObject _
                                                        (mzStringBuilder.ToString)
                                End If
                                mintFieldCount += 1
                            Case Else
                                ' A child object's text always begins with an unescaped "[", while
                                ' an escaped string value begins with "/". A value "[x" is written
                                ' as "[/[x]"; its content "/[x" fails this test and de-escapes to
                                ' "[x". An empty field "[]" yields "".
                                If mzStringBuilder.Length > 0 AndAlso mzStringBuilder.Chars(0) = START_FIELD_CHAR Then
                                    mzValues.Add(New SerializedObject(mzStringBuilder.ToString))
                                Else
                                    mzValues.Add(DeEscapeString(mzStringBuilder))
                                End If
                        End Select
                        mzStringBuilder = New Text.StringBuilder
                        mintState = 0
                    Else
                        If lcIsEscapeChar Then
                            mzStringBuilder.Append(ESCAPE_CHAR)
                        End If
                        mzStringBuilder.Append(lc)
                        If Not lcIsEscapeChar AndAlso lc = START_FIELD_CHAR Then
                            mintState = 2
                        End If
                    End If
                Case Else
                    If lcIsEscapeChar Then
                        mzStringBuilder.Append(ESCAPE_CHAR)
                    End If
                    mzStringBuilder.Append(lc)
                    If Not lcIsEscapeChar Then
                        If lc = START_FIELD_CHAR Then
                            mintState += 1
                        ElseIf lc = END_FIELD_CHAR Then
                            mintState -= 1
                        End If
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Uses the same field layout as the escaped parser, with ChrW(1)/ChrW(2) as delimiters and no
    ''' escaping. A value counts as a child when its content starts with ChrW(1), and strings are
    ''' stored exactly as read.
    ''' </summary>
    Public Sub DeSerializeOldStyle(ByVal rstrSerializedString As String)
        ' This method implements the old style serialization method,
        ' where each field is enclosed by START_FIELD_CHAR_OLD_FORMAT and END_FIELD_CHAR_OLD_FORMAT without escaping.
        Dim mcaTrueSerializedString() As Char = rstrSerializedString.ToCharArray
        Dim mintState As Int32 = 0 ' starting state 
        Dim mintFieldCount As Int32 = 1
        Dim mzStringBuilder As New Text.StringBuilder
        For Each c As Char In mcaTrueSerializedString
            Select Case mintState
                Case 0
                    If c = START_FIELD_CHAR_OLD_FORMAT Then
                        mintState = 1
                    ElseIf c = " "c Then
                        ' OK
                    Else
                        Throw New BadSerializedDataException
                    End If
                Case 1
                    If c = END_FIELD_CHAR_OLD_FORMAT Then
                        Select Case mintFieldCount
                            Case 1
                                mstrClassName = mzStringBuilder.ToString
                                mintFieldCount += 1
                            Case 2
                                If mzStringBuilder.Length > 0 Then
                                    mzSerializedBaseClass = New SerializedObject(mzStringBuilder.ToString)
                                End If
                                mintFieldCount += 1
                            Case Else
                                If mzStringBuilder.Length > 0 AndAlso mzStringBuilder.Chars(0) = START_FIELD_CHAR_OLD_FORMAT Then
                                    mzValues.Add(New SerializedObject(mzStringBuilder.ToString))
                                Else
                                    mzValues.Add(mzStringBuilder.ToString)
                                End If
                        End Select
                        mzStringBuilder = New Text.StringBuilder
                        mintState = 0
                    Else
                        mzStringBuilder.Append(c)
                        If c = START_FIELD_CHAR_OLD_FORMAT Then
                            mintState = 2
                        End If
                    End If
                Case Else
                    mzStringBuilder.Append(c)
                    If c = START_FIELD_CHAR_OLD_FORMAT Then
                        mintState += 1
                    ElseIf c = END_FIELD_CHAR_OLD_FORMAT Then
                        mintState -= 1
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' For example, a MemberGroupPair("u1","g1") serializes to "[MemberGroupPair][][U1][G1]": the
    ''' class name, an empty base field, then the two values. Child objects are written unescaped so
    ''' that the parser can detect and recurse into them.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' serialize everything:
        Dim mzResult As New Text.StringBuilder
        Dim mstrSerializedBaseClass As String = ""
        If mzSerializedBaseClass IsNot Nothing Then
            mstrSerializedBaseClass = mzSerializedBaseClass.ToString
        End If
        mzResult.Append(START_FIELD_CHAR & mstrClassName & END_FIELD_CHAR & _
                  START_FIELD_CHAR & mstrSerializedBaseClass & END_FIELD_CHAR)
        For Each lo As Object In mzValues
            Select Case True
                Case TypeOf lo Is SerializedObject
                    Dim lzSO As SerializedObject = CType(lo, SerializedObject)
                    mzResult.Append(START_FIELD_CHAR)
                    mzResult.Append(lzSO.ToString)
                    mzResult.Append(END_FIELD_CHAR)
                Case TypeOf lo Is String
                    Dim lzString As String = DirectCast(lo, String)
                    mzResult.Append(START_FIELD_CHAR)
                    mzResult.Append(EscapeString(lzString))
                    mzResult.Append(END_FIELD_CHAR)
                Case Else
                    Throw New BadSerializedDataException
            End Select
        Next
        Return mzResult.ToString
    End Function
    Public ReadOnly Property ClassName() As String
        Get
            Return mstrClassName
        End Get
    End Property
    Public ReadOnly Property SerializedBaseClass() As SerializedObject
        Get
            Return mzSerializedBaseClass
        End Get
    End Property
    ''' <summary>
    ''' Nothing becomes "" and strings are stored as given. An ICimeraSerializable is serialized
    ''' now, so later changes to that object are not reflected. Any other value is converted with
    ''' CStr, for example True becomes "True" and 5 becomes "5".
    ''' </summary>
    Public Sub Add(ByVal roValue As Object)
        Select Case True
            Case roValue Is Nothing
                mzValues.Add("")
            Case TypeOf roValue Is String
                mzValues.Add(DirectCast(roValue, String))
            Case TypeOf roValue Is ICimeraSerializable
                mzValues.Add(CType(roValue, ICimeraSerializable).SerializeObject)
            Case Else
                mzValues.Add(CStr(roValue))
        End Select
    End Sub
    ''' <summary>
    ''' DirectCast throws InvalidCastException when the value at this index is a child object; use
    ''' GetSO for those.
    ''' </summary>
    Public Function GetString(ByVal rintIndex As Int32) As String
        If mzValues(rintIndex) Is Nothing Then
            Return ""
        Else
            Return DirectCast(mzValues(rintIndex), String)
        End If
    End Function
    Public Function GetInt(ByVal rintIndex As Int32) As Int32
        If mzValues(rintIndex) Is Nothing Then
            Return 0
        Else
            Return CInt(mzValues(rintIndex))
        End If
    End Function
    Public Function GetLong(ByVal rintIndex As Int32) As Long
        If mzValues(rintIndex) Is Nothing Then
            Return 0
        Else
            Return CLng(mzValues(rintIndex))
        End If
    End Function
    ''' <summary>
    ''' CBool reads back the text that Add produced with CStr, so True, stored as "True", returns
    ''' True.
    ''' </summary>
    Public Function GetBool(ByVal rintIndex As Int32) As Boolean
        If mzValues(rintIndex) Is Nothing Then
            Return False
        Else
            Return CBool(mzValues(rintIndex))
        End If
    End Function
    Public Function GetSO(ByVal rintIndex As Int32) As SerializedObject
        If mzValues(rintIndex) Is Nothing Then
            Return Nothing
        Else
            Return CType(mzValues(rintIndex), SerializedObject)
        End If
    End Function
    ''' <summary>
    ''' IsNull returns true when value at index is "" - used for ReadPermittedBucketsAndItemTypes 
    ''' just before expansion in the 6.3.0 version of Cimera
    ''' </summary>
    Public Function IsNull(ByVal rintIndex As Int32) As Boolean
        ' An index past the end counts as null, so readers can check for fields that older text
        ' lacks. An empty string also counts, which lets a caller check before GetSO on a value
        ' that was Nothing when added.
        If rintIndex >= mzValues.Count Then
            Return True
        Else
            Return TypeOf (mzValues(rintIndex)) Is String AndAlso DirectCast(mzValues(rintIndex), String) = ""
        End If
    End Function

    Public Function Count() As Int32
        Return mzValues.Count
    End Function

End Class
