' Describes a database schema in memory (columns, indexes, views and schema levels) and moves it
' both ways between XML and SQL DDL. Each item class has an XmlNode constructor and a ToXML method
' that mirror each other, so reading and writing must agree on element and attribute names. Each
' list class writes its wrapper element and then delegates to its items. DDL comes from
' DBColumn.ToDDL and DBView.ToDDL, which take a DbInfo to pick the database dialect, with
' DBColumn.GetDDLDataTypeText doing the per-dialect type mapping. The list classes add typed Add,
' Insert and indexers over untyped base collections.
Option Explicit On 
Option Strict On

Imports System.Xml


''' <summary>
''' Columns keyed through the base KeyedCollection, so the string indexer goes by the key given at
''' Add time rather than by a scan.
''' </summary>
Public Class DBColumnList
    Inherits KeyedCollection

    ''' <summary>
    ''' Uses the column's trimmed Name as its key; use the two-argument overload when the key must
    ''' differ from the name.
    ''' </summary>
    Public Function Add(ByVal rzColumn As DBColumn) As DBColumn
        MyBase.Add(rzColumn, rzColumn.Name)
        Return rzColumn
    End Function

    Public Function Add(ByVal rzColumn As DBColumn, ByVal rstrKey As String) As DBColumn
        MyBase.Add(rzColumn, rstrKey)
        Return rzColumn
    End Function

    ''' <summary>
    ''' Hands the column and its Name to AddReplaceItem, for when a column under that key may
    ''' already be present.
    ''' </summary>
    Public Function AddReplace(ByVal rzColumn As DBColumn) As DBColumn
        MyBase.AddReplaceItem(rzColumn, rzColumn.Name)
        Return rzColumn
    End Function

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As DBColumn
        Get
            Return DirectCast(MyBase.Item(rintIndex), DBColumn)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrColumnName As String) As DBColumn
        Get
            Return DirectCast(MyBase.Item(rstrColumnName), DBColumn)
        End Get
    End Property

    ''' <summary>
    ''' Scans every column and compares upper-cased names, so it matches regardless of case and
    ''' independently of the key used at Add time; an empty list gives False.
    ''' </summary>
    Public Function ColumnNameExists(ByVal rstrColumnName As String) As Boolean
        For Each lzColumn As DBColumn In Me
            If lzColumn.Name.ToUpper = rstrColumnName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("Columns")
        For Each lzColumn As DBColumn In Me
            lzColumn.ToXML(rzXmlTw)
        Next
        rzXmlTw.WriteEndElement()
    End Sub
End Class

Public Class DBColumn
    Public Name As String
    Public DataType As DBDataType
    Public TextLength As Integer ' Used for Text columns
    Public IsNullable As Boolean


    ''' <summary>
    ''' Trims the name; TextLength stays 0 unless the four-argument overload sets it.
    ''' </summary>
    Public Sub New(rstrName As String, reDataType As DBDataType, rblnIsNullable As Boolean)
        Name = rstrName.Trim
        DataType = reDataType
        IsNullable = rblnIsNullable
    End Sub
    Public Sub New(rstrName As String, reDataType As DBDataType, rblnIsNullable As Boolean, rintTextLength As Integer)
        Me.New(rstrName, reDataType, rblnIsNullable)
        TextLength = rintTextLength
    End Sub

    ''' <summary>
    ''' Rebuilds a column from a Column element written by ToXML. Name, DataType and Nullable are
    ''' required: DataType must parse as a DBDataType member name, and Nullable must convert with
    ''' CBool, which accepts the True/False text ToXML writes. TextLength is optional and stays 0
    ''' when absent, and unlike the other constructors the name is not trimmed.
    ''' </summary>
    Public Sub New(rzColumnNode As XmlNode)
        Name = rzColumnNode.Attributes("Name").Value
        DataType = CType([Enum].Parse(GetType(DBDataType), rzColumnNode.Attributes("DataType").Value), DBDataType)
        IsNullable = CBool(rzColumnNode.Attributes("Nullable").Value)
        If rzColumnNode.Attributes("TextLength") IsNot Nothing Then
            TextLength = CInt(rzColumnNode.Attributes("TextLength").Value)
        End If
    End Sub

    ''' <summary>
    ''' Maps the column's DBDataType to type text for the DbInfo's database. SQLite is handled first
    ''' by its own table, and other databases fall into the per-type Select, which branches on
    ''' DBType inside each type. For example nvarchar with TextLength 50 gives NVARCHAR(50) on SQL
    ''' Server when DbInfo.Unicode is set and VARCHAR(50) when not, but NVARCHAR2(50) or
    ''' VARCHAR2(50) on Oracle.
    ''' </summary>
    Public Function GetDDLDataTypeText(rzDbInfo As DbInfo) As String

        ' SQLite takes the SQL Server names, but TEXT for long text (MEMO would get numeric
        ' affinity), INTEGER for Int64 (Mono's ODBC cannot read BIGINT) and its own auto-number.
        If rzDbInfo.DBType = DbInfo.DBSystemType.SQLITE Then
            ' A SQLite data type with no match here drops to the Select below, which has no SQLite
            ' branch, and so ends in the exception at the bottom.
            Select Case DataType
                ' TextLength is inserted as is in every dialect, so it must be set for char,
                ' varchar and nvarchar columns.
                Case DBDataType.char : Return "CHAR(" & TextLength & ")"
                Case DBDataType.varchar : Return "VARCHAR(" & TextLength & ")"
                Case DBDataType.nvarchar : Return "NVARCHAR(" & TextLength & ")"
                Case DBDataType.LongText : Return "TEXT"
                Case DBDataType.Int8 : Return "TINYINT"
                Case DBDataType.Int16 : Return "SMALLINT"
                Case DBDataType.Int32, DBDataType.Int64 : Return "INTEGER"
                Case DBDataType.Auto : Return "INTEGER PRIMARY KEY AUTOINCREMENT"
                Case DBDataType.Float : Return "FLOAT"
                Case DBDataType.Date, DBDataType.DateTime : Return "DATETIME"
            End Select
        End If

        Select Case DataType
            ' Text ............................................................
            Case DBDataType.char
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "TEXT(" & TextLength & ")"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "CHAR(" & TextLength & ")"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "CHAR(" & TextLength & ")"
                End Select

            Case DBDataType.varchar
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "TEXT(" & TextLength & ")"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "VARCHAR(" & TextLength & ")"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "VARCHAR(" & TextLength & ")"
                        ' VARCHAR2(TextLength) is also supported but it seems VARCHAR maps to it in Oracle.
                End Select

            Case DBDataType.nvarchar 'NVARCHAR! ' It is unlikely that we will need NCHAR.
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "TEXT(" & TextLength & ")" ' Same as VARCHAR under Jet. There is no CHAR.
                    Case DbInfo.DBSystemType.SQLSERVER
                        If rzDbInfo.Unicode Then
                            Return "NVARCHAR(" & TextLength & ")"
                        Else
                            Return "VARCHAR(" & TextLength & ")"
                        End If
                    Case DbInfo.DBSystemType.ORACLE
                        If rzDbInfo.Unicode Then
                            Return "NVARCHAR2(" & TextLength & ")"
                        Else
                            Return "VARCHAR2(" & TextLength & ")"
                        End If
                End Select

            Case DBDataType.LongText
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "MEMO"
                    Case DbInfo.DBSystemType.SQLSERVER
                        If rzDbInfo.Unicode Then
                            Return "NTEXT"
                        Else
                            Return "TEXT"
                        End If
                    Case DbInfo.DBSystemType.ORACLE
                        If rzDbInfo.Unicode Then
                            Return "NCLOB"
                        Else
                            Return "CLOB"
                        End If
                End Select

            ' Integer .........................................................
            Case DBDataType.Int8
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "BYTE"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "TINYINT"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "NUMBER(5)"
                End Select

            Case DBDataType.Int16
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "SMALLINT"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "SMALLINT"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "NUMBER(5)"
                End Select

            Case DBDataType.Int32
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "INTEGER"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "INTEGER"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "NUMBER(10)"
                End Select

            Case DBDataType.Int64
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "DECIMAL(19)"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "BIGINT"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "NUMBER(19)"
                End Select

            Case DBDataType.Auto
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "AUTOINCREMENT"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "INTEGER IDENTITY(1,1)"
                    Case DbInfo.DBSystemType.ORACLE
                        ' Oracle has no auto-number mapping here, so an Auto column stops DDL
                        ' generation with a DBSchemaException rather than returning text.
                        Throw New DBSchemaException("Cannot currently specify 'Auto' data type for Oracle")
                End Select

            ' Floats ...........................................................
            Case DBDataType.Float
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "DOUBLE"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "FLOAT"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "FLOAT"
                End Select

            ' DateTime ..........................................................
            Case DBDataType.Date
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "DATETIME"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "DATETIME"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "DATE"
                End Select


            Case DBDataType.DateTime
                Select Case rzDbInfo.DBType
                    Case DbInfo.DBSystemType.JET
                        Return "DATETIME"
                    Case DbInfo.DBSystemType.SQLSERVER
                        Return "DATETIME"
                    Case DbInfo.DBSystemType.ORACLE
                        Return "TIMESTAMP"
                End Select

        End Select
        ' Reached when the data type or the database type matched no branch above; the exception
        ' names only the data type.
        Throw New UnexpectedEnumValueException(Of DBDataType)(DataType)
    End Function

    ''' <summary>
    ''' Builds one column definition for CREATE TABLE from three parts: the name passed through
    ''' ToValidSqlObjectBracketedName, the mapped type, and an explicit NULL or NOT NULL. For
    ''' example a non-nullable Int32 column on SQL Server ends in INTEGER NOT NULL.
    ''' </summary>
    Public Function ToDDL(rzDbInfo As DbInfo) As String
        Dim lstrDdl As String

        lstrDdl = Name.ToValidSqlObjectBracketedName & " " & GetDDLDataTypeText(rzDbInfo)
        If IsNullable Then
            lstrDdl &= " NULL"
        Else
            lstrDdl &= " NOT NULL"
        End If

        Return lstrDdl
    End Function

    ''' <summary>
    ''' Writes the attributes the XmlNode constructor reads back; Nullable and DataType go out as
    ''' their ToString text so that CBool and Enum.Parse can restore them.
    ''' </summary>
    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("Column")
        rzXmlTw.WriteAttributeString("Name", Name)
        rzXmlTw.WriteAttributeString("Nullable", IsNullable.ToString)
        rzXmlTw.WriteAttributeString("DataType", DataType.ToString)
        ' A TextLength of 0 is left out, and the reader then keeps its default of 0, so the round
        ' trip holds.
        If TextLength > 0 Then
            rzXmlTw.WriteAttributeString("TextLength", TextLength.ToString)
        End If
        rzXmlTw.WriteEndElement()

    End Sub
End Class
''' <summary>
''' Typed wrapper over ArrayList; indexes keep the order they were added or inserted in, and ToXML
''' writes them in that order.
''' </summary>
Public Class DBIndexList
    Inherits ArrayList

    Public Function Add(ByVal rzIndex As DBIndex) As DBIndex
        MyBase.Add(rzIndex)
        Return rzIndex
    End Function

    Public Function Insert(ByVal rintPos As Integer, ByVal rzIndex As DBIndex) As DBIndex
        MyBase.Insert(rintPos, rzIndex)
        Return rzIndex
    End Function

    Default Public Property Item(ByVal rintIndex As Integer) As DBIndex
        Get
            Return DirectCast(MyBase.Item(rintIndex), DBIndex)
        End Get

        Set(ByVal Value As DBIndex)
            MyBase.Item(rintIndex) = Value
        End Set
    End Property

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("Indexes")
        For Each lzIndex As DBIndex In Me
            lzIndex.ToXML(rzXmlTw)
        Next
        rzXmlTw.WriteEndElement()
    End Sub
End Class
Public Class DBIndex
    Public Name As String
	Public Columns As New DBIndexColumnList
	Public IsPrimary As Boolean
    Public IsUnique As Boolean
    Public IsClustered As Boolean


	Public Sub New(ByVal rstrName As String, ByVal rblnIsPrimary As Boolean, ByVal rblnIsUnique As Boolean, ByVal rblnIsClustered As Boolean)
		Name = rstrName.Trim
		IsPrimary = rblnIsPrimary
        IsUnique = rblnIsUnique
        IsClustered = rblnIsClustered
    End Sub

    ''' <summary>
    ''' Reads an Index element as written by ToXML. Every child node becomes a DBIndexColumn,
    ''' because DBIndexColumnList.ToXML writes IndexColumn elements directly under Index with no
    ''' wrapper element.
    ''' </summary>
    Public Sub New(rzIndexNode As XmlNode)
        Name = rzIndexNode.Attributes("Name").Value
        IsPrimary = CBool(rzIndexNode.Attributes("Primary").Value)
        IsUnique = CBool(rzIndexNode.Attributes("Unique").Value)
        IsClustered = CBool(rzIndexNode.Attributes("Clustered").Value)
        For Each lzColNode As XmlNode In rzIndexNode.ChildNodes
            Columns.Add(New DBIndexColumn(lzColNode))
        Next

    End Sub

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("Index")
        rzXmlTw.WriteAttributeString("Name", Name)
        rzXmlTw.WriteAttributeString("Primary", IsPrimary.ToString)
        rzXmlTw.WriteAttributeString("Unique", IsUnique.ToString)
        rzXmlTw.WriteAttributeString("Clustered", IsClustered.ToString)
        ' Column elements go straight into the Index element, which is what the XmlNode
        ' constructor expects when it walks ChildNodes.
        Columns.ToXML(rzXmlTw)
        rzXmlTw.WriteEndElement()
    End Sub
End Class

Public Class DBIndexColumnList
    Inherits ArrayList

    Public Function Add(ByVal rzIndexColumn As DBIndexColumn) As DBIndexColumn
        MyBase.Add(rzIndexColumn)
        Return rzIndexColumn
    End Function

    Public Function Insert(ByVal rintPos As Integer, ByVal rzIndexColumn As DBIndexColumn) As DBIndexColumn
        MyBase.Insert(rintPos, rzIndexColumn)
        Return rzIndexColumn
    End Function

    Default Public Property Item(ByVal rintIndex As Integer) As DBIndexColumn
        Get
            Return DirectCast(MyBase.Item(rintIndex), DBIndexColumn)
        End Get

        Set(ByVal Value As DBIndexColumn)
            MyBase.Item(rintIndex) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the column names in list order, which is the order of the index key.
    ''' </summary>
    Public Function GetDBIndexColumnNames() As Strings
        Dim lzStrings As New Strings

        For Each lzDBIndexColumn As DBIndexColumn In Me
            lzStrings.Add(lzDBIndexColumn.Name)
        Next
        Return lzStrings
    End Function

    ''' <summary>
    ''' Writes no wrapper element of its own, unlike the other lists, so the DBIndex reader can take
    ''' its child nodes directly as columns.
    ''' </summary>
    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        For Each lzIndexColumn As DBIndexColumn In Me
            lzIndexColumn.ToXML(rzXmlTw)
        Next
    End Sub

End Class
Public Class DBIndexColumn
    Public Name As String
    Public IsAscending As Boolean

    Public Sub New(ByVal rstrName As String, ByVal rblnIsAscending As Boolean)
        Name = rstrName.Trim
        IsAscending = rblnIsAscending
    End Sub

    ''' <summary>
    ''' Order must be exactly the text that IsAscendingToString writes; any value other than
    ''' Ascending yields a descending column, and a missing Order attribute fails on .Value.
    ''' </summary>
    Public Sub New(ByVal rzIndexColNode As XmlNode)
        Me.New(rzIndexColNode.Attributes("Name").Value, rzIndexColNode.Attributes("Order").Value = "Ascending")
    End Sub

    Public ReadOnly Property IsAscendingToString() As String
        Get
            If IsAscending Then
                Return "Ascending"
            Else
                Return "Descending"
            End If
        End Get
    End Property

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("IndexColumn")
        rzXmlTw.WriteAttributeString("Name", Name)
        rzXmlTw.WriteAttributeString("Order", IsAscendingToString)
        rzXmlTw.WriteEndElement()
    End Sub

End Class

Public Class DBViewList
    Inherits ArrayList

    Public Function Add(ByVal rzView As DBView) As DBView
        MyBase.Add(rzView)
        Return rzView
    End Function

    Public Function Insert(ByVal rintPos As Integer, ByVal rzView As DBView) As DBView
        MyBase.Insert(rintPos, rzView)
        Return rzView
    End Function

    Default Public Property Item(ByVal rintView As Integer) As DBView
        Get
            Return DirectCast(MyBase.Item(rintView), DBView)
        End Get

        Set(ByVal Value As DBView)
            MyBase.Item(rintView) = Value
        End Set
    End Property

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("Views")
        For Each lzView As DBView In Me
            lzView.ToXML(rzXmlTw)
        Next
        rzXmlTw.WriteEndElement()
    End Sub
End Class
Public Class DBView
    Public Name As String
    Public Columns As New DBViewColumnList
    Public From As String
    ''' <summary>
    ''' Where and OrderBy start empty so ToDDL can leave their clauses out when nothing was given.
    ''' </summary>
    Public Where As String = ""
    Public OrderBy As String = ""

    Public Sub New(ByVal rstrName As String)
        Name = rstrName.Trim
    End Sub

    ''' <summary>
    ''' Keeps the caller's list object itself, replacing the empty list from the field initialiser,
    ''' so later changes to rzColumns show in the view.
    ''' </summary>
    Public Sub New(ByVal rstrName As String, ByVal rzColumns As DBViewColumnList, ByVal rstrFrom As String)
        Me.New(rstrName)
        Columns = rzColumns
        From = rstrFrom.Trim
    End Sub

    Public Sub New(ByVal rstrName As String, ByVal rzColumns As DBViewColumnList, ByVal rstrFrom As String, ByVal rstrWhere As String)
        Me.New(rstrName, rzColumns, rstrFrom)
        Where = rstrWhere.Trim
    End Sub

    Public Sub New(ByVal rstrName As String, ByVal rzColumns As DBViewColumnList, ByVal rstrFrom As String, ByVal rstrWhere As String, ByVal rstrOrderBy As String)
        Me.New(rstrName, rzColumns, rstrFrom, rstrWhere)
        OrderBy = rstrOrderBy.Trim
    End Sub

    ''' <summary>
    ''' Reads a View element as written by ToXML. Name and From are required, and Where and OrderBy
    ''' keep their empty defaults when absent. The element must have a ViewColumns child, since
    ''' SelectSingleNode returns Nothing otherwise and reading its ChildNodes fails. Values are not
    ''' trimmed here.
    ''' </summary>
    Public Sub New(rzViewNode As XmlNode)
        Name = rzViewNode.Attributes("Name").Value
        From = rzViewNode.Attributes("From").Value
        If rzViewNode.Attributes("Where") IsNot Nothing Then
            Where = rzViewNode.Attributes("Where").Value
        End If
        If rzViewNode.Attributes("OrderBy") IsNot Nothing Then
            OrderBy = rzViewNode.Attributes("OrderBy").Value
        End If

        For Each lzViewColNode As XmlNode In rzViewNode.SelectSingleNode("ViewColumns").ChildNodes
            Columns.Add(New DBViewColumn(lzViewColNode))
        Next

    End Sub

    ''' <summary>
    ''' Builds the CREATE VIEW statement. The view name goes through DbInfo.GetTableRef and the
    ''' columns through DBViewColumnList.ToDDL, while From, Where and OrderBy are pasted in as
    ''' written. For example From Orders with Where Total &gt; 0 and no OrderBy gives CREATE VIEW,
    ''' the reference, AS SELECT, the column list, then FROM Orders WHERE Total &gt; 0.
    ''' </summary>
    Public Function ToDDL(rzDbInfo As DbInfo) As String
        Dim lstrDdl As String

        lstrDdl = "CREATE VIEW " & rzDbInfo.GetTableRef(Name)
        lstrDdl &= " AS SELECT " & Columns.ToDDL
        lstrDdl &= " FROM " & From
        If Where <> "" Then
            lstrDdl &= " WHERE " & Where
        End If
        If OrderBy <> "" Then
            lstrDdl &= " ORDER BY " & OrderBy
        End If

        Return lstrDdl
    End Function
    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("View")
        rzXmlTw.WriteAttributeString("Name", Name)
        rzXmlTw.WriteAttributeString("From", From)
        ' Where and OrderBy are always written, even when empty; the reader then gets an empty
        ' string, which ToDDL treats the same as no clause.
        rzXmlTw.WriteAttributeString("Where", Where)
        rzXmlTw.WriteAttributeString("OrderBy", OrderBy)
        Columns.ToXML(rzXmlTw)
        rzXmlTw.WriteEndElement()

    End Sub
End Class
Public Class DBViewColumnList
    Inherits KeyedCollection

    ''' <summary>
    ''' The key is Name alone, so two columns of the same name taken from different tables need the
    ''' keyed overload to get distinct keys.
    ''' </summary>
    Public Function Add(ByVal rzColumn As DBViewColumn) As DBViewColumn
        MyBase.Add(rzColumn, rzColumn.Name)
        Return rzColumn
    End Function

    Public Function Add(ByVal rzColumn As DBViewColumn, ByVal rstrKey As String) As DBViewColumn
        MyBase.Add(rzColumn, rstrKey)
        Return rzColumn
    End Function

    Public Function AddReplace(ByVal rzColumn As DBViewColumn) As DBViewColumn
        MyBase.AddReplaceItem(rzColumn, rzColumn.Name)
        Return rzColumn
    End Function

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As DBViewColumn
        Get
            Return DirectCast(MyBase.Item(rintIndex), DBViewColumn)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrColumnName As String) As DBViewColumn
        Get
            Return DirectCast(MyBase.Item(rstrColumnName), DBViewColumn)
        End Get
    End Property

    ''' <summary>
    ''' Same case-insensitive scan as DBColumnList.ColumnNameExists, over view columns.
    ''' </summary>
    Public Function ColumnNameExists(ByVal rstrColumnName As String) As Boolean
        For Each lzColumn As DBViewColumn In Me
            If lzColumn.Name.ToUpper = rstrColumnName.ToUpper Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Collects each column's DDL in list order into a Strings and returns its ToString, so the
    ''' separator in the SELECT list comes from Strings.
    ''' </summary>
    Public Function ToDDL() As String
        Dim lzStrings As New Strings

        For Each lzColumn As DBViewColumn In Me
            lzStrings.Add(lzColumn.ToDDL)
        Next

        Return lzStrings.ToString
    End Function
    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("ViewColumns")
        For Each lzColumn As DBViewColumn In Me
            lzColumn.ToXML(rzXmlTw)
        Next
        rzXmlTw.WriteEndElement()
    End Sub
End Class

Public Class DBViewColumn
    Public TableName As String
    Public Name As String
    Public [Alias] As String


    Public Sub New(ByVal rstrName As String, ByVal rstrAlias As String)
        Name = rstrName.Trim
        [Alias] = rstrAlias.Trim
    End Sub


    Public Sub New(ByVal rstrTableName As String, ByVal rstrName As String, ByVal rstrAlias As String)
        TableName = rstrTableName.Trim
        Name = rstrName.Trim
        [Alias] = rstrAlias.Trim
    End Sub

    Public Sub New(ByVal rstrName As String)
        Name = rstrName.Trim
    End Sub

    ''' <summary>
    ''' Reads a ViewColumn element; TableName and Alias are optional and stay Nothing when absent.
    ''' </summary>
    Public Sub New(rzColumnNode As XmlNode)
        If rzColumnNode.Attributes("TableName") IsNot Nothing Then
            TableName = rzColumnNode.Attributes("TableName").Value
        End If
        Name = rzColumnNode.Attributes("Name").Value
        If rzColumnNode.Attributes("Alias") IsNot Nothing Then
            [Alias] = rzColumnNode.Attributes("Alias").Value
        End If
    End Sub

    ''' <summary>
    ''' Gives Name, or TableName.Name when a table is set, each through
    ''' ToValidSqlObjectBracketedName, then AS and the alias when one is set. VB's string = and
    ''' &lt;&gt; treat Nothing as empty, so columns built without a table or alias take the shorter
    ''' forms. For example TableName Orders, Name Id and Alias OrderId give the table and column
    ''' names joined by a dot, then AS and the alias.
    ''' </summary>
    Public Function ToDDL() As String

        Dim lstrDdl As String

        If TableName = "" Then
            lstrDdl = Name.ToValidSqlObjectBracketedName
        Else
            lstrDdl = TableName.ToValidSqlObjectBracketedName & "." & Name.ToValidSqlObjectBracketedName
        End If

        If [Alias] <> "" Then
            lstrDdl &= " AS " & [Alias].ToValidSqlObjectBracketedName
        End If

        Return lstrDdl

    End Function

    Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)
        rzXmlTw.WriteStartElement("ViewColumn")
        ' TableName is only written when set, but Alias always is; an unset alias goes out as an
        ' empty attribute, comes back from the reader as an empty string, and ToDDL still skips
        ' it.
        If TableName <> "" Then
            rzXmlTw.WriteAttributeString("TableName", TableName)
        End If
        rzXmlTw.WriteAttributeString("Name", Name)
        rzXmlTw.WriteAttributeString("Alias", [Alias])
        rzXmlTw.WriteEndElement()

    End Sub

End Class

Public Class SchemaLevelList
    Inherits ArrayList

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds one SchemaLevel for each entry that Strings yields from rstrSchemaList, keeping their
    ''' order.
    ''' </summary>
    Public Sub New(ByVal rstrSchemaList As String)
        Me.New()
        For Each lstrSchemaLevel As String In New Strings(rstrSchemaList)
            Add(New SchemaLevel(lstrSchemaLevel))
        Next
    End Sub

    Public Function Add(ByVal rzSchemaLevel As SchemaLevel) As SchemaLevel
        MyBase.Add(rzSchemaLevel)
        Return rzSchemaLevel
    End Function

    Public Function Insert(ByVal rintPos As Integer, ByVal rzSchemaLevel As SchemaLevel) As SchemaLevel
        MyBase.Insert(rintPos, rzSchemaLevel)
        Return rzSchemaLevel
    End Function

    Default Public Property Item(ByVal rintIndex As Integer) As SchemaLevel
        Get
            Return DirectCast(MyBase.Item(rintIndex), SchemaLevel)
        End Get

        Set(ByVal Value As SchemaLevel)
            MyBase.Item(rintIndex) = Value
        End Set
    End Property

End Class
