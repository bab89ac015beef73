' Models search conditions as a tree: QueryBlock is the abstract node with a NOT flag,
' QueryLogicBlock adds a QueryBlocks list of children, and QueryAND and QueryOR combine those
' children. Each node can test a record in memory through Evaluate or render a SQL fragment
' through BuildSQL, which receives the owning Query so leaf blocks can read its settings.
' Serialization runs as a chain: each class wraps its own values around its base class's
' SerializedObject or XML node, and QueryBlocks.NewMember recreates child nodes from the class
' name stored with each one.
Imports System.Runtime.Serialization

Imports System.Collections.Generic
''' <summary>
''' Typed list of child blocks; the NewMember overrides turn a stored entry back into the matching
''' block class.
''' </summary>
<Serializable()>
Public Class QueryBlocks
    Inherits XMLSerializableTypedArrayList

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        ' Picks the concrete class by the stored class name; a name not listed here adds nothing
        ' to the list.
        Select Case rzSO.ClassName
            Case GetType(QueryAND).Name
                Me.Add(New QueryAND(rzSO))
            Case GetType(QueryOR).Name
                Me.Add(New QueryOR(rzSO))
            Case GetType(QueryCondition).Name
                Me.Add(New QueryCondition(rzSO))
            Case GetType(QueryLinkedItems).Name
                Me.Add(New QueryLinkedItems(rzSO))
            Case GetType(QueryStemsOfVersions).Name
                Me.Add(New QueryStemsOfVersions(rzSO))
        End Select
    End Sub

    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' The XML path recognises the QueryAND, QueryOR and QueryCondition names; any other name
        ' adds nothing.
        Select Case rzXMLSerializedObject.ClassName
            Case GetType(QueryAND).Name
                Me.Add(New QueryAND(rzXMLSerializedObject))
            Case GetType(QueryOR).Name
                Me.Add(New QueryOR(rzXMLSerializedObject))
            Case GetType(QueryCondition).Name
                Me.Add(New QueryCondition(rzXMLSerializedObject))

        End Select
    End Sub

    ''' <summary>
    ''' Narrows Add to QueryBlock so the cast in Item holds for items added through this method.
    ''' </summary>
    Public Overloads Sub Add(ByVal rzQueryBlock As QueryBlock)
        MyBase.Add(rzQueryBlock)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As QueryBlock
        Get
            Return CType(MyBase.Item(rintIndex), QueryBlock)
        End Get
    End Property
End Class

<Serializable()>
Public MustInherit Class QueryBlock
    Implements ISerializable, ICimeraSerializableXML

    ''' <summary>
    ''' QueryAND and QueryOR use this to invert their result in both Evaluate and BuildSQL; the
    ''' brackets are needed because NOT is a Visual Basic keyword.
    ''' </summary>
    Public [NOT] As Boolean

    Public Sub New()

    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Stores the whole SerializedObject text under "BASE"; the SerializationInfo constructors
        ' of QueryAND and QueryOR read that key back and rebuild from it.
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    Protected Sub New(ByVal rzSO As SerializedObject)

        ' Position 0 holds NOT as text, converted back with CBool.
        [NOT] = CBool(rzSO.GetString(0))

    End Sub

    Protected Sub New(ByVal rzSO As XMLSerializedObject)

        [NOT] = CBool(rzSO.GetValue("NOT"))

    End Sub

    Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************
        Return New SerializedObject("QueryBlock", Nothing, [NOT])
    End Function

    Public Overridable Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode("QueryBlock", Nothing, _
                                                           rzXMLSerializer.CreateNode("NOT", CStr([NOT])))
    End Function

    Public MustOverride Function Evaluate(ByVal rzFields As IAccessFields) As Boolean

    ''' <summary>
    ''' Returns a SQL fragment, or an empty string when the block adds no condition; AND and OR drop
    ''' empty children.
    ''' </summary>
    Public MustOverride Function BuildSQL(ByVal rzDBAccessor As DBAccessor, ByVal rzQuery As Query) As String

    Public MustOverride Function BuildSQL_Debugging() As String
End Class

<Serializable()>
Public MustInherit Class QueryLogicBlock
    Inherits QueryBlock

    Public QueryBlocks As QueryBlocks

    Public Sub New()
        ' Each logic block starts with an empty child list, so AddRange in the ParamArray
        ' constructors has a list to fill.
        Me.QueryBlocks = New QueryBlocks
    End Sub

    Protected Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)

        ' The child list is the first value after the base part, matching SerializeObject below.
        Me.QueryBlocks = New QueryBlocks(rzSO.GetSO(0))
    End Sub

    Protected Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)
        Me.QueryBlocks = New QueryBlocks(rzXMLSerializedObject.GetSerializedObject("QueryBlocks"))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************
        Return New SerializedObject("QueryLogicBlock", MyBase.SerializeObject, Me.QueryBlocks)
    End Function

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("QueryLogicBlock", MyBase.XMLSerializeObject(rzXMLSerializer), _
                                                                   rzXMLSerializer.CreateNode("QueryBlocks", Me.QueryBlocks))
    End Function

    Public Overrides Function BuildSQL_Debugging() As String
        ' Builds a JET/OLEDB accessor in query mode and a CI-type CIQuery without criteria only to
        ' have arguments for BuildSQL, so the output reflects these fixed settings.
        Dim lzDBInfo As New DbInfo("Debug", DbInfo.DBSystemType.JET, DbInfo.DBConnectionType.OLEDB, True, "", "", "", "", "", "", "", "")
        Dim lzDBAccessor As New DBAccessor(lzDBInfo, DBAccessor.ConnectionMode.Query)

        Dim lzQuery As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.eNone, ge_CIDetail.eNone, ge_CIDetail.eNone, Nothing)

        Dim lstrSQL As String = BuildSQL(lzDBAccessor, lzQuery)

        ' replace OR/AND for easier readability
        lstrSQL = lstrSQL.Replace(" OR ", vbNewLine & " OR " & vbNewLine)
        lstrSQL = lstrSQL.Replace(" AND ", vbNewLine & " AND " & vbNewLine)

        Return lstrSQL
    End Function

    Public Overrides Function ToString() As String
        ' ToString therefore builds SQL, so it depends on every child's BuildSQL working with the
        ' settings above.
        Return BuildSQL_Debugging()
    End Function
End Class

<Serializable()>
Public Class QueryAND
    Inherits QueryLogicBlock

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ParamArray rzQueryBlocks() As QueryBlock)
        ' The implicit MyBase.New() call has already created QueryBlocks, so the given blocks are
        ' appended in order.
        Me.QueryBlocks.AddRange(rzQueryBlocks)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        ' Has no fields of its own, so only the wrapped base part is passed on to rebuild NOT and
        ' the children.
        MyBase.New(rzSO.SerializedBaseClass)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************
        Return New SerializedObject("QueryAND", MyBase.SerializeObject)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)
    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("QueryAND", MyBase.XMLSerializeObject(rzXMLSerializer))
    End Function

    Public Overrides Function Evaluate(ByVal rzFields As IAccessFields) As Boolean
        ' AND

        ' loop through all query blocks and return false at the first non-evaluating query
        For Each lzQueryBlock As QueryBlock In Me.QueryBlocks
            ' Stops at the first false child; for children true, false, true it returns False
            ' after the second, or True when NOT is set.
            If lzQueryBlock.Evaluate(rzFields) = False Then Return If(Me.[NOT] = True, True, False)
        Next

        ' all query blocks evaluate to true
        Return If(Me.[NOT] = True, False, True)
    End Function

    Public Overrides Function BuildSQL(ByVal rzDBAccessor As DBAccessor, ByVal rzQuery As Query) As String
        ' An empty list yields no SQL, even when NOT is set.
        If Me.QueryBlocks.Count = 0 Then Return ""

        Dim lstrSQLStatement As New Text.StringBuilder
        If Me.[NOT] = True Then lstrSQLStatement.Append(" NOT")
        lstrSQLStatement.Append(" (")

        ' loop through all query blocks
        Dim lintBlocksBuilt As Integer = 0
        For Each lzQueryBlock As QueryBlock In Me.QueryBlocks
            Dim lstrSQL As String = lzQueryBlock.BuildSQL(rzDBAccessor, rzQuery)
            ' Children with empty SQL are skipped and not counted, so they leave no dangling AND.
            If lstrSQL <> "" Then
                lstrSQLStatement.Append(lstrSQL)
                lstrSQLStatement.Append(" AND ")
                lintBlocksBuilt += 1
            End If
        Next

        ' remove 5 chars for a potential last AND
        If lintBlocksBuilt = 0 Then Return ""
        ' Example: children a and b give " (a AND b)", or " NOT (a AND b)" when NOT is set; if
        ' every child was empty the method has already returned "".
        lstrSQLStatement.Remove(lstrSQLStatement.Length - 5, 5)
        lstrSQLStatement.Append(")")

        Return lstrSQLStatement.ToString
    End Function
End Class

<Serializable()>
Public Class QueryOR
    Inherits QueryLogicBlock

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ParamArray rzQueryBlocks() As QueryBlock)
        Me.QueryBlocks.AddRange(rzQueryBlocks)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************
        Return New SerializedObject("QueryOR", MyBase.SerializeObject)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)
    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("QueryOR", MyBase.XMLSerializeObject(rzXMLSerializer))
    End Function

    Public Overrides Function Evaluate(ByVal rzFields As IAccessFields) As Boolean
        For Each lzQueryBlock As QueryBlock In Me.QueryBlocks
            ' Returns at the first true child; an empty list or all-false children fall through to
            ' False, or True when NOT is set.
            If lzQueryBlock.Evaluate(rzFields) = True Then Return If(Me.[NOT] = True, False, True)
        Next

        Return If(Me.[NOT] = True, True, False)
    End Function

    Public Overrides Function BuildSQL(ByVal rzDBAccessor As DBAccessor, ByVal rzQuery As Query) As String
        ' Mirrors QueryAND.BuildSQL with " OR " as separator; empty children are skipped and an
        ' empty result stays empty.
        If Me.QueryBlocks.Count = 0 Then Return ""

        Dim lstrSQLStatement As New Text.StringBuilder
        If Me.[NOT] = True Then lstrSQLStatement.Append(" NOT")
        lstrSQLStatement.Append(" (")

        ' loop through all query blocks
        Dim lintBlocksBuilt As Integer = 0
        For Each lzQueryBlock As QueryBlock In Me.QueryBlocks
            Dim lstrSQL As String = lzQueryBlock.BuildSQL(rzDBAccessor, rzQuery)
            If lstrSQL <> "" Then
                lstrSQLStatement.Append(lstrSQL)
                lstrSQLStatement.Append(" OR ")
                lintBlocksBuilt += 1
            End If
        Next

        ' remove 4 chars for a potential last OR
        If lintBlocksBuilt = 0 Then Return ""
        ' Removes the last " OR " (four characters); children a and b give " (a OR b)".
        lstrSQLStatement.Remove(lstrSQLStatement.Length - 4, 4)
        lstrSQLStatement.Append(")")

        Return lstrSQLStatement.ToString
    End Function
End Class
