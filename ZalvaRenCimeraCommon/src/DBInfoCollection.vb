' Loads a list of database definitions from an XML file whose root is Databases, with one Database
' element per entry, and writes the collection back in the same shape so a saved file can be read
' again. ReadDBConfig clears the collection and refills it by building a DBInfo from each element.
' SaveDBConfig asks each DBInfo for its own element. Members are keyed by DBID in the base
' collection, which Add, AddReplace and the string Item lookup all use. Failures while reading are
' returned as the result of rzErr.AddError instead of being thrown.
Imports System.Runtime.Serialization 
Imports System.Xml
Imports System.IO

''' -----------------------------------------------------------------------------
''' Class	 : DBInfoCollection
''' -----------------------------------------------------------------------------
''' <summary>
''' A collection of DBInfo Objects.
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public Class DBInfoCollection
    Inherits SerializableKeyedCollectionBase

    Private mstrConfigFilePath As String

    Public Function ReadDBConfig(ByVal rstrConfigFilePath As String, ByVal rzErr As ErrorInfo) As Integer
        ' The path is stored before any check, so ConfigFilePath reports it even when loading
        ' fails.
        mstrConfigFilePath = rstrConfigFilePath
        If Not File.Exists(rstrConfigFilePath) Then
            Return rzErr.AddError(CimeraError.CIM106(rstrConfigFilePath))
        End If

        ' Load the file and set up the XML
        Dim zXMLDoc As XmlDocument
        Dim zItemsElement As XmlElement
        zXMLDoc = New XmlDocument
        ' With no resolver, the parser does not fetch external resources such as DTDs named in the
        ' file.
        zXMLDoc.XmlResolver = Nothing
        Try
            zXMLDoc.Load(rstrConfigFilePath)
        Catch ex As XmlException
            Return rzErr.AddError(CimeraError.CIM105(rstrConfigFilePath, ex))
        End Try
        zItemsElement = zXMLDoc.DocumentElement

        ' Now populate the list of members
        Dim zNodeList As XmlNodeList = zItemsElement.SelectNodes("/Databases/Database")

        Dim zDBInfo As DBInfo
        Dim zNode As XmlNode

        ' The collection is cleared before entries are parsed, so if the third entry fails, only
        ' the first two remain.
        Me.RemoveAll()
        For Each zNode In zNodeList
            Try
                zDBInfo = New DBInfo(zNode)
            Catch ex As DBInfoAttributeException
                Return rzErr.AddError(CimeraError.CIM188(rstrConfigFilePath, ex.Message, zNode.OuterXml))
            End Try
            Me.Add(zDBInfo)
        Next

        Return 0
    End Function

    Public Function SaveDBConfig(ByVal rstrConfigFilePath As String, ByVal rzErr As ErrorInfo) As Integer
        ' Any existing file is removed before the new document is written; errors from the delete
        ' or the save are thrown to the caller rather than recorded in rzErr.
        If File.Exists(rstrConfigFilePath) Then
            File.Delete(rstrConfigFilePath)
        End If

        ' Start the XML Document
        Dim zXMLDoc As XmlDocument
        Dim zItemsElement As XmlElement
        zXMLDoc = New XmlDocument
        ' The root name and its Database children match the path that ReadDBConfig selects.
        zItemsElement = zXMLDoc.CreateElement("Databases")
        zXMLDoc.AppendChild(zItemsElement)

        ' Add the Databases
        Dim zDBInfo As DBInfo
        For Each zDBInfo In Me
            zItemsElement.AppendChild(zDBInfo.ToXML(zXMLDoc))
        Next

        ' Save it.
        zXMLDoc.Save(rstrConfigFilePath)

        Return 0
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ' This constructor is used for deserialization.
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Each serialized member becomes a DBInfo added under its DBID.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSerializedObject As ZalvaRen.Cimera.Common.SerializedObject)
        Me.Add(New DBInfo(rzSerializedObject))
    End Sub

    Public Overloads Sub Add(ByVal rzDBInfo As DBInfo)
        MyBase.AddItem(rzDBInfo, rzDBInfo.DBID)
    End Sub

    Public Overloads Sub AddReplace(ByVal rzDBInfo As DBInfo)
        MyBase.AddReplaceItem(rzDBInfo, rzDBInfo.DBID)
    End Sub

    Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As DBInfo
        Get
            Return CType(MyBase.Item(rintIndex), DBInfo)
        End Get
    End Property

    Public Overloads ReadOnly Property Item(ByVal rstrDBID As String) As DBInfo
        Get
            Return CType(MyBase.Item(rstrDBID), DBInfo)
        End Get
    End Property

    Public ReadOnly Property ConfigFilePath() As String
        Get
            Return mstrConfigFilePath
        End Get
    End Property

End Class
