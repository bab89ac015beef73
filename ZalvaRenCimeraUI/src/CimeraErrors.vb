Imports ZalvaRen.Cimera.Common

Public Class CimeraUiError
    Inherits CimeraError

    '--------------------------------------------------------------------------------------------------------------------------------------------

    'Errors not already defined in CimeraCommon -- Define a new error or warning in this module

    'Developers heads-up:

    '	The system attaches no relevance to the error numbers.
    '	We structured the error numbering system according to areas in order to help us.

    '---------------------------------------------------------------------------------------------------------------------------------------------


    Shared Function CIU001(ByVal rzEx As Exception) As CimeraError
        'CIU001C		Unhandled exception occurred
        'Exception: <Text of exception>

        Return New CimeraError("CIU001C", "Unhandled exception occurred", "Exception: " & rzEx.ToString, _
                               ErrorInfo.Categories.seCrit, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' This error has no details, so an empty string is passed.
    ''' </summary>
    Shared Function CIU041() As CimeraError
        'CIU041E 	Invalid password specified

        Return New CimeraError("CIU041E", "Invalid password specified", "",
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' The port is joined after a colon, so "srv1" and 8080 give "Update Server 'srv1:8080' is
    ''' currently stopped and is not accepting requests".
    ''' </summary>
    Shared Function CIU070(ByVal rstrUpdateServer As String, ByVal rintUpdateServerPort As Integer) As CimeraError
        'CIU070S	    Update Server <server>:<port> is currently stopped and is not accepting requests
        'CIU071C		Local Update Server failed to start


        Return New CimeraError("CIU070S", "Update Server '" & rstrUpdateServer & ":" & rintUpdateServerPort & "' is currently stopped and is not accepting requests", "", _
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU071() As CimeraError
        'CIU070S	Update Server <server>:<port> is currently stopped and is not accepting requests
        'CIU071C	Local Update Server failed to start

        Return New CimeraError("CIU071C", "Local Update Server failed to start", "", _
                               ErrorInfo.Categories.seCrit, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' As in every function here that takes an exception, ex must not be Nothing, since ex.ToString
    ''' is called on it. ToString also brings the stack trace into the details.
    ''' </summary>
    Shared Function CIU115(rstrServer As String, ex As Exception) As CimeraError
        'CIU115S	Server '<server>' was not found
        Return New CimeraError("CIU115S", "Server '" & rstrServer & "' was not found", "Exception: " & ex.ToString,
                                ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' The message puts the port before the server name. For example, CIU118("Index Query Server",
    ''' "host1", 9000, ex) gives "Could not connect to Index Query Server at port 9000 on server
    ''' 'host1'".
    ''' </summary>
    Shared Function CIU118(ByVal rstrServerDesc As String, ByVal rstrServer As String,
                            ByVal rintPort As Integer, ByVal ex As Exception) As CimeraError
        'CIU118S	Could not connect to <servername> at port <port> on server '<server>'

        Return New CimeraError("CIU118S", "Could not connect to " & rstrServerDesc & " at port " & rintPort & " on server '" & rstrServer & "'", "Exception: " & ex.ToString,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU120(ByVal rstrServerDesc As String, ByVal ex As Exception) As CimeraError
        'CIU120C	An exception occurred whilst communicating with the <server name>. The server may have become unavailable.

        Return New CimeraError("CIU120C", "An exception occurred whilst communicating with the " & rstrServerDesc & ". The server may have become unavailable", "Exception: " & ex.ToString,
                                ErrorInfo.Categories.seCrit, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU124(ByVal rstrFilePath As String) As CimeraError
        'CIU124E    Unable to save attachment '<filepath>' as it could not be found

        Return New CimeraError("CIU124E", "Unable to save attachment '" & rstrFilePath & "' as it could not be found", "",
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU125(ByVal rstrFilePath As String) As CimeraError
        'CIU125E	Unable to save attachment '<filepath>'. File is in use by another process 

        Return New CimeraError("CIU125E", "Unable to save attachment '" & rstrFilePath & "'. File is in use by another process", "",
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' A missing file and a file in use have their own codes, CIU124 and CIU125, which take no
    ''' exception.
    ''' </summary>
    Shared Function CIU126(ByVal rstrFilePath As String, ByVal ex As IO.IOException) As CimeraError
        'CIU126E	Unable to save attachment '<filepath>'. An IO exception occurred

        Return New CimeraError("CIU126E", "Unable to save attachment '" & rstrFilePath & "'. An IO exception occurred", "Exception: " & ex.ToString,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' rstrFilePath appears only in the details, so the message is the same whichever database
    ''' failed.
    ''' </summary>
    Shared Function CIU127(ByVal rstrFilePath As String) As CimeraError
        'CIU127S	Unable to update Local Cache database

        Return New CimeraError("CIU127S", "Unable to update Local Cache database", _
                               "Unable to update Local Cache database while requesting the entire cache" & vbCrLf & "Database: """ & rstrFilePath & """" & vbCrLf,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)

    End Function

    Shared Function CIU145(ByVal rstrAttachmentName As String) As CimeraError
        'WD CIU145E Warning displayed : The file '<filename>' is already attached to this item

        Return New CimeraError("CIU145E", "The file '" & rstrAttachmentName & "' is already attached to this item", "",
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)

    End Function

    Shared Function CIU177(ByVal rzEx As Exception, ByVal rstrValidLinkID As String) As CimeraError
        'CIU177E    Link creation failed
        'Error creating a Link with a Valid Link Type of "<prefix> EML"

        Return New CimeraError("CIU177E", "Link creation failed", "Error creating a Link with a Valid Link Type of """ & rstrValidLinkID &
                               """" & vbCrLf & "Exception: " & vbCrLf & rzEx.ToString & vbCrLf,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)

    End Function

    ''' <summary>
    ''' Reads Name and ObjectID from both rzLink and rzValidLink, so neither may be Nothing. The
    ''' details hold the link line, the valid link line, a blank line and then the exception.
    ''' </summary>
    Shared Function CIU178(ByVal rzEx As Exception, ByVal rzLink As Link, ByVal rzValidLink As ValidLink) As CimeraError
        'CIU178E	Error setting default values for a new Link
        'Link: <link name> (<link ID>)
        'Valid Link: <valid link name> (<valid link ID>)

        Return New CimeraError("CIU178E", "Error setting default values for a new Link", "Link: " & rzLink.Name & " (" & rzLink.ObjectID & ")" & vbCrLf &
                               "Valid Link: " & rzValidLink.Name & " (" & rzValidLink.ObjectID & ")" & vbCrLf & vbCrLf & "Exception: " & rzEx.ToString & vbCrLf,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU194() As CimeraError
        'CIU194C    Local Indexing Server failed to start

        Return New CimeraError("CIU194C", "Local Indexing Server failed to start", "",
                               ErrorInfo.Categories.seCrit, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU195() As CimeraError
        'CIU195C    Local Reporting Server failed to start

        Return New CimeraError("CIU195C", "Local Reporting Server failed to start", "",
                               ErrorInfo.Categories.seCrit, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU196(ByVal rzEx As Exception) As CimeraError
        'CIU196S    Connection to the Index Query Server failed

        Return New CimeraError("CIU196S", "Connection to the Index Query Server failed", "Exception: " & rzEx.ToString,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU201() As CimeraError
        'CIU201S			There is no Index Query Server available in this session. Check the communication settings

        Return New CimeraError("CIU201S", "There is no Index Query Server available in this session. Check the communication settings", "", _
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' The cache path comes first in the parameters, but only the database ID appears in the
    ''' message; the path goes to the details. The category is seInfo.
    ''' </summary>
    Shared Function CIU249(ByVal rstrLocalCache As String, rstrDBID As String) As CimeraError
        'CIU249I
        'The Local Cache has been refreshed for database 'dddd'.

        Return New CimeraError("CIU249I", "Local Cache has been refreshed for database '" & rstrDBID & "'.",
                               "The Local Cache" & vbCrLf & rstrLocalCache & vbCrLf & "has been refreshed for database '" & rstrDBID & "'",
                               ErrorInfo.Categories.seInfo, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' The exception comes before the cache path in the parameters.
    ''' </summary>
    Shared Function CIU250(ByVal rEx As Exception, rstrLocalCache As String) As CimeraError
        'CIU250E    Unable to delete the Local Cache
        'Cache path: .....
        'Exception: ......

        Return New CimeraError("CIU250E", "Unable to delete the Local Cache",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf & "Exception:" & vbCrLf & rEx.ToString,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' The source, the application directory copy, comes before the destination cache path in both
    ''' the parameters and the details text.
    ''' </summary>
    Shared Function CIU251(ByVal rEx As Exception, rstrApplicationDirLocalCache As String, ByVal rstrLocalCache As String) As CimeraError
        'CIU251E
        'Unable to refresh the Local Cache by re-copying from the application directory.
        'Unable to copy a blank Local Cache from ""
        'to ""
        'Exception: ....

        Return New CimeraError("CIU251E", "Unable to refresh the Local Cache by re-copying from the application directory.",
                               "Unable to copy a blank Local Cache from " & vbCrLf & rstrApplicationDirLocalCache & vbCrLf & " to" & vbCrLf & rstrLocalCache & vbCrLf & "Exception:" & vbCrLf & rEx.ToString,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU252(ByVal rstrLocalCache As String, rstrDBID As String) As CimeraError
        'CIU252E
        'Unable to empty the Local Cache for database 'dddd'.
        'Cache path: ....

        Return New CimeraError("CIU252E", "Unable to empty the Local Cache for database '" & rstrDBID & "'.",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' Info category: the message says a rebuild will be attempted, whereas CIU254 asks the user to
    ''' delete the file.
    ''' </summary>
    Shared Function CIU253(ByVal rstrLocalCache As String, rstrDBID As String) As CimeraError
        'CIU253I
        'Errors when starting Local Cache. Will attempt rebuild
        'Cache path: ....

        Return New CimeraError("CIU253I", "Errors when starting Local Cache. Will attempt rebuild",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf,
                               ErrorInfo.Categories.seInfo, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU254(ByVal rstrLocalCache As String) As CimeraError
        'CIU254I
        'Problems starting Local Cache. You should try to delete the file and restart
        'Cache path: ....

        Return New CimeraError("CIU254I", "Problems starting Local Cache. You should try to delete the file and restart",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf,
                               ErrorInfo.Categories.seInfo, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU255(ByVal rstrLocalCache As String) As CimeraError
        'CIU255S	Unable to update Local Cache database
        'Cache path: ....

        Return New CimeraError("CIU255S", "Unable to update Local Cache database whilst checking for cache updated",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU256(ByVal rEx As Exception, rstrLocalCache As String) As CimeraError
        'CIU256E
        'Exception loading the Local Cache
        'Cache path: ....
        'Exception: ....

        Return New CimeraError("CIU256E", "Exception loading the Local Cache",
                               "Cache path:" & vbCrLf & rstrLocalCache & vbCrLf & "Exception:" & vbCrLf & rEx.ToString,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' Trim strips spaces around the userid in the message, and a userid of Nothing throws.
    ''' </summary>
    Shared Function CIU280(ByVal rstrUserid As String) As CimeraError
        'CIU280E    Unable to authenticate Windows userid 'userid'. Userid or password is invalid.

        Return New CimeraError("CIU280E", "Unable to authenticate Windows userid '" & rstrUserid.Trim() & "'. Userid or password is invalid", "",
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' Same text as the overload above, but the caller's reason is passed on in place of
    ''' ErrorInfo.Reasons.None.
    ''' </summary>
    Shared Function CIU280(ByVal rstrUserid As String, ByVal rintReason As Integer) As CimeraError
        'CIU280E    Unable to authenticate Windows userid 'userid'. Userid or password is invalid.

        Return New CimeraError("CIU280E", "Unable to authenticate Windows userid '" & rstrUserid.Trim() & "'. Userid or password is invalid", "",
                               ErrorInfo.Categories.seError, rintReason)

    End Function

    ''' <summary>
    ''' Uses seWarning, the only warning category in this class, and its message tells the user that
    ''' no action is needed.
    ''' </summary>
    Shared Function CIU301(ByVal rzEx As Exception) As CimeraError
        'CIU301W	Unhandled Update handler exception occurred
        'Exception: <Text of exception>

        Return New CimeraError("CIU301W", "Unhandled Update handler exception occurred. Some forms will not have been refreshed to reflect the change. This is just for information, no action is required.", "Exception: " & rzEx.ToString, _
                               ErrorInfo.Categories.seWarning, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU314(ex As Exception) As CimeraError
        'WD CIU314E    Windows credentials have been rejected
        Return New CimeraError("CIU314E", "Your Windows credentials have been rejected. Perhaps your Windows userid has been locked or your password has expired/changed? You should log out and back into Cimera again", "Exception: " & ex.ToString,
                                ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' Specific to the Update Server. CIU316 gives the same timeout for any server named by
    ''' rstrServerDesc.
    ''' </summary>
    Shared Function CIU315(ex As Exception) As CimeraError
        'CIU315S	Timeout communicating with the Update Server

        Return New CimeraError("CIU315S", "A timeout occurred whilst waiting for a response from the Update Server. Your last action may have been successful but do not assume so.",
                               "Exception: " & ex.ToString,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    Shared Function CIU316(rstrServerDesc As String, ex As Exception) As CimeraError
        'CIU316S	Timeout communicating with the ... Server

        Return New CimeraError("CIU316S", "A timeout occurred whilst waiting for a response from the " & rstrServerDesc,
                               "Exception: " & ex.ToString,
                               ErrorInfo.Categories.seSevere, ErrorInfo.Reasons.None)
    End Function

    ''' <summary>
    ''' Only the file name is shown in the message; the server-side path goes to the details.
    ''' </summary>
    Shared Function CIU320(ByVal rstrFileName As String, ByVal rstrServerFilePath As String) As CimeraError
        'CIU320E File not found in Item Library. Contact your administrator.

        Return New CimeraError("CIU320E", "File not found in Item Library. Contact your administrator. File: '" & rstrFileName & "'",
                               "Item library path: " & rstrServerFilePath,
                               ErrorInfo.Categories.seError, ErrorInfo.Reasons.None)
    End Function

End Class

''' <summary>
''' Takes the exception text rather than the exception, so InnerException is never set and only the
''' text passed in is carried.
''' </summary>
Public Class LoadLocalCacheException
    Inherits Exception

    Public Sub New(ByVal rstrCacheFilePath As String, ByVal rstrExceptionText As String)
        ' With path C:\x.db and text "bad", the message is "Exception loading local cache ", then
        ' a line of tab, "Local Cache:", tab, C:\x.db, then "Exception: ", then "bad", ending in
        ' two line breaks.
        MyBase.New("Exception loading local cache " & vbCrLf &
                       vbTab & "Local Cache:" & vbTab & rstrCacheFilePath & vbCrLf &
                       "Exception: " & vbCrLf & rstrExceptionText & vbCrLf & vbCrLf)

    End Sub

End Class
