Imports System.IO
Imports System.Xml
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' A server started from a CimeraDB.Config that CimeraDbConfigManager edited before the start: a
''' database SPARE added on a copy of the main database, then renamed SECOND with a new
''' description, and the first database CIMERA deleted.
''' </summary>
Public Class DbConfigFixture
    Inherits ServerFixture

    Public Sub New()
        ' EditConfig goes in as rzBeforeStart, so it edits the folder's CimeraDB.Config before the
        ' server reads it.
        MyBase.New(Nothing, Nothing, rzBeforeStart:=AddressOf EditConfig)
    End Sub

    Private Shared Sub EditConfig(ByVal rzFixture As ServerFixture)
        Dim strFolder As String = rzFixture.Folder
        Dim zErr As New ErrorInfo
        ' The copy gives the new entry a real database file; File.Copy throws if Second.db already
        ' exists.
        File.Copy(Path.Combine(strFolder, "Cimera.db"), Path.Combine(strFolder, "Second.db"))
        Dim zConfig As New CimeraDbConfigManager(Path.Combine(strFolder, "CimeraDB.Config"))
        zConfig.LoadDBConfig(zErr)
        ' CIMERA's XML serves as a template, and the same node is changed and wrapped twice, so
        ' SPARE and SECOND keep every attribute of CIMERA that is not set here, ItemLibrary
        ' included.
        Dim zDatabase As XmlNode = zConfig.CimeraDbs()("CIMERA").ToXML(New XmlDocument)
        zDatabase.Attributes("ID").Value = "SPARE"
        ' Only the file name inside the connection string changes, so the new entry reaches
        ' Second.db through the same driver and options.
        zDatabase.Attributes("ConnectionString").Value = zDatabase.Attributes("ConnectionString").Value.Replace("Cimera.db", "Second.db")
        zConfig.AddCimeraDb(New CimeraDb(zDatabase), zErr)
        zDatabase.Attributes("ID").Value = "SECOND"
        zDatabase.Attributes("Description").Value = "Second database"
        ' The update is keyed by the old id SPARE while the node now carries ID SECOND, so the
        ' entry is renamed rather than added a second time.
        zConfig.UpdateCimeraDb("SPARE", New CimeraDb(zDatabase), zErr)
        zConfig.DeleteCimeraDb("CIMERA", zErr)
        ' zErr.RC is checked once, after all four calls; a code above 4 throws, and the fixture
        ' then fails to build.
        If zErr.RC > 4 Then Throw New InvalidOperationException(zErr.ToString())
    End Sub

End Class

Public Class DbConfigTests
    Implements IClassFixture(Of DbConfigFixture)

    Private ReadOnly mzServer As DbConfigFixture

    Public Sub New(ByVal rzServer As DbConfigFixture)
        mzServer = rzServer
    End Sub

    <Fact>
    Public Sub TheServerStartsFromTheEditedConfiguration()
        Dim zErr As New ErrorInfo
        Dim zDbs As CimeraDbCollection = Nothing
        Assert.Equal(0, mzServer.Channel(Of IUpdateServer)("UpdateServer").GetDBList(zDbs, "", zErr))
        ' The key list is exactly "SECOND": CIMERA was deleted and SPARE was renamed.
        Assert.Equal("SECOND", zDbs.KeyList.ToString())
        Assert.Equal("Second database", zDbs("SECOND").Description)

        Dim zSession As New Session(mzServer.BaseAddress, "SECOND", "ADMIN", "cimera", zErr)
        Assert.Equal(0, zErr.RC)
        ' A logon to the deleted CIMERA fails with CIS092E, as a logon to any unknown id does.
        zSession = New Session(mzServer.BaseAddress, "CIMERA", "ADMIN", "cimera", zErr)
        Assert.Contains("CIS092E", zErr.ToString())
    End Sub

    <Fact>
    Public Sub AConfigurationThatCannotBeReadLoadsNothing()
        ' Broken.Config does not exist yet, so the first load fails on the missing file.
        Dim strConfig As String = Path.Combine(mzServer.Folder, "Broken.Config")
        Dim zConfig As New CimeraDbConfigManager(strConfig)
        Dim zErr As New ErrorInfo
        Assert.True(zConfig.LoadDBConfig(zErr) > 4)
        Assert.Contains("Configuration file '" & strConfig & "' not found", zErr.ToString())

        ' One entry without its ItemLibrary attribute fails the whole file.
        Dim zDoc As New XmlDocument
        zDoc.Load(Path.Combine(mzServer.Folder, "CimeraDB.Config"))
        Dim zSecond As XmlElement = zDoc.SelectSingleNode("/Databases/Database")
        ' The clone is appended after the valid first entry, so the file holds one good Database
        ' element followed by the broken one.
        Dim zBroken As XmlElement = zDoc.DocumentElement.AppendChild(zSecond.CloneNode(True))
        zBroken.SetAttribute("ID", "BROKEN")
        zBroken.RemoveAttribute("ItemLibrary")
        zDoc.Save(strConfig)
        zErr = New ErrorInfo
        Assert.True(zConfig.LoadDBConfig(zErr) > 4)
        Assert.Contains("Attribute 'ItemLibrary' was not found", zErr.ToString())
        ' After the failed load CimeraDbs is Nothing, even though the file's first entry was
        ' valid.
        Assert.Null(zConfig.CimeraDbs())
    End Sub

End Class
