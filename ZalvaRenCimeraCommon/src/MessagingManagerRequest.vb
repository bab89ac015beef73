' Models queued messaging work. MessagingManagerRequest holds the database and a retry counter,
' and NotificationList is an ArrayList with typed Add, Insert and Item for these requests.
' EmailCustomRequest carries a ready CimeraMailMessage and the user who asked for it. The
' EmailNotification subclasses instead fill in a System.Net.Mail.MailMessage through
' TailorEmailMessage. There, the message's existing body serves as a template with bracketed
' tokens; when the body is empty, a built-in default text is used.
Imports ZalvaRen.Utilities

''' <summary>
''' List of EmailNotificationObject
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class NotificationList
  Inherits ArrayList

  Public Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Add a new EmailNotificationObject
  ''' </summary>
  ''' <param name="rzMessagingManagerRequest"></param>
  ''' <remarks></remarks>
  Public Overloads Sub Add(ByVal rzMessagingManagerRequest As MessagingManagerRequest)
    ' These typed overloads sit beside the ArrayList members taking Object; they only pass the
    ' value through to the base list.
    MyBase.Add(rzMessagingManagerRequest)
  End Sub

  Public Overloads Sub Insert(ByVal rintPos As Integer, ByVal rzMessagingManagerRequest As MessagingManagerRequest)
    MyBase.Insert(rintPos, rzMessagingManagerRequest)
  End Sub

  ''' <summary>
  ''' Converts the stored Object back to MessagingManagerRequest on read.
  ''' </summary>
  Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As MessagingManagerRequest
    Get
      Return MyBase.Item(rintIndex)
    End Get
  End Property

End Class

Public MustInherit Class MessagingManagerRequest
  Public ReadOnly Property CimeraDb() As CimeraDb
  ''' <summary>
  ''' Starts at zero; nothing in these classes changes it.
  ''' </summary>
  Public AttemptCount As Integer = 0

  Protected Sub New(rCimeraDb As CimeraDb)
    Me._CimeraDb = rCimeraDb
  End Sub
End Class

Public Class EmailCustomRequest
  Inherits MessagingManagerRequest

  Public ReadOnly Property MailMessage() As CimeraMailMessage
  Public ReadOnly Property EmailRequestedBy() As User

  Public Sub New(rCimeraDb As CimeraDb, ByVal rzMailMessage As CimeraMailMessage, rzEmailRequestedBy As User)
    MyBase.New(rCimeraDb)
    Me._MailMessage = rzMailMessage
    Me._EmailRequestedBy = rzEmailRequestedBy
  End Sub

End Class

''' <summary>
''' An individual unit within an Email Notification Request object
''' </summary>
''' <remarks></remarks>
Public MustInherit Class EmailNotification
  Inherits MessagingManagerRequest


  ''' <summary>
  ''' Email address to notify
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property EmailAddress As String

  ''' <summary>
  ''' User performing the action that is triggering the email - required to ensure the user is not 
  ''' emailed the notification - normally represents the name of the application initiating the action
  ''' however, can also contain the user's name if deemed relevant and requried (e.g. email user?)
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property Actioner As String

  Protected Sub New(rCimeraDb As CimeraDb, ByVal rstrEmailAddress As String, ByVal rstrActioner As String)
    MyBase.New(rCimeraDb)

    ' Uses CimeraDb, which the base constructor has already set, so the base call must come first.
    ' "[DBID]" is matched case-sensitively here and spaces in the DBID become underscores, e.g.
    ' DBID "Main Db" puts "Main_Db" into the address.
    Me._EmailAddress = rstrEmailAddress.Replace("[DBID]", Me.CimeraDb.DBID.Replace(" ", "_"))
    Me._Actioner = rstrActioner
  End Sub


  ''' <summary>
  ''' Each subclass sets Subject and Body on the given message in place; callers create the message
  ''' and may preload Body as a template.
  ''' </summary>
  Public MustOverride Sub TailorEmailMessage(ByVal rzEmailMsg As Net.Mail.MailMessage)
End Class

Public Class EmailNotificationAssignedUser
  Inherits EmailNotification

  Private mstrObjSpec As String
  Private mstrObjId As String
  Private mstrUserName As String

  ''' <summary>
  ''' Token names without brackets; TailorEmailMessage wraps each one in square brackets before
  ''' replacing it.
  ''' </summary>
  Public Const SYMBOLIC_DBID = "DBID"
  Public Const SYMBOLIC_ACTIONER = "ACTIONER"
  Public Const SYMBOLIC_USERNAME = "USERNAME"
  Public Const SYMBOLIC_OBJECTSPEC = "OBJECTSPEC"
  Public Const SYMBOLIC_OBJECTID = "OBJECTID"
  Public Const SYMBOLIC_WEBLINK = "WEBLINK"

  Public Sub New(rCimeraDb As CimeraDb, ByVal rstrEmail As String, ByVal rstrActioner As String, ByVal rstrObjId As String, ByVal rstrObjSpec As String, ByVal rstrUserName As String)
    MyBase.New(rCimeraDb, rstrEmail, rstrActioner)

    mstrUserName = rstrUserName
    mstrObjSpec = rstrObjSpec
    mstrObjId = rstrObjId
  End Sub


  Public Overrides Sub TailorEmailMessage(ByVal rzEmailMsg As Net.Mail.MailMessage)
    ' Specs longer than 50 characters are cut to 47 plus "...", so the quoted part is at most 50
    ' characters; a 60-character spec keeps its first 47 characters.
    If mstrObjSpec.Length > 50 Then
      rzEmailMsg.Subject = "Item '" & mstrObjSpec.Substring(0, 47) & "...' assigned to " & mstrUserName
    Else
      rzEmailMsg.Subject = "Item '" & mstrObjSpec & "' assigned to " & mstrUserName
    End If

    Dim strBody As String
    strBody = rzEmailMsg.Body
    ' An empty body selects the default template; any other body is treated as the caller's
    ' template and goes through the same token replacements.
    If strBody = "" Then
      strBody = GetDefaultTemplate()
    End If

    ' Matching ignores case, so "[dbid]" in a caller template is replaced too.
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_DBID), Me.CimeraDb.DBID, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_ACTIONER), Actioner, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_USERNAME), mstrUserName, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_OBJECTSPEC), mstrObjSpec, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_OBJECTID), mstrObjId, StringComparison.OrdinalIgnoreCase)

    ' Without a WebUrl, [WEBLINK] is left as literal text in a caller template; the default
    ' template leaves out the link line in that case. With WebUrl W and id "CI:12", the link
    ' becomes W & "/item/display/CI:12".
    If Me.CimeraDb.WebUrl <> "" Then
      strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_WEBLINK), String.Format("{0}/item/display/{1}", Me.CimeraDb.WebUrl, mstrObjId), StringComparison.OrdinalIgnoreCase)
    End If

    rzEmailMsg.Body = strBody
  End Sub

  ''' <summary>
  ''' Returns text that still contains its tokens; TailorEmailMessage fills them in after choosing
  ''' this template.
  ''' </summary>
  Private Function GetDefaultTemplate() As String
    Return "The following Cimera item has been assigned to user [USERNAME] by [ACTIONER]:" & vbNewLine &
      "> [OBJECTSPEC]" & vbNewLine & vbNewLine &
      If(Me.CimeraDb.WebUrl <> "", "Open item: [WEBLINK]" & vbNewLine & vbNewLine, "") &
      "Cimera Messaging Manager" & vbNewLine &
      "Database: [DBID]" & vbNewLine &
      "(Do not reply to this email; this email address is not monitored)"
  End Function
End Class

Public Class EmailNotificationAssignedGroup
  Inherits EmailNotification

  Private mstrObjSpec As String
  Private mstrObjId As String
  Private mstrGroupName As String

  Public Const SYMBOLIC_DBID = "DBID"
  Public Const SYMBOLIC_ACTIONER = "ACTIONER"
  Public Const SYMBOLIC_GROUPNAME = "GROUPNAME"
  Public Const SYMBOLIC_OBJECTSPEC = "OBJECTSPEC"
  Public Const SYMBOLIC_OBJECTID = "OBJECTID"
  Public Const SYMBOLIC_WEBLINK = "WEBLINK"

  Public Sub New(rCimeraDb As CimeraDb, ByVal rstrEmail As String, ByVal rstrActioner As String, ByVal rstrObjId As String, ByVal rstrObjSpec As String, ByVal rstrGroupName As String)
    MyBase.New(rCimeraDb, rstrEmail, rstrActioner)

    mstrObjSpec = rstrObjSpec
    mstrGroupName = rstrGroupName
    mstrObjId = rstrObjId
  End Sub


  Public Overrides Sub TailorEmailMessage(ByVal rzEmailMsg As Net.Mail.MailMessage)
    ' Same 50-character subject limit as for users, naming the group instead.
    If mstrObjSpec.Length > 50 Then
      rzEmailMsg.Subject = "Item '" & mstrObjSpec.Substring(0, 47) & "...' assigned to " & mstrGroupName
    Else
      rzEmailMsg.Subject = "Item '" & mstrObjSpec & "' assigned to " & mstrGroupName
    End If

    Dim strBody As String
    strBody = rzEmailMsg.Body
    If strBody = "" Then
      strBody = GetDefaultTemplate()
    End If

    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_DBID), Me.CimeraDb.DBID, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_ACTIONER), Actioner, StringComparison.OrdinalIgnoreCase)
    ' [GROUPNAME] takes the place of [USERNAME] here; the other tokens match the user
    ' notification.
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_GROUPNAME), mstrGroupName, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_OBJECTSPEC), mstrObjSpec, StringComparison.OrdinalIgnoreCase)
    strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_OBJECTID), mstrObjId, StringComparison.OrdinalIgnoreCase)

    ' As for users, [WEBLINK] is only replaced when the database has a WebUrl.
    If Me.CimeraDb.WebUrl <> "" Then
      strBody = strBody.Replace(String.Format("[{0}]", SYMBOLIC_WEBLINK), String.Format("{0}/item/display/{1}", Me.CimeraDb.WebUrl, mstrObjId), StringComparison.OrdinalIgnoreCase)
    End If

    rzEmailMsg.Body = strBody
  End Sub

  Private Function GetDefaultTemplate() As String
    Return "The following Cimera item has been assigned to group [GROUPNAME] by [ACTIONER]:" & vbNewLine &
      "> [OBJECTSPEC]" & vbNewLine & vbNewLine &
      If(Me.CimeraDb.WebUrl <> "", "Open item: [WEBLINK]" & vbNewLine & vbNewLine, "") &
      "Cimera Messaging Manager" & vbNewLine &
      "Database: [DBID]" & vbNewLine &
      "(Do not reply to this email; this email address is not monitored)"
  End Function
End Class

Public Class EmailNotificationScheduledJob
  Inherits EmailNotification

  Private mstrJobID As String
  Private mstrJobName As String
  Private mintJobRC As Integer
  Private mstrJobLog As String

  Public Sub New(rCimeraDb As CimeraDb, ByVal rstrEmail As String, ByVal rstrActioner As String, ByVal rstrJobID As String, ByVal rstrJobName As String, ByVal rintJobRC As Integer, ByVal rstrJobLog As String)
    MyBase.New(rCimeraDb, rstrEmail, rstrActioner)

    mstrJobID = rstrJobID
    mstrJobName = rstrJobName
    mintJobRC = rintJobRC
    mstrJobLog = rstrJobLog
  End Sub


  Public Overrides Sub TailorEmailMessage(ByVal rzEmailMsg As Net.Mail.MailMessage)
    ' E.g. name "Backup", id "J1", RC 4 gives "Scheduled Job 'Backup' (J1) completed RC=4".
    rzEmailMsg.Subject = "Scheduled Job '" & mstrJobName & "' (" & mstrJobID & ") completed RC=" & mintJobRC

    Dim strBody As String
    strBody = rzEmailMsg.Body
    ' The default body has its values built in directly, so the token replacements run only on a
    ' caller template.
    If strBody = "" Then
      strBody = rzEmailMsg.Subject & vbNewLine & vbNewLine & "Job Log:" & vbNewLine & mstrJobLog & vbNewLine & vbNewLine &
      "Cimera Messaging Manager" & vbNewLine &
      "Database: " & Me.CimeraDb.DBID & vbNewLine &
      "(Do not reply to this email; this email address is not monitored)"
    Else
      ' These token names are literal strings; this class defines no constants for them.
      strBody = strBody.Replace("[DBID]", Me.CimeraDb.DBID, StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[ACTIONER]", Actioner, StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[JOBID]", mstrJobID, StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[JOBNAME]", mstrJobName, StringComparison.OrdinalIgnoreCase)
      ' The numeric return code is turned into text before it replaces [JOBRC].
      strBody = strBody.Replace("[JOBRC]", CStr(mintJobRC), StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[JOBLOG]", mstrJobLog, StringComparison.OrdinalIgnoreCase)
    End If

    rzEmailMsg.Body = strBody
  End Sub
End Class

Public Class EmailNotificationSchedulerStoppedDueToError
  Inherits EmailNotification

  Private mstrErrorMsg As String

  Public Sub New(rCimeraDb As CimeraDb, ByVal rstrEmail As String, ByVal rstrActioner As String, ByVal rstrErrorMsg As String)
    MyBase.New(rCimeraDb, rstrEmail, rstrActioner)

    mstrErrorMsg = rstrErrorMsg
  End Sub

  Public Overrides Sub TailorEmailMessage(ByVal rzEmailMsg As Net.Mail.MailMessage)
    ' Machine name and DBID lead the subject, so messages from different hosts and databases can
    ' be told apart.
    rzEmailMsg.Subject = System.Environment.MachineName & " / " & Me.CimeraDb.DBID & " / Cimera Scheduler stopped due to error(s)"

    Dim strBody As String
    strBody = rzEmailMsg.Body
    ' As for scheduled jobs, the default text is built with values in place, and only a caller
    ' body gets [DBID], [ACTIONER] and [ERRORMSG] replaced.
    If strBody = "" Then
      strBody = rzEmailMsg.Subject & vbNewLine & vbNewLine & "Error:" & vbNewLine & mstrErrorMsg & vbNewLine & vbNewLine &
      "Cimera Messaging Manager" & vbNewLine &
      "Database: " & Me.CimeraDb.DBID & vbNewLine &
      "(Do not reply to this email; this email address is not monitored)"
    Else
      strBody = strBody.Replace("[DBID]", Me.CimeraDb.DBID, StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[ACTIONER]", Actioner, StringComparison.OrdinalIgnoreCase)
      strBody = strBody.Replace("[ERRORMSG]", mstrErrorMsg, StringComparison.OrdinalIgnoreCase)
    End If

    rzEmailMsg.Body = strBody
  End Sub
End Class
