Imports System.Data
Imports System.IO
Imports ZalvaRen.Cimera.Common

''' <summary>
''' What every job rests on: DBAccessor and the DBRequest statements on a database made from the
''' shipped schema, through the code's own ODBC connection to the SQLite stand-in.
''' </summary>
<Collection("Server")>
Public Class DatabaseTests

    Private ReadOnly mzServer As ServerFixture

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
    End Sub

    <Fact>
    Public Sub RequestsWriteAndReadWithParametersAndRollBack()
        Dim zDbInfo As DbInfo = MainDbInfo()
        Dim zErr As New ErrorInfo
        Dim zDB As New DBAccessor(zDbInfo, DBAccessor.ConnectionMode.Update)
        ' The key is "TEST" plus the first 8 hex digits of a new GUID, for example TEST1a2b3c4d,
        ' so each run gets its own NAK row in the database shared by the Server collection.
        Dim strKey As String = "TEST" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' GetParmRef gives the placeholder for the named parameter KEY; the UPDATE, the DELETEs
        ' and ReadNextNumber each bind KEY with AddParm, so the key is never put into the SQL
        ' text.
        Dim strWhere As String = "NAKKeyName=" & zDbInfo.GetParmRef("KEY")
        Assert.Equal(0, zDB.Connect(zErr))
        Try
            Assert.Equal(0, zDB.StartTransaction(zErr))
            Assert.Equal(0, zDB.ExecuteRequest(New DBRequest_INSERT(zDbInfo, "NAK", New DBRequestParmList(
                New DBRequestParm("NAKKeyName", DbType.String, strKey), New DBRequestParm("NAKNextNumber", DbType.Int32, 1))), False, "", zErr))
            Dim zUpdate As New DBRequest_UPDATE(zDbInfo, "NAK", New DBRequestParmList(New DBRequestParm("NAKNextNumber", DbType.Int32, 7)), strWhere)
            zUpdate.AddParm("KEY", DbType.String, strKey)
            Assert.Equal(0, zDB.ExecuteRequest(zUpdate, False, "", zErr))
            Assert.Equal(0, zDB.CommitTransaction(zErr))
            ' The row was inserted with NAKNextNumber 1 and updated to 7 in one committed
            ' transaction, so reading 7 shows that both statements took effect.
            Assert.Equal(7, ReadNextNumber(zDB, zDbInfo, strWhere, strKey))

            ' A rolled-back delete leaves the row; a committed one removes it.
            For Each blnCommit As Boolean In {False, True}
                Assert.Equal(0, zDB.StartTransaction(zErr))
                Dim zDelete As New DBRequest_DELETE(zDbInfo, "NAK", strWhere)
                zDelete.AddParm("KEY", DbType.String, strKey)
                Assert.Equal(0, zDB.ExecuteRequest(zDelete, False, "", zErr))
                ' The return codes of the commit and the rollback are not checked here; the read
                ' that follows shows whether the row is still there.
                If blnCommit Then zDB.CommitTransaction(zErr) Else zDB.RollbackTransaction(zErr)
                Assert.Equal(If(blnCommit, -1, 7), ReadNextNumber(zDB, zDbInfo, strWhere, strKey))
            Next

            ' A statement the database refuses comes back as an error, not an exception.
            Assert.True(zDB.ExecuteRequest(New DBRequest_INSERT(zDbInfo, "NAK", New DBRequestParmList(
                New DBRequestParm("NoSuchColumn", DbType.Int32, 1))), True, "", zErr) > 4)
        Finally
            ' Disconnecting in Finally, with a fresh ErrorInfo, keeps a failed assertion from
            ' leaving this connection open on the file that the other tests of the collection use.
            zDB.Disconnect(New ErrorInfo)
        End Try
    End Sub

    <Fact>
    Public Sub TransactionThatHasReadWritesAfterAnotherConnectionCommits()
        ' As on SQL Server, a transaction that has read still writes after another connection has
        ' committed, as when the reporting manager deletes queue rows while an item is made.
        Dim zDbInfo As DbInfo = MainDbInfo()
        Dim zErr As New ErrorInfo
        Dim zDB As New DBAccessor(zDbInfo, DBAccessor.ConnectionMode.Update)
        Dim zOther As New DBAccessor(zDbInfo, DBAccessor.ConnectionMode.Update)
        Dim strKey As String = "TEST" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim strWhere As String = "NAKKeyName=" & zDbInfo.GetParmRef("KEY")
        Try
            Assert.Equal(0, zDB.StartTransaction(zErr))
            Dim zReader As IDataReader = Nothing
            ' This SELECT is the read inside zDB's open transaction; the reader is closed before
            ' the other connection writes.
            Assert.Equal(0, zDB.ExecuteQuery("SELECT COUNT(*) FROM NAK", zReader, False, "", zErr))
            zReader.Close()
            ' zOther inserts and commits a row of its own, under the key with "B" appended, while
            ' zDB's transaction is still open.
            Assert.Equal(0, zOther.ExecuteINSERT("NAK", New DBRequestParmList(New DBRequestParm("NAKKeyName", DbType.String, strKey & "B"),
                                                                             New DBRequestParm("NAKNextNumber", DbType.Int32, 1)), True, "", zErr))
            ' zDB now writes inside the transaction that has already read; if the database refuses
            ' the write, the assert message shows zErr.
            Assert.True(zDB.ExecuteINSERT("NAK", New DBRequestParmList(New DBRequestParm("NAKKeyName", DbType.String, strKey),
                                                                      New DBRequestParm("NAKNextNumber", DbType.Int32, 1)), False, "", zErr) = 0, zErr.ToString())
            Assert.Equal(0, zDB.CommitTransaction(zErr))
            ' The row is read through zOther after the commit, and value 1 shows that zDB's insert
            ' was committed and not only visible inside zDB's own transaction.
            Assert.Equal(1, ReadNextNumber(zOther, zDbInfo, strWhere, strKey))
        Finally
            zDB.Disconnect(New ErrorInfo)
            zOther.Disconnect(New ErrorInfo)
        End Try
    End Sub

    <Fact>
    Public Sub CommandAfterAFailedConnectConnectsAgain()
        ' The database's folder is missing at the first connect, as when the database is briefly unreachable.
        Dim strFolder As String = Path.Combine(mzServer.Folder, "later-" & Guid.NewGuid.ToString("N"))
        ' The Database path lies in a folder that has not been created, so the ODBC driver cannot
        ' open the file on the first connect.
        Dim zDB As New DBAccessor(New DbInfo("TEST", DbInfo.DBSystemType.SQLITE, DbInfo.DBConnectionType.ODBC, False,
                                             "Driver=SQLite3;Database=" & Path.Combine(strFolder, "Later.db"), "", "cimera", "", "", "cimera", "", ""),
                                  DBAccessor.ConnectionMode.Update)
        ' The failed Connect returns a code above 4 and leaves IsConnected False, so the command
        ' below starts from an unconnected accessor.
        Assert.True(zDB.Connect(New ErrorInfo) > 4)
        Assert.False(zDB.IsConnected)
        Directory.CreateDirectory(strFolder)
        Dim zErr As New ErrorInfo
        ' Now that the folder exists, ExecuteCommand must open a connection by itself; CREATE
        ' TABLE needs a writable file, so a 0 result shows that the reconnect worked.
        Assert.True(zDB.ExecuteCommand("CREATE TABLE T (A INTEGER)", False, "", zErr) = 0, zErr.ToString())
        zDB.Disconnect(zErr)
    End Sub

    Private Function MainDbInfo() As DbInfo
        ' Both DBAccessors in the two-connection test use this string; the Timeout setting makes a
        ' connection wait on a locked file instead of failing at once, and WAL journaling lets one
        ' connection read while another writes.
        Return New DbInfo("TEST", DbInfo.DBSystemType.SQLITE, DbInfo.DBConnectionType.ODBC, False,
                          "Driver=SQLite3;Database=" & Path.Combine(mzServer.Folder, "Cimera.db") & ";Timeout=10000;JournalMode=WAL",
                          "", "cimera", "", "", "cimera", "", "")
    End Function

    Private Shared Function ReadNextNumber(ByVal rzDB As DBAccessor, ByVal rzDbInfo As DbInfo, ByVal rstrWhere As String, ByVal rstrKey As String) As Integer
        Dim zSelect As New DBRequest_SELECT(rzDbInfo, "NAK", "NAKNextNumber", rstrWhere, "")
        zSelect.AddParm("KEY", DbType.String, rstrKey)
        Dim zReader As IDataReader = Nothing
        Assert.Equal(0, rzDB.ExecuteQueryRequest(zSelect, zReader, True, "", New ErrorInfo))
        Using zReader
            ' -1 stands for "no matching row", which the delete loop expects after the committed
            ' delete; Using closes the reader on either path.
            Return If(zReader.Read(), CInt(zReader(0)), -1)
        End Using
    End Function

End Class
