Option Explicit On
Option Strict On

''' <summary>
''' Collects validation messages for one object and tracks the highest severity as a return code:
''' 0 for none, 4 for a warning, 8 for an error.
''' </summary>
Public Class CacheValidationMessages

   Public Enum HighestMessageSeverity

      None = 0
      Warning = 4
      [Error] = 8

   End Enum
   Private mMessages As New List(Of CacheValidationMessage)
   Private mintMaxRc As Integer
   Private mblnConvertErrorsToWarnings As Boolean = False
   Private mblnErrorsConverted As Boolean = False

   ''' <summary>
   ''' rzUser must not be Nothing. The admin check is made once here and applies to every later
   ''' AddOverridableError.
   ''' </summary>
   Public Sub New(rzUser As User)

      '  Determine if we are an Admin or Super Admin .  If so, all errors become warnings.
      If rzUser.IsAdminUser Then
         mblnConvertErrorsToWarnings = True
      End If

   End Sub

   ''' <summary>
   ''' Adds error or if Admin user than adds warning.
   ''' </summary>
   ''' <param name="rstrMessage">The message.</param>
   ''' <returns>Returns cache validation message.</returns>
   Public Function AddOverridableError(rstrMessage As String) As CacheValidationMessage
      If mblnConvertErrorsToWarnings Then
         ' The suffix shows the message was softened. It raises MaxRc to 4, not 8.
         mblnErrorsConverted = True
         Return AddWarning(rstrMessage & " [Converted to Warning]")
      Else
         Return AddError(rstrMessage)
      End If
   End Function

   ''' <summary>
   ''' Adds error to the cache.
   ''' </summary>
   ''' <param name="rstrMessage">The message.</param>
   ''' <returns>Returns cache validation message.</returns>
   Public Function AddError(rstrMessage As String) As CacheValidationMessage
      Dim rzMessage As New CacheValidationMessage(CacheValidationMessage.MessageSeverity.Error, rstrMessage)
      mMessages.Add(rzMessage)
      ' Math.Max keeps the code from dropping, so an error followed by a warning still leaves
      ' 8.
      mintMaxRc = Math.Max(mintMaxRc, HighestMessageSeverity.Error)
      Return rzMessage
   End Function

   ''' <summary>
   ''' Adds an error whose details follow the message.
   ''' </summary>
   Public Function AddError(rstrMessage As String, rstrDetails As String) As CacheValidationMessage
      Return AddError(rstrMessage & " " & rstrDetails)
   End Function

   ''' <summary>
   ''' Adds a warning to the cache.
   ''' </summary>
   ''' <param name="rstrMessage">The message.</param>
   ''' <returns>Returns cache validation message.</returns>
   Public Function AddWarning(rstrMessage As String) As CacheValidationMessage
      Dim rzMessage As New CacheValidationMessage(CacheValidationMessage.MessageSeverity.Warning, rstrMessage)
      mMessages.Add(rzMessage)
      mintMaxRc = Math.Max(mintMaxRc, HighestMessageSeverity.Warning)
      Return rzMessage
   End Function

   ''' <summary>
   ''' Gets highest message severity.
   ''' </summary>
   ''' <returns>Returns highest cache messages severity.</returns>
   Public ReadOnly Property HighestSeverity As HighestMessageSeverity
      Get
         ' Only 0, 4 or 8 are ever stored, so the cast always lands on a defined member.
         Return CType(mintMaxRc, HighestMessageSeverity)
      End Get
   End Property

   ''' <summary>
   ''' Gets the maximum return  code of all messages.
   ''' </summary>
   ''' <returns>Returns maximum return code.</returns>
   Public ReadOnly Property MaxRc As Integer
      Get
         Return mintMaxRc
      End Get
   End Property

   ''' <summary>
   ''' Converts cache validation messages to error info.  
   ''' </summary>
   ''' <param name="rzCacheObject">The cache object.</param>
   ''' <param name="rzErr">The error info (By reference).</param>
   ''' <returns>Returns maximum return code.</returns>
   Public Function WriteToErrorInfo(rzCacheObject As CacheObject, rzErr As ErrorInfo) As Integer
      Return WriteToErrorInfo(rzCacheObject.CacheType, rzCacheObject.CacheObjectName, rzErr)
   End Function

   ''' <summary>
   ''' Converts cache validation messages to error info.
   ''' </summary>
   ''' <param name="rstrCacheType">Type of the cache.</param>
   ''' <param name="rstrCacheName">Name of the cache.</param>
   ''' <param name="rzErr">The error info (By reference).</param>
   ''' <returns>Returns maximum return code.</returns>
   Public Function WriteToErrorInfo(rstrCacheType As String, rstrCacheName As String, rzErr As ErrorInfo) As Integer
      If mblnErrorsConverted Then
         rzErr.AddError(CimeraError.CIM211(rstrCacheType, rstrCacheName))
      End If

      '  Add errors to the list
      For Each rzMessage As CacheValidationMessage In mMessages
         If rzMessage.Severity = CacheValidationMessage.MessageSeverity.Error Then
            rzErr.AddError(CimeraError.CIM212(rstrCacheType, rstrCacheName, rzMessage.Message))
         Else
            rzErr.AddError(CimeraError.CIM213(rstrCacheType, rstrCacheName, rzMessage.Message))
         End If
      Next

      ' Returns 0 when no messages were added.
      Return mintMaxRc

   End Function
End Class

Public Class CacheValidationMessage

   Public Enum MessageSeverity

      ''' <summary>
      ''' The values match HighestMessageSeverity, so message severity and the return code share
      ''' one scale.
      ''' </summary>
      Warning = 4
      [Error] = 8

   End Enum

   Private mSeverity As MessageSeverity
   Private mMsg As String

   Public Sub New(rSeverity As MessageSeverity, rMsg As String)
      mSeverity = rSeverity
      mMsg = rMsg
   End Sub

   ''' <summary>
   ''' Gets the severity of the message.
   ''' </summary>
   ''' <returns>Returns severity of the message.</returns>
   Public ReadOnly Property Severity As MessageSeverity
      Get
         Return mSeverity
      End Get
   End Property

   ''' <summary>
   ''' Gets the cache message.
   ''' </summary>
   ''' <returns>Returns the message.</returns>
   Public ReadOnly Property Message As String
      Get
         Return mMsg
      End Get
   End Property

End Class
