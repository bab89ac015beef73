Option Explicit On
Imports ZalvaRen.Cimera.Common
Imports System.ServiceModel

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Partial Public Class UpdateServer
  Implements IUpdateServer      ' implement the interface

  Private mzCimeraDBManagers As CimeraDatabaseManagerCollection
  Private mzCimeraDbs As CimeraDbCollection                     ' list of Cimera databases
  Private meStatus As CimeraStatus.DBStatus
  Private mzMsgMgr As MessagingManager
  Private mblnInLocalMode As Boolean
  Private mblnUseWindowsAuthentication As Boolean

  Public Sub New(rblnInLocalMode As Boolean, rblnUseWindowsAuthentication As Boolean)
    mblnInLocalMode = rblnInLocalMode
    mblnUseWindowsAuthentication = rblnUseWindowsAuthentication
    meStatus = CimeraStatus.DBStatus.NotRunning
    mzMsgMgr = New MessagingManager
  End Sub

#Region "Startup and Shutdown"

  '------------------------------------------------------------
  ' Start
  '
  ' description: for each CimeraDB...
  '                1) load cache
  '                2) start scheduler
  '
  ' parameters: None
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function Start(ByRef rzErr As ErrorInfo) As Integer
    Try

      Dim strConfigFilePath As String = "CimeraDB.Config"

      If Not System.IO.File.Exists(strConfigFilePath) Then
        strConfigFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZalvaRen\Cimera\Server\" & strConfigFilePath
      End If
      Dim zCimeraDbConfigMgr As New CimeraDbConfigManager(strConfigFilePath)
      Dim intRC As Integer = zCimeraDbConfigMgr.LoadDBConfig(rzErr)
      If intRC > 4 Then Return intRC

      mzCimeraDbs = zCimeraDbConfigMgr.CimeraDbs()

      mzMsgMgr.Start(rzErr)      ' start the MessagingManager

      ' load tags from RepositoryDrivers
      ' BEG ******************************
      Dim intWorstRC As Integer = 0
      Dim intStarted As Integer = 0
      mzCimeraDBManagers = New CimeraDatabaseManagerCollection
      For Each zCimeraDb As CimeraDb In mzCimeraDbs

        If zCimeraDb.IsEnabled Then
          Dim zCimeraDBManager As New CimeraDatabaseManager(zCimeraDb, mzMsgMgr)
          mzCimeraDBManagers.Add(zCimeraDBManager)
          intRC = zCimeraDBManager.Start(rzErr)
          If intRC > intWorstRC Then intWorstRC = intRC
          If intRC <= 4 Then intStarted += 1
        End If
      Next
      ' Every database failed: the server has not started (CIS017 is added below)
      If intStarted = 0 AndAlso intWorstRC > 4 Then
        mzMsgMgr.Stop()
        Return intWorstRC
      End If
      meStatus = CimeraStatus.DBStatus.Running

      If intWorstRC > 4 Then Return rzErr.AddError(CimeraServerError.CIS122())
      ' END ******************************

      Return rzErr.AddError(CimeraServerError.CIS016())

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If meStatus <> CimeraStatus.DBStatus.Running Then
        rzErr.AddError(CimeraServerError.CIS017())
      End If
    End Try
  End Function

  '------------------------------------------------------------
  ' Stop
  '
  ' description: for each CimeraDB...
  '                1) stop scheduler
  '                2) unload cache
  '                3) ?
  '
  ' parameters: None
  '
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function [Stop](ByRef rzErr As ErrorInfo) As Integer
    Try
      For Each zCimeraDBManager As CimeraDatabaseManager In mzCimeraDBManagers
        If zCimeraDBManager.Status = CimeraStatus.DBStatus.Running Then StopCimeraDBManager(zCimeraDBManager.CimeraDb.DBID, rzErr)
      Next zCimeraDBManager

      mzMsgMgr.Stop()                  ' stop the messaging manager

      If rzErr.RC > 4 Then
        Return rzErr.RC
      Else
        meStatus = CimeraStatus.DBStatus.NotRunning
        Return rzErr.AddError(CimeraServerError.CIS119())
      End If

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#End Region

#Region "Provided for Troubleshooting"

  '------------------------------------------------------------
  ' Test
  '
  ' description: This function exists only to provide a means of testing
  '              whether the WCF service is running.
  '
  ' parameters: None
  '
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function Test() As String Implements IUpdateServer.Test
    Return "TEST OK"
  End Function

  '------------------------------------------------------------
  ' GetStatus
  '
  ' description: This function exists to provide the caller with the status
  '              of the service.
  '
  ' parameters: None
  '
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Function GetStatus() As CimeraStatus.DBStatus Implements IUpdateServer.GetStatus
    Return meStatus
  End Function

  '------------------------------------------------------------
  ' GetSystemInfo
  '
  ' description: This function exists to provide the caller information about
  '              the service and the member (Cimera database).
  '
  ' parameters: rstrDBID = Cimera DBID
  '
  ' returns:  rzSystemInfo = CimeraSystemInfo object
  '           Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function GetSystemInfo(ByVal rstrDBID As String, ByRef rzSystemInfo As CimeraSystemInfo, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetSystemInfo

    rzSystemInfo.DBInfo_ConfigFilePath = mzCimeraDbs.ConfigFilePath
    rzSystemInfo.MessagingStatus = mzMsgMgr.Status
    rzSystemInfo.MessagingConfig = mzMsgMgr.Config

    Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing
    Dim intRC As Integer = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
    If intRC > 4 Then Return intRC

    rzSystemInfo.SchedulerStatus = zCimeraDatabaseManager.SchedulerStatus
    rzSystemInfo.SchedulerConfig = zCimeraDatabaseManager.SchedulerConfig
    If zCimeraDatabaseManager.SchedulerLog Is Nothing Then
      rzSystemInfo.SchedulerLogRecentHistory = "There is no Scheduler Log"
    Else
      rzSystemInfo.SchedulerLogRecentHistory = zCimeraDatabaseManager.SchedulerLog.GetRecentHistory
    End If

    Return 0
  End Function


#End Region

#Region "Security"

#Region "Logon"

  '------------------------------------------------------------
  ' GetCimeraDatabaseManager
  '
  ' description: locates a CimeraDatabaseManager by Cimera DBID, verifies that the service has been started
  '              for the member (Cimera database), and if so, returns a reference to the Cimera database 
  '              manager to the caller.
  '
  ' parameters: rstrDBID = Cimera DBID
  '
  ' returns:  rzCimeraDatabaseManager = reference to cimera database manager
  '           Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Private Function GetCimeraDatabaseManager(ByVal rstrDBID As String, ByRef rzCimeraDatabaseManager As CimeraDatabaseManager, ByRef rzErr As ErrorInfo) As Integer
    Try
      If mzCimeraDBManagers.Exists(rstrDBID) Then
        Dim zCimeraDBManager As CimeraDatabaseManager = mzCimeraDBManagers(rstrDBID)
        Dim eStatus As CimeraStatus.DBStatus = zCimeraDBManager.Status

        If zCimeraDBManager.Status = CimeraStatus.DBStatus.Running Then
          rzCimeraDatabaseManager = zCimeraDBManager
          Return 0
        Else
          Return rzErr.AddError(CimeraServerError.CIS268(rstrDBID, eStatus.ToString))
        End If
      Else
        Return rzErr.AddError(CimeraServerError.CIS092(rstrDBID))
      End If

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  Function UseWindowsAuthentication() As Boolean Implements IUpdateServer.UseWindowsAuthentication
    Return Me.mblnUseWindowsAuthentication
  End Function

  '------------------------------------------------------------
  ' GetAuthenticatedUser
  '
  ' description: returns current windows user
  '
  ' parameters: none
  '
  ' returns:  rstrWindowsUserID = out parameter with current windows user id
  '           Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Function GetAuthenticatedUser(ByRef rstrWindowsUserID As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetAuthenticatedUser
    Try
      rstrWindowsUserID = ""
      If Me.mblnInLocalMode Then
        rstrWindowsUserID = Environment.UserName
      Else
        If OperationContext.Current.ServiceSecurityContext.WindowsIdentity.Name.IndexOf("\"c) >= 0 Then
          rstrWindowsUserID = OperationContext.Current.ServiceSecurityContext.WindowsIdentity.Name.Split("\"c)(1)
        Else
          rstrWindowsUserID = OperationContext.Current.ServiceSecurityContext.WindowsIdentity.Name
        End If
      End If

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' GetDBList
  '
  ' description: returns a list of Cimera databases to which the windows user has been registered
  '
  ' parameters: rstrWindowsUserID = windows user id
  '
  ' returns:  rzCimeraDbs = list of Cimera databases
  '           Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Function GetDBList(ByRef rzCimeraDbs As CimeraDbCollection, ByVal rstrWindowsUserID As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetDBList
    Try
      rzCimeraDbs = New CimeraDbCollection

      For Each zCimeraDb As CimeraDb In mzCimeraDbs.GetCopyWithUpdateCredentialsRemoved
        If mzCimeraDBManagers.Exists(zCimeraDb.DBID) Then
          If mzCimeraDBManagers(zCimeraDb.DBID).Status = CimeraStatus.DBStatus.Running Then

            ' return the Cimera database only if the user is registered or rstrWindowsUserID = "", which is to say, ignore this test
            If rstrWindowsUserID = "" OrElse mzCimeraDBManagers(zCimeraDb.DBID).IsUserRegistered(rstrWindowsUserID) Then
              rzCimeraDbs.Add(zCimeraDb)
            End If
          End If
        End If
      Next

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' StartCimeraDBManager
  '
  ' description: starts a Cimera Database Manager
  '
  ' parameters: rstrDBID = Cimera DBID
  '
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function StartCimeraDBManager(ByVal rstrDBID As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.StartCimeraDBManager
    Try
      Dim intRC As Integer
      Dim zCimeraDBManager As CimeraDatabaseManager = Nothing

      ' Not GetCimeraDatabaseManager: that finds only running managers, and this starts a stopped one
      If Not mzCimeraDBManagers.Exists(rstrDBID) Then Return rzErr.AddError(CimeraServerError.CIS092(rstrDBID))
      zCimeraDBManager = mzCimeraDBManagers(rstrDBID)

      intRC = zCimeraDBManager.Start(rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' StopCimeraDBManager
  '
  ' description: stops a Cimera Database Manager
  '
  ' parameters: rstrDBID = Cimera DBID
  '
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function StopCimeraDBManager(ByVal rstrDBID As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.StopCimeraDBManager
    Try
      Dim intRC As Integer
      Dim zCimeraDBManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDBManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDBManager.Stop(rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' PauseCimeraDBManager
  '
  ' description: pauses a Cimera Database Manager
  '
  ' parameters: rstrDBID = Cimera DBID
  ' 
  ' returns:  Err object describing errors, if any
  ' retval:   0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function PauseCimeraDBManager(ByVal rstrDBID As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.PauseCimeraDBManager
    Try
      Dim intRC As Integer
      Dim zCimeraDBManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDBManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDBManager.Pause(rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#End Region

#Region "After Logon"

  '------------------------------------------------------------
  ' Name: GetSystemStatus
  '
  ' Description: Returns information about the status of the system for rzUser
  '
  ' Parameters:  rstrDBID = Cimera DBID
  '           
  ' Returns:    rzStatus = status object
  '             rzErr = Err object describing errors, if any
  ' Retval:      0=success, nonzero=failure
  '------------------------------------------------------------
  Function GetSystemStatus(ByVal rstrDBID As String, ByRef rzStatus As CimeraStatus, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetSystemStatus
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.GetSystemStatus(rzStatus, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function
  '------------------------------------------------------------
  ' Name: GetSchedulerStatus
  ' Description: Returns current scheduler status
  ' Parameters:  rstrDBID = Cimera DBID 
  '           
  ' Returns:     rzErr: Error object describing errors, if any
  '              reStatus : Current scheduler status (running/stopped)
  ' Retval:      0=success, nonzero=failure       
  ' Note:       This service does not return rzCache, only returns schedulerstatus
  '------------------------------------------------------------
  Public Function GetSchedulerStatus(ByVal rstrDBID As String, ByRef reStatus As CimeraServiceStatus, ByRef rzErr As ErrorInfo) As Integer
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      reStatus = zCimeraDatabaseManager.SchedulerStatus
      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function


  '------------------------------------------------------------
  ' GetEntireCache
  '
  ' description: returns the entire cache for rstrDBID
  '
  '  Parameters: rstrDBID = Cimera DBID
  '               
  '  Returns:    rzCacheObjects = cache objects
  '              rintCacheLevel = cache level
  '              rzErr = Err object describing errors, if any
  '  Retval:      0=success, nonzero=failure
  '------------------------------------------------------------
  Function GetEntireCache(ByVal rstrDBID As String, ByRef rzCacheObjects As CacheObjectCollection, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetEntireCache
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.GetEntireCache(rzCacheObjects, rintCacheLevel, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' GetCacheUpdates
  '
  ' description: returns cache updates for the member (Cimera database)
  '
  '  Parameters: rstrDBID = Cimera DBID
  '  Results:    rAddedUpdatedCacheObjects = CacheObjects collection
  '              rDeletedCacheObjectList = delimited list of deleted objects
  '              rintCacheLevel = cache level
  '              rzErr = optional execution information 
  '  Retval:      0=success, nonzero=failure
  '------------------------------------------------------------
  Public Function GetCacheUpdates(ByVal rstrDBID As String, ByRef rAddedUpdatedCacheObjects As CacheObjects, ByRef rDeletedCacheObjectList As String, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.GetCacheUpdates
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.GetCacheUpdates(rAddedUpdatedCacheObjects, rDeletedCacheObjectList, rintCacheLevel, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#End Region

#End Region

#Region "interactions for authorized users"

  Function Security_LogonAuthenticatedUser(ByVal rstrDBID As String, ByRef rstrSessionID As String, ByRef rzCimeraDb As CimeraDb, ByRef rzUser As User, _
                                           ByRef rzMemberPrivileges As MemberPrivileges, ByRef rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
                                           ByRef rzStatus As CimeraStatus, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.Security_LogonAuthenticatedUser
    Try
      Dim intRC As Integer

      Dim strWindowsUserID As String = ""
      If Me.mblnInLocalMode Then
        strWindowsUserID = Environment.UserName
      Else
        strWindowsUserID = ResourceAccessManager.GetCurrentUser()
      End If

      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing
      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.Security_LogonAuthenticatedUser(strWindowsUserID, rstrSessionID, rzCimeraDb, rzUser, rzMemberPrivileges, rzReadPermittedBucketsAndItemTypes, rzStatus, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#Region "Logon"

  '------------------------------------------------------------
  ' Security_RequestLogon
  '
  ' description: executes the first request-logon step, whereby the server generates
  '              a mstrSessionID and encryptedsessionkey using the public key and 
  '              provided userid.  a separate method, AuthenticateLogon completes 
  '              the logon procedure.
  '
  ' flow: to log on to a Cimera db, a service first requests a sessionid/sessionkey 
  '        pair by calling RequestLogon, which generates a sessionid/sessionkey
  '        pair and returns a session key encrypted with a public key.
  '        the service then calls Security_AuthenticateLogonor to finish the authentication
  '        process and complete logon.
  '
  '  Parameters: rstrDBID = Cimera DBID
  '              rstrUseridMgr = object reference for the UserID, originally set to
  '                              Environment.UserName (can be overridden by client)
  '              rstrSessionIDMgr = Specifies a unique session ID, in case the server
  '                                 wants to handle it.   It is not required, however,
  '                                 and will originally be set to an emptry string "".
  '  Results:    rstrEncryptedSessionKey = Specifies a public key, encrypted session key, 
  '                                        and session ID for a Cimera session.
  '                                        It should contain the following key-value pairs:
  '                                          ID=<base64-encoded mstrSessionID>;
  '                                          SessionKey=<base64-encoded sessionkey>;
  '                                      ?
  '  Retval:      0=success, -1=failure
  '------------------------------------------------------------
  Function Security_RequestLogon(ByVal rstrDBID As String, ByVal rstrUserid As String, ByRef rstrSessionID As String, ByRef rstrEncryptedSessionKey As String, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.Security_RequestLogon
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.Security_RequestLogon(rstrUserid, rstrSessionID, rstrEncryptedSessionKey, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  '------------------------------------------------------------
  ' AuthenticateLogon
  '
  ' description: service calls this method to finish the authentication and
  '              logon process with the provided rstrSessionID and 
  '              rstrAuthenticationKey.  they are decrypted and compared.  if
  '              match, logon completed.
  '
  ' parameters:  rstrDBID = Cimera DBID
  '              rstrSessionID = session ID
  '              rstrAuthenticationKey = authentication key
  '              
  ' results:     rzCimeraDb  = Cimera Database 
  '              
  ' retval:      0=success, -1=failure
  '------------------------------------------------------------
  Function Security_AuthenticateLogon(ByVal rstrDBID As String, ByVal rstrSessionID As String, ByVal rstrAuthenticationKey As String, ByRef rzCimeraDb As CimeraDb, ByRef rzUser As User, _
                                         ByRef rzMemberPrivileges As MemberPrivileges, ByRef rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
                                         ByRef rzStatus As CimeraStatus, ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.Security_AuthenticateLogon
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.Security_AuthenticateLogon(rstrSessionID, rstrAuthenticationKey, rzCimeraDb, rzUser, rzMemberPrivileges, rzReadPermittedBucketsAndItemTypes, rzStatus, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function


#End Region
#End Region

#Region "Queue_Requests"

  Function ProcessRequests(ByVal rzSecurityToken As SecurityToken, ByVal rstrDBID As String, ByRef rzServerRequests As ServerRequests, _
                           ByVal rzReason As ReasonInfo, ByRef rzObjectBucket As LiveObjects, ByRef rzStatus As CimeraStatus, _
                           ByRef rzErr As ErrorInfo) As Integer Implements IUpdateServer.ProcessRequests
    Try
      Dim intRC As Integer
      Dim zCimeraDatabaseManager As CimeraDatabaseManager = Nothing

      intRC = GetCimeraDatabaseManager(rstrDBID, zCimeraDatabaseManager, rzErr)
      If intRC > 4 Then Return intRC

      intRC = zCimeraDatabaseManager.ProcessRequests(rzSecurityToken, rzServerRequests, rzReason, rzObjectBucket, rzStatus, rzErr)
      Return intRC

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#End Region

End Class
