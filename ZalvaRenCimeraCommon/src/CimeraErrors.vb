' Builds a serializable error record, a typed list of such records, and shared factory methods
' that produce each numbered error with its message, diagnostics, return code and reason. Each
' CimeraError records, when it is built, the class and method two stack frames above its
' constructor, the local creation time with its milliseconds held separately, and the machine
' name. Errors round-trip through SerializedObject using a fixed field order. They also pass
' through ISerializable by storing that serialized string under a single key. The list appends
' errors, casts items back to CimeraError and returns the most recently added one.
Imports System.Reflection

''' <summary>
''' Ordered collection of CimeraError objects. Insertion order matters because GetLastError treats
''' the final element as the latest error.
''' </summary>
<Serializable()> _
Public Class CimeraErrors
    Inherits SerializableTypedArrayList

#Region " Constructors "

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Serialization constructor that passes its arguments straight to the base list.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Rebuilds the list from a SerializedObject through the base constructor. NewMember below is
    ''' the override that turns one stored member back into a CimeraError.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

#End Region

    '7.2.3
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        ' Restores one member by building a CimeraError with its index-based constructor, then
        ' appending it through the typed Add.
        Add(New CimeraError(rzSO))
    End Sub


#Region " Properties "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Appends the error and returns the error's RC, not a list position. The value from the base
    ''' Add is discarded, so a caller can pass the result on as the outcome code of the failed
    ''' operation.
    ''' </summary>
    Public Overloads Function Add(ByVal rzError As CimeraError) As Integer
        MyBase.Add(rzError)
        Return rzError.RC
    End Function

#End Region

#Region " Item Methods "

    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As CimeraError
        Get
            ' Shadows the base indexer so callers get a CimeraError directly. CType throws
            ' InvalidCastException if the slot holds an object of another type.
            Return CType(MyBase.Item(rintIndex), CimeraError)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the most recently appended error, at index Count - 1. On an empty list it returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function GetLastError() As CimeraError

        ' Without this check, Count - 1 would be -1 on an empty list, and the indexer would fail.
        If Count = 0 Then
            Return Nothing
        Else
            Return Me.Item(Count - 1)
        End If

    End Function

End Class

''' <summary>
''' Once built, an error does not change: every field is assigned only in a constructor and is
''' exposed through read-only properties.
''' </summary>
<Serializable()> _
Public Class CimeraError
    Implements ICimeraSerializable
    Implements System.Runtime.Serialization.ISerializable

    Public Const RC_SUCCESS As Integer = 0
    Public Const RC_HMSG As Integer = 4
    Public Const ErrorLevel_Warning As Integer = 4

#Region "Properties"

    Private mstrMsgID As String
    Private mstrMsgText As String
    Private mstrDiagInfo As String
    Private mintRC As Integer
    Private mintReason As Integer
    Private mstrClassName As String
    Private mstrMethodName As String
    ''' <summary>
    ''' Creation time is split into a CimeraDateTime plus a separate millisecond count. Both are
    ''' serialized, and CreatedDateTimeToString joins them again for display.
    ''' </summary>
    Private mzCreatedDateTime As CimeraDateTime
    Private mintCreatedMilliseconds As Integer
    Private mstrCreatedOnMachine As String

    ''' <summary>
    ''' Reason values assigned by CIM009 from the exception text. Reason stays 0 when none of the
    ''' known phrases appears.
    ''' </summary>
    Public Const CIM009_TableLocked As Integer = 1
    Public Const CIM009_TableNotFound As Integer = 2
    Public Const CIM009_TimeoutExpired As Integer = 3

#End Region

    'Needed for serialisation
    Protected Sub New()
    End Sub

#Region "Constructors For Specific Errors"

#End Region

    ' 4.4.0
    Public Sub New(ByVal rstrMsgID As String, ByVal rstrMsgText As String, ByVal rstrDiagInfo As String, ByVal rintRC As Integer, _
                   ByVal rintReason As Integer)

        mstrMsgID = rstrMsgID
        mstrMsgText = rstrMsgText
        mstrDiagInfo = rstrDiagInfo
        mintRC = rintRC
        mintReason = rintReason

        ' StackTrace(2) skips this constructor's own frame and the frame of its direct caller.
        ' When a shared factory such as CIM009 builds the error, the recorded issuer is therefore
        ' the code that called the factory, not the factory itself.
        Dim lzMethod As MethodBase = New StackTrace(2).GetFrame(0).GetMethod
        mstrClassName = lzMethod.DeclaringType.Name
        mstrMethodName = lzMethod.Name

        ' Now is read once, so the stored date and the millisecond value come from the same
        ' instant. Two separate reads could fall on either side of a second boundary.
        Dim lzMoment As Date = Now()
        mzCreatedDateTime = New CimeraDateTime(lzMoment, CimeraDateTime.TimeZoneMode.eLocal)
        mintCreatedMilliseconds = lzMoment.Millisecond
        mstrCreatedOnMachine = Environment.MachineName

    End Sub

    ' CIM044
    ' This general-purpose constructor is used whenever a copy of the a Cimera Error is needed: primary uses are:
    ' * Duplicating of errors in multi-transaction context when new transactions start before the old have been fully output;
    ' * When translating an error from one application to another
    Public Sub New(ByVal rzErrorToCopy As CimeraError)
        ' Copies every field, including issuer class, method, creation time and machine. The copy
        ' therefore reports where and when the original was raised, not where it was duplicated,
        ' and no new stack or clock is read.
        mstrMsgID = rzErrorToCopy.MessageID
        mstrMsgText = rzErrorToCopy.MessageText
        mstrDiagInfo = rzErrorToCopy.Diagnostics
        mintRC = rzErrorToCopy.RC
        mintReason = rzErrorToCopy.Reason
        mstrClassName = rzErrorToCopy.ClassName
        mstrMethodName = rzErrorToCopy.MethodName
        mzCreatedDateTime = rzErrorToCopy.CreatedDateTime
        mintCreatedMilliseconds = rzErrorToCopy.CreatedMilliseconds
        mstrCreatedOnMachine = rzErrorToCopy.CreatedOnMachine
    End Sub

#Region " ISerializable Implementation "

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Reads back the single string written under "BASE" by GetObjectData. It then chains to
        ' the SerializedObject constructor, so both serialization routes share one field layout.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Stores the whole SerializeObject output as one string value, not as separate named
        ' entries.
        info.AddValue("BASE", SerializeObject().ToString, GetType(String))
    End Sub

#End Region

#Region " ICimeraSerializable Implementation "

    'Restore an error on deserialisation
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Indexes 0 to 9 must match, in order, the ten values that SerializeObject passes after
        ' the type name and Nothing. Reordering either side without the other puts values into the
        ' wrong fields, or makes the integer parses below fail.
        mstrMsgID = rzSO.GetString(0)
        ' RC, reason and milliseconds come back as text. CType parses them and throws
        ' InvalidCastException if the text is not a valid integer.
        mintRC = CType(rzSO.GetString(1), Integer)
        mintReason = CType(rzSO.GetString(2), Integer)
        mstrMsgText = rzSO.GetString(3)
        mstrDiagInfo = rzSO.GetString(4)
        mstrClassName = rzSO.GetString(5)
        mstrMethodName = rzSO.GetString(6)
        ' Rebuilds the creation time from the string that CimeraDateTime.ToString produced during
        ' SerializeObject.
        mzCreatedDateTime = New CimeraDateTime(rzSO.GetString(7))
        mintCreatedMilliseconds = CType(rzSO.GetString(8), Integer)
        mstrCreatedOnMachine = rzSO.GetString(9)

    End Sub

    ''' <summary>
    ''' Writes the type name, then Nothing, then the fields as message ID, RC, reason, text,
    ''' diagnostics, class, method, creation time string, milliseconds and machine. This is exactly
    ''' the order the SerializedObject constructor reads them back by index.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        '9.2.0 Use ICimeraSerializable to serialize to Serialized Object //CimeraCommand
        Return New SerializedObject(Me.GetType.Name, Nothing, _
                                    mstrMsgID, mintRC, mintReason, mstrMsgText, mstrDiagInfo, _
                                    mstrClassName, mstrMethodName, mzCreatedDateTime.ToString, mintCreatedMilliseconds, _
                                    mstrCreatedOnMachine)
    End Function

#End Region

    Public Overrides Function ToString() As String
        ' Produces one line without diagnostics or time. For example, an RC of 12 with Reason 3
        ' appears as "RC=12-3", followed by the text and "(Issuer: Class::Method)".
        Return mstrMsgID & " RC=" & CType(mintRC, String) & "-" & CType(mintReason, String) & " " & mstrMsgText & " (Issuer: " & mstrClassName & "::" & mstrMethodName & ")"
    End Function

    Public Overloads Function ToString(ByVal rblnIncludeDiagnostics As Boolean, Optional rblnIncludeCreateTime As Boolean = False) As String
        ' Starts from the one-line form, then appends the creation time and the diagnostics, each
        ' on its own line and in that order.
        Dim lstrReturn As String = ToString()
        If rblnIncludeCreateTime Then
            lstrReturn &= String.Format("{0}Created: {1}", vbCrLf, CreatedDateTimeToString)
        End If
        If rblnIncludeDiagnostics Then
            ' In VB, Nothing compares equal to "", so both missing and empty diagnostics add
            ' nothing, not even a trailing line break.
            If Not Me.Diagnostics = "" Then lstrReturn &= String.Format("{0}{1}", vbCrLf, Diagnostics)
        End If
        Return lstrReturn
    End Function

#Region " Properties "

    Public ReadOnly Property MessageID() As String
        Get
            Return mstrMsgID
        End Get
    End Property

    Public ReadOnly Property RC() As Integer
        Get
            Return mintRC
        End Get
    End Property

    Public ReadOnly Property Reason() As Integer
        Get
            Return mintReason
        End Get
    End Property

    Public ReadOnly Property MessageText() As String
        Get
            Return mstrMsgText
        End Get
    End Property

    Public ReadOnly Property Diagnostics() As String
        Get
            Return mstrDiagInfo
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        Get
            Return mstrClassName
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return mstrMethodName
        End Get
    End Property

    Public ReadOnly Property CreatedDateTime As CimeraDateTime
        Get
            Return mzCreatedDateTime
        End Get
    End Property

    Public ReadOnly Property CreatedMilliseconds As Integer
        Get
            Return mintCreatedMilliseconds
        End Get
    End Property

    Public ReadOnly Property CreatedDateTimeToString As String
        Get
            ' Converts the stored time to local time and appends the separately kept milliseconds
            ' padded to three digits. For example, 7 ms gives ".007" and 45 ms gives ".045".
            Return mzCreatedDateTime.ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal).ToString & "." & mintCreatedMilliseconds.ToString.PadLeft(3, "0"c)
        End Get
    End Property

    Public ReadOnly Property CreatedOnMachine() As String
        Get
            Return mstrCreatedOnMachine
        End Get
    End Property

#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Maps a return code to the severity letter used as the last character of message IDs.
    ''' </summary>
    Public Shared Function GetErrorLetterCode(ByVal rintRC As Integer) As Char

        Select Case rintRC
            ' Thresholds are tested from most to least severe, and the first match wins. A code at
            ' or above RC_Severe but below RC_Crash yields "S", and anything below RC_Warning
            ' yields "I". Reordering the cases would change the letters.
            Case Is >= ErrorHandling.RC_Crash
                Return "C"c
            Case Is >= ErrorHandling.RC_Severe
                Return "S"c
            Case Is >= ErrorHandling.RC_Error
                Return "E"c
            Case Is >= ErrorHandling.RC_Warning
                Return "W"c
            Case Else
                Return "I"c
        End Select

    End Function

#End Region

#Region "Common Errors"

	' 4.4.0 
	Public Shared Function CIM001(ByVal rzEx As Exception) As CimeraError
		' The ID suffix comes from GetErrorLetterCode applied to the same RC passed as the fourth
		' argument, so the letter and the severity stay consistent. The full exception text,
		' including its stack, goes into diagnostics.
		Return New CimeraError("CIM001" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Crash), "Unhandled exception occurred", _
						"Exception: " & rzEx.ToString, _
						ErrorHandling.RC_Crash, 0)
	End Function

    ' 4.4.0
    Public Shared Function CIM009(ByVal rstrSql As String, ByVal rstrDbName As String, ByVal rblnOutsideTransaction As Boolean, _
                                  ByVal rintTimeoutSecs As Integer, ByVal rstrDiagnosticInfo As String, ByVal rzEx As Exception) As CimeraError

        Dim lintReason As Integer = 0
        ' The comparisons against this True value work the same as testing each IndexOf result
        ' directly.
        Dim ExpectedToBeTrue As Boolean = True

        ' Phrases are searched case-insensitively, in the order table locked, table not found,
        ' then timeout. A message containing more than one phrase gets the reason of the first
        ' match.
        If ExpectedToBeTrue = (rzEx.Message.IndexOf("already opened exclusively", _
                                                    StringComparison.OrdinalIgnoreCase) >= 0) Then
            lintReason = CIM009_TableLocked
        ElseIf ExpectedToBeTrue = (rzEx.Message.IndexOf("cannot find the input table", _
                                                        StringComparison.OrdinalIgnoreCase) >= 0) Then
            lintReason = CIM009_TableNotFound
        ElseIf ExpectedToBeTrue = (rzEx.Message.IndexOf("Timeout expired", _
                                                        StringComparison.OrdinalIgnoreCase) >= 0) Then
            lintReason = CIM009_TimeoutExpired
        End If

        ' Diagnostics list the database, whether the call ran inside a transaction, the timeout,
        ' the quoted SQL, the caller's info and the exception, one per line. "Part of a
        ' Transaction" prints the negation of rblnOutsideTransaction.
        Return New CimeraError("CIM009" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Severe), "Database call failed", _
                               "Database: " & rstrDbName & vbCrLf & _
                               "Part of a Transaction: " & (Not rblnOutsideTransaction).ToString & vbCrLf & _
                               "Timeout (secs): " & rintTimeoutSecs & vbCrLf & _
                               "Sql: """ & rstrSql & """" & vbCrLf & _
                               "Diagnostic Info: " & rstrDiagnosticInfo & vbCrLf & _
                               "Exception: " & rzEx.ToString, _
                               ErrorHandling.RC_Severe, lintReason)
    End Function

    ' 4.0
    Public Shared Function CIM010(ByVal rstrConfigFilePath As String, ByVal rzEx As Exception) As CimeraError
        ' The message names the file path, so the user can see which file needs write access.
        Return New CimeraError("CIM010" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "Insufficient access to save Cimera configuration file. Either restart Cimera Server Utilities using '" & _
                            "Run as Administrator' or ensure user has write access to file: " & rstrConfigFilePath, _
                            "Exception: " & rzEx.ToString, ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM030() As CimeraError
        ' This factory and several below hard-code the letter suffix in the ID. Changing the RC
        ' passed here would not update the letter the way GetErrorLetterCode does elsewhere.
        Return New CimeraError("CIM030S", "Error connecting to database - DBInfo not set", "", _
                               ErrorHandling.RC_Severe, 0)
    End Function

    ' 4.4.0
    Public Shared Function CIM031(ByVal rzDbInfo As DbInfo, ByVal rstrUserId As String, ByVal rstrConfigSetting As String, _
                                  ByVal rzEx As Exception) As CimeraError
        ' Each diagnostic line ends with a line break except the final exception line. The
        ' database name appears in the message, and its detail string appears in the diagnostics.
        Return New CimeraError("CIM031S", String.Format("Error connecting to database '{0}'", rzDbInfo.Name), _
                               String.Format("Database: {0}{1}", rzDbInfo.ToDetailString, vbCrLf) & _
                               String.Format("UserId: {0}{1}", rstrUserId, vbCrLf) & _
                               String.Format("App Config Setting: {0}{1}", rstrConfigSetting, vbCrLf) & _
                               String.Format("Exception: {0}", rzEx.ToString), _
                               ErrorHandling.RC_Severe, 0)
    End Function

    ' 4.2.0
    Public Shared Function CIM032() As CimeraError
        ' Reported at warning level and with no diagnostics, because the message itself says the
        ' transaction was rolled back.
        Return New CimeraError("CIM032W", "Database disconnected whilst transaction in progress. Transaction rolled back", "",
                               ErrorHandling.RC_Warning, 0)
    End Function

    ' 4.2.0
    Public Shared Function CIM033(ByVal rzDbInfo As DbInfo, ByVal rzEx As Exception) As CimeraError
        ' Diagnostics start with the exception's type name, followed by its full ToString output.
        Return New CimeraError("CIM033S", "Error disconnecting from database '" & rzDbInfo.Name & "'", rzEx.GetType.Name & ": " & rzEx.ToString, _
                               ErrorHandling.RC_Severe, 0)
    End Function

    ' 4.4.0
    Public Shared Function CIM034(ByVal rzEx As Exception) As CimeraError
        Return New CimeraError("CIM034S", "Failed to start database transaction", _
                               "Exception: " & rzEx.ToString, ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM035(ByVal rzEx As Exception) As CimeraError
        Return New CimeraError("CIM035S", "Error occurred when rolling back database transaction", _
                                 "Exception: " & rzEx.ToString, ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM036(ByVal rzEx As Exception) As CimeraError
        Return New CimeraError("CIM036S", "Error occurred when committing database transaction", _
                                  "Exception: " & rzEx.ToString, ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM037() As CimeraError
        ' Rollback and commit without a started transaction are severe, carry no diagnostics, and
        ' have Reason 0.
        Return New CimeraError("CIM037S", "Attempted to rollback a database transaction but one had not been started", _
                                "", ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM038() As CimeraError
        Return New CimeraError("CIM038S", "Attempted to commit a database transaction but one had not been started", _
                                "", ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM039(ByVal rstrConfigSetting As String) As CimeraError
        ' The configuration setting name is placed inside the message text itself, so it appears
        ' even when ToString is called without diagnostics.
        Return New CimeraError("CIM039E", String.Format("No credentials supplied [App Config Setting: {0}]. " & _
                                                        "Credentials are required for connecting to SQL Server and " & _
                                                        "Oracle databases", rstrConfigSetting),
                               "", ErrorHandling.RC_Error, 0)
    End Function

#End Region


    ' Broadband Errors

    ' 3.4.0

    Public Shared Function CIM051(ByVal rstrTargetCI As String, ByVal rstrStatus As String, ByVal rstrValidLink As String, _
                           ByVal rstrDir As String, ByVal rstrValidStatusList As String) As CimeraError
        ' The short message names the status and item. The diagnostics spread item, status, valid
        ' link, direction and the allowed status list over separate lines.
        Return New CimeraError("CIM051" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Invalid Status of '" & rstrStatus & "'.   Item: '" & rstrTargetCI & "'", _
                               "Item '" & rstrTargetCI & "'" & vbCrLf & _
                               "has a Status of '" & rstrStatus & "'" & vbCrLf & _
                               "which is invalid for Valid Link '" & rstrValidLink & "' (Direction '" & rstrDir & "')" & vbCrLf & _
                               "The Item must be in one of the following valid Statuses: " & rstrValidStatusList, _
                               ErrorHandling.RC_Error, 0)
    End Function

    ' 4.0
    Public Shared Function CIM079(ByVal rstrSourceObjSpec As String, ByVal rstrTargetObjSpec As String, ByVal rstrLinkDesc As String, _
                           ByVal rstrField As String, ByVal rstrValidLink As String) As CimeraError
        ' The message joins source, link description and target into one sentence. Only the valid
        ' link's object ID goes to diagnostics.
        Return New CimeraError("CIM079" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Cannot create link '" & rstrSourceObjSpec & "' " & rstrLinkDesc & " '" & rstrTargetObjSpec & "' as field '" & _
                               rstrField & "' does not match", "ValidLink ObjectID: " & rstrValidLink, _
                               ErrorHandling.RC_Error, 0)
    End Function

    ' 4.4.0 
    Public Shared Function CIM104(ByVal rstrConfigFile As String, ByVal rstrAttrbute As String) As CimeraError
        ' Treated as crash severity, so the ID ends with the crash letter.
        Return New CimeraError("CIM104" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Crash), _
                               "Configuration file '" & rstrConfigFile & "' has invalid content. " & _
                               "Attribute """ & rstrAttrbute & """ has not been defined.", "", _
                               ErrorHandling.RC_Crash, 0)
    End Function

	' 4.4.0 
	Public Shared Function CIM105(ByVal rstrConfigFile As String, ByVal ex As System.Xml.XmlException) As CimeraError
		Return New CimeraError("CIM105" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Crash), _
						"Configuration file '" & rstrConfigFile & "' does not contain valid XML", _
						"Exception: " & ex.ToString, _
						ErrorHandling.RC_Crash, 0)
	End Function

	' 4.4.0 
	Public Shared Function CIM106(ByVal rstrConfigFile As String) As CimeraError
		' Missing configuration file is crash severity and has no diagnostics.
		Return New CimeraError("CIM106" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Crash),
						"Configuration file '" & rstrConfigFile & "' not found", "",
						ErrorHandling.RC_Crash, 0)
	End Function

	' 4.4.0 
	Public Shared Function CIM107(ByVal rstrConfigFile As String, ByVal ex As System.IO.IOException) As CimeraError
		' A write failure is only a warning, unlike the crash-level read and parse errors above.
		Return New CimeraError("CIM107" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Warning),
						"Configuration file '" & rstrConfigFile & "' could not be written", "Exception: " & ex.ToString,
						ErrorHandling.RC_Warning, 0)
	End Function

	' 4.4.0
	Public Shared Function CIM188(ByVal rstrConfigFile As String, ByVal rstrError As String, _
                                  ByVal rstrNodeXML As String) As CimeraError
        ' Diagnostics put each label on its own line, with its value on the next line.
        Return New CimeraError("CIM188" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Crash), _
                                "Configuration file has invalid content.", _
                                "Configuration file:" & vbCrLf & rstrConfigFile & vbCrLf & _
                                "Error: " & vbCrLf & rstrError & vbCrLf & _
                                "Database Node:" & vbCrLf & rstrNodeXML, _
                                ErrorHandling.RC_Crash, 0)
    End Function

    ' 4.4.0 
    Public Shared Function CIM211(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String) As CimeraError
        ' Hard-coded warning. The message states that errors were downgraded for a primary
        ' administrator.
        Return New CimeraError("CIM211W", "*** User is Primary Administrator, one or more errors converted to Warnings *** Cache object validation would otherwise have failed for " & _
                               rstrCacheObjectType & " '" & rstrCacheObjectName & "'.", "", _
                               ErrorHandling.RC_Warning, 0)
    End Function

    ' 4.4.0 
    Public Shared Function CIM212(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String, _
                                  ByVal rstrError As String) As CimeraError
        ' The message starts with the object type and quoted name, followed by the caller's error
        ' text.
        Return New CimeraError("CIM212" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               rstrCacheObjectType & " '" & rstrCacheObjectName & "': " & rstrError, "", _
                               ErrorHandling.RC_Error, 0)
    End Function

    '3.4.0
    Public Shared Function CIM213(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String, _
                                  ByVal rstrWarning As String) As CimeraError
        Return New CimeraError("CIM213W", rstrCacheObjectType & " '" & rstrCacheObjectName & "': " & rstrWarning, "", _
                               ErrorHandling.RC_Warning, 0)
    End Function

    Public Shared Function CIM221(ByVal rzEx As System.IO.IOException) As CimeraError
        Return New CimeraError("CIM221" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Extracted text of an attachment could not be read", _
                               "Exception: " & rzEx.ToString, _
                               ErrorHandling.RC_Error, 0)
    End Function

    '3.4.0
    Public Shared Function CIM223(ByVal rstrFilepath As String, ByVal rzEx As Exception) As CimeraError
        ' Only the file name appears in the message. The full path is kept for the diagnostics.
        Return New CimeraError("CIM223S", "Exception occurred whilst attempting to extract text from file '" & _
                               System.IO.Path.GetFileName(rstrFilepath) & "'", _
                               "Full path: " & rstrFilepath & vbCrLf & _
                               "Exception: " & rzEx.ToString, _
                               ErrorHandling.RC_Severe, 0)
    End Function

    Public Shared Function CIM224() As CimeraError
        Return New CimeraError("CIM224" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "The index query results have been closed", "", _
                               ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM225(ByVal rintPage As Integer, ByVal rintPageCount As Integer) As CimeraError
        ' Page numbers are embedded in the message, for example "Page 5 requested but the index
        ' query results have 3 pages".
        Return New CimeraError("CIM225" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Page " & rintPage & " requested but the index query results have " & rintPageCount & " pages", "", _
                               ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM226(ByVal rstrFilepath As String) As CimeraError
        ' As in CIM223, the short message shows the file name and the diagnostics show the full
        ' path.
        Return New CimeraError("CIM226" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Extracted text file '" & System.IO.Path.GetFileName(rstrFilepath) & "' not found", _
                               "Full path: " & rstrFilepath, _
                               ErrorHandling.RC_Error, 0)
    End Function

    ' 4.4.0
    Public Shared Function CIM258(ByVal rstrItemType As String, ByVal rstrValidLink As String) As CimeraError
        Return New CimeraError("CIM258" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                               "Invalid InterType Item Type '" & rstrItemType & "'", _
               "It is not valid to create an InterType relationship with an Item of Type '" & rstrItemType & _
               "' using the InterType Valid Link '" & rstrValidLink & _
               "', or the source and target Items are not of the same Item Type.", _
               ErrorHandling.RC_Error, 0)
    End Function

    ' 4.0 additional diags and "e" added to object type name for xref recogition purposes
    Public Shared Function CIM260(ByVal rstrItemType As String, ByVal rzObjectType As CIObject.CIObjectType, _
                                  ByVal rstrValidLink As String) As CimeraError
        ' TrimStart removes every leading lowercase "e" from the enum member name, so a member
        ' named eItem is shown as Item. A name that starts with several "e" characters loses all
        ' of them.
        Return New CimeraError("CIM260" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                           "Invalid Target Item Type '" & rstrItemType & "'", _
                           "An Item of Type '" & rstrItemType & " (CI Object Type :" & rzObjectType.ToString.TrimStart("e"c) & _
                           ") ' is not a valid Target Item (i.e. 'Part 2', the 'to' end, when viewed in the 'forward' direction) for the Valid Link '" & rstrValidLink & "'.", _
                           ErrorHandling.RC_Error, 0)
    End Function

	' 4.4.0 
	Public Shared Function CIM262(ByVal rstrFilepath As String, ByVal rintTimesTried As Integer, ByVal rzEx As Exception) As CimeraError
		' Hard-coded warning. The retry count and full exception text go to diagnostics, and only
		' the file name appears in the message.
		Return New CimeraError("CIM262W", _
				"Object Reference Not Set error in an iFilter. Because this error is spurious (and out of ZalvaRen' control), it has been caught. Processing will now wait and try again.  File being filtered:'" &
				System.IO.Path.GetFileName(rstrFilepath) & "'",
				"Full path: " & rstrFilepath & vbCrLf & _
				"Times failed: " & rintTimesTried & vbCrLf & _
				"Exception: " & rzEx.ToString,
				ErrorHandling.RC_Warning, 0)
	End Function


	Public Shared Function CIM270(ByVal rstrPlugInMasterPath As String) As CimeraError
		Return New CimeraError("CIM270" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Warning),
						"Plug-in folder '" & rstrPlugInMasterPath & "' not found", "",
						ErrorHandling.RC_Warning, 0)
	End Function

	' 4.4.0 
	Public Shared Function CIM273(ByVal rstrDBID As String, ByVal rintTimesFailed As Integer, ByVal rintSleepBeforeRetryMilliSecs As Integer, ByVal rstrDetailsOfError As String) As CimeraError
        ' Diagnostics insert blank lines around the retry delay and before the error details, so
        ' the caller-supplied details stand apart.
        Return New CimeraError("CIM273W", _
                               "Exception occurred connecting to database - trying again.", _
                               "Database ID: " & rstrDBID & vbCrLf & _
                               "Times failed: " & rintTimesFailed.ToString & vbCrLf & vbCrLf & _
                               "Retry after: " & rintSleepBeforeRetryMilliSecs.ToString & " ms" & vbCrLf & vbCrLf & _
                               "Details of Error: " & vbCrLf & vbCrLf & rstrDetailsOfError, _
                               ErrorHandling.RC_Warning, 0)
    End Function

    ' 4.4.0
    Public Shared Function CIM277(ByVal rstrSchemaLevel As String, ByVal rstrSchemaPath As String, ByVal rzEx As Exception) As CimeraError
        ' Names the schema level in the message and the full path in the diagnostics. The
        ' not-found factory below follows the same pattern.
        Return New CimeraError("CIM277" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "Schema file '" & rstrSchemaLevel & "' appears to have invalid XML format", _
                            "Path: " & rstrSchemaPath & vbCrLf & _
                            "Exception: " & rzEx.ToString, _
                            ErrorHandling.RC_Error, 0)
    End Function

    ' 4.4.0
    Public Shared Function CIM278(ByVal rstrSchemaLevel As String, ByVal rstrSchemaPath As String) As CimeraError
        Return New CimeraError("CIM278" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "Schema file not found for schema level '" & rstrSchemaLevel & "'", _
                            "Path: " & rstrSchemaPath, _
                            ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM287(ByVal rstrTableName As String, ByVal rstrRowData As String) As CimeraError
        ' The row data supplied by the caller is copied verbatim into the diagnostics.
        Return New CimeraError("CIM287" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "Failed to write a row to extract table '" & rstrTableName & "'", _
                            "Row: " & rstrRowData, _
                            ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM288(ByVal rstrDBID As String, ByVal rstrTableName As String) As CimeraError
        ' The database ID goes to diagnostics, and the table name goes into the message.
        Return New CimeraError("CIM288" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "No status row found in extract status table '" & rstrTableName & "'", _
                            "Database ID: " & rstrDBID, _
                            ErrorHandling.RC_Error, 0)
    End Function

    Public Shared Function CIM289(ByVal rstrTableName As String, ByVal rstrRowData As String) As CimeraError
        Return New CimeraError("CIM289" & CimeraError.GetErrorLetterCode(ErrorHandling.RC_Error), _
                            "Failed to write the status row to extract status table '" & rstrTableName & "'", _
                            "Row: " & rstrRowData, _
                            ErrorHandling.RC_Error, 0)
    End Function

	' LEAVE A BLANK LINE AT THE END OF THIS FILE
End Class
