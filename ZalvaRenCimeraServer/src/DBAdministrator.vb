#Region "Imports statements"

Imports ZalvaRen.Cimera.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml
#End Region

' ************************************************************************************************
''' <summary>
''' Creates and maintains cimera databases.
''' </summary>
''' ************************************************************************************************
Public Class DBAdministrator

#Region "Constructors"

    ''' <summary>
    ''' Stores the accessor that every instance method uses for its connection, its DbInfo and its
    ''' table references; no null check is made here, and each instance method dereferences it
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal rzDBAccessor As DBAccessor)
        MyBase.New()
        mzDBAccessor = rzDBAccessor
    End Sub

#End Region
#Region "Member variables"

    ''' <summary>
    ''' Read by all instance methods through the DBAccessor property; the Shared methods ignore it
    ''' and take their accessor as a parameter.
    ''' </summary>
    Private mzDBAccessor As DBAccessor

#End Region
#Region "Properties"

    ''' <summary>
    ''' Replacing the accessor redirects every later instance call, including the choice of SQL
    ''' dialect, because each method reads DBAccessor.DbInfo afresh when it builds its statement.
    ''' </summary>
    Public Property DBAccessor() As DBAccessor
        Get
            Return mzDBAccessor
        End Get
        Set(ByVal value As DBAccessor)
            mzDBAccessor = value
        End Set
    End Property

#End Region
#Region "Table Methods"
    ''****************************************************************************************
    ''' Creates the table specified by the rzTable DBTable object.
    '''
    ''' The table is created in the default database.  To create the table in another
    ''' database do the following.  
    ''' 
    ''' 1. If you are connected to a SQL Server, include the
    ''' database name before the table.  For example:
    ''' 
    ''' rzTable.Name = "myDatabase..myTable"
    ''' 
    ''' 2. If you are connected to a MS Access database (or MS Visual Data Extensions)
    ''' database then you must connect to the database you want to create the table 
    ''' in rather than connect to the default database.
    ''' </summary>
    ''' 
    ''' <returns>
    ''' o  <c=0> if successful
    ''' o  <c=error code> if error
    ''' </returns>
    ''' ************************************************************************************************
    Public Function CreateTable(ByVal rzTable As DBTable, ByVal rzErr As ErrorInfo) As Integer

        ' "CREATE TABLE CIM_SAMPLE (Code varchar(15) NOT NULL,Description varchar(40) NULL,DOB datetime NOT NULL)"
        Dim strSql = "CREATE TABLE " & DBAccessor.GetTableRef(rzTable.Name) & " ("
        ' Each column contributes its own definition from ToDDL, which receives the DbInfo so type
        ' text can follow the connected database; a comma follows every fragment, the last one
        ' included.
        For Each Column As DBColumn In rzTable.Columns
            strSql &= Column.ToDDL(DBAccessor.DbInfo) & ","
        Next
        ' Trim removes the comma left after the last column, so "CREATE TABLE t (A-ddl,B-ddl,"
        ' becomes "CREATE TABLE t (A-ddl,B-ddl)". With no columns the text becomes "CREATE TABLE t
        ' ()" and is sent as is.
        strSql = strSql.Trim(","c) & ")"
        ' Throughout this class a code above 4 means failure and ends the method at once, while 1
        ' to 4 are let through, so later steps still run after a warning.
        Dim nRC As Integer = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CreateTable", rzErr)
        If nRC > 4 Then Return nRC

        ' Create any indexes
        For Each Index As DBIndex In rzTable.Indexes
            ' Indexes are made only after the table exists, since CreateIndex issues ALTER TABLE
            ' or CREATE INDEX against it; the first failing index skips the remaining indexes and
            ' both grants.
            nRC = CreateIndex(rzTable.Name, Index, rzErr)
            If nRC > 4 Then Return nRC
        Next

        ' Grant query and update permissions
        If Not DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.Access AndAlso Not DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then
            ' Grant query permissions to the QUERY_USERID
            If DBAccessor.DbInfo.DBQueryUserid <> "" Then
                ' Grants are skipped for Access and SQLite; elsewhere each user id is checked on
                ' its own, so with a query user set and the update user empty only GRANT SELECT is
                ' sent.
                strSql = "GRANT SELECT ON " & DBAccessor.GetTableRef(rzTable.Name) & " TO " & DBAccessor.DbInfo.DBQueryUserid
                nRC = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CreateTable", rzErr)
                If nRC > 4 Then Return nRC
            End If

            ' Grant all permissions to the UPDATE_USERID
            If DBAccessor.DbInfo.DBUpdateUserid <> "" Then
                ' A failure here returns with the table, its indexes and any SELECT grant already
                ' in place, since no earlier step is undone.
                strSql = "GRANT ALL PRIVILEGES ON " & DBAccessor.GetTableRef(rzTable.Name) & " TO " & DBAccessor.DbInfo.DBUpdateUserid
                nRC = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CreateTable", rzErr)
                If nRC > 4 Then Return nRC
            End If
        End If

        ' Reaching this point means every step returned 4 or less; 0 is returned instead of the
        ' last warning code.
        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropTable(ByVal rstrTableName As String, ByVal rzErr As ErrorInfo) As Integer

        Dim strSql = "DROP TABLE " & DBAccessor.GetTableRef(rstrTableName)
        ' The code from ExecuteCommand is returned unchanged, warnings included, unlike most
        ' methods here which turn 1 to 4 into 0.
        Return DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::DropTable", rzErr)

    End Function

    ''****************************************************************************************
    Public Function CreateAllTablesInSchema(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        ' Tables are created in the order of rzSchema.Tables, each with its indexes and grants; a
        ' failure stops at that table and leaves the earlier ones created.
        For Each Table As DBTable In rzSchema.Tables
            Dim nRC As Integer = CreateTable(Table, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllTablesInSchema(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        For Each Table As DBTable In rzSchema.Tables
            ' DropTable passes its code through, so a warning from one table does not stop the
            ' loop, while a code above 4 ends it with the rest still present.
            Dim nRC As Integer = DropTable(Table.Name, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllTablesInDatabase(ByVal rzErr As ErrorInfo) As Integer

        ' This empty list is replaced inside the lookup, which assigns a fresh Strings to the
        ' ByRef argument before filling it.
        Dim TableNames As New Strings
        ' Names come from the database itself, so tables that no DBSchema describes are dropped
        ' too; on SQLite the internal sqlite_ tables are already excluded by the lookup.
        Dim nRC As Integer = GetAllTableNamesInDatabase(TableNames, rzErr)
        If nRC > 4 Then Return nRC

        For Each sTableName As String In TableNames
            nRC = DropTable(sTableName, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllTablesInList(ByVal rzTableNames As Strings, ByVal rzErr As ErrorInfo) As Integer

        ' Same stop-at-first-failure loop as for a schema, over plain names; an empty list returns
        ' 0 without touching the database.
        For Each TableName As String In rzTableNames
            Dim nRC As Integer = DropTable(TableName, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    ''' Gets a <c='collection'> of the table names in the database.
    ''' </summary>
    ''****************************************************************************************
    Public Function GetAllTableNamesInDatabase(ByRef rzTableNames As Strings, ByRef rzErr As ErrorInfo) As Integer

        ' Delegates to the Shared overload with this instance's accessor, so both forms give the
        ' same result.
        Return GetAllTableNamesInDatabase(Me.DBAccessor, rzTableNames, rzErr)

    End Function

    ''****************************************************************************************
    ''' Overload that provides the ability to call this function without an instance. 
    ''' </summary>
    ''****************************************************************************************
    Public Shared Function GetAllTableNamesInDatabase(ByVal rzDBAccessor As DBAccessor, ByRef rzTableNames As Strings, ByRef rzErr As ErrorInfo) As Integer

        ' SQLite names come from sqlite_master; every other database type goes through the general
        ' lookup, which then chooses its method by connection type rather than database type.
        If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then Return GetAllObjectNamesInSQLiteDatabase(rzDBAccessor, "table", rzTableNames, rzErr)
        Return GetAllObjectNamesInDatabase(rzDBAccessor, OleDbSchemaGuid.Tables, rzTableNames, rzErr)

    End Function
#End Region
#Region "Column Methods"
    ''****************************************************************************************
    Public Function CreateColumn(ByVal rstrTableName As String, ByVal rzColumn As DBColumn, ByVal rzErr As ErrorInfo) As Integer

        'The table is created in the default database.  If you want to create a table in 
        'another database, include the database name before the table.  For example:  
        'myDatabaseName..myTable

        Dim strSql = "ALTER TABLE " & DBAccessor.GetTableRef(rstrTableName) & " ADD " & rzColumn.ToDDL(DBAccessor.DbInfo)
        ' ALTER TABLE ... ADD takes the same ToDDL text CreateTable uses, so an added column gets
        ' the same definition it would have in a new table.
        Return DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CreateColumn", rzErr)

    End Function

    ''****************************************************************************************
    Public Function DropColumn(ByVal rstrTableName As String, ByVal rstrColumnName As String, ByVal rzErr As ErrorInfo) As Integer

        'The table is created in the default database.  If you want to create a table in 
        'another database, include the database name before the table.  For example:  
        'myDatabaseName..myTable

        Dim strSql = "ALTER TABLE " & DBAccessor.GetTableRef(rstrTableName) & " DROP COLUMN " & rstrColumnName.ToValidSqlObjectBracketedName()
        ' The column name is bracketed while the table goes through GetTableRef; AlterColumn's
        ' rebuild uses this both for the original column and for its TEMP_ copy.
        Return DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::DropColumn", rzErr)

    End Function

    ''****************************************************************************************
    ''' Alters a column.
    ''' </summary>
    ''****************************************************************************************
    Public Function AlterColumn(ByVal rstrTableName As String, ByVal rzColumn As DBColumn, ByVal rblnChangeDataType As Boolean, ByVal rblnChangeNull As Boolean, ByVal rzErr As ErrorInfo) As Integer

        ' Are we changing data type and/or nullability
        If (rblnChangeDataType = False) AndAlso (rblnChangeNull = False) Then Return 0

        ' Oracle's MODIFY accepts only the parts being changed, so its statement is built from the
        ' requested changes alone; other types take the ALTER COLUMN path or, on Access, the
        ' rebuild below.
        If DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.Oracle Then
            ' ****************************************************************************************
            ' ORACLE
            ' ****************************************************************************************

            ' ALTER TABLE vsroles MODIFY number_of_devices INT NOT NULL;

            ' Get the migrated column name
            Dim strSql = "ALTER TABLE " & DBAccessor.GetTableRef(rstrTableName) & " MODIFY " & rzColumn.Name.ToValidSqlObjectBracketedName()
            ' Example: column Qty with both flags set and IsNullable False gives "ALTER TABLE
            ' <ref> MODIFY <bracketed Qty> <type text> NOT NULL"; with only rblnChangeNull set the
            ' type text is left out.
            If rblnChangeDataType Then strSql &= " " & rzColumn.GetDDLDataTypeText(DBAccessor.DbInfo)
            If rblnChangeNull Then
                ' The target nullability is taken from rzColumn.IsNullable; the flag only says
                ' whether to touch it, so the caller must set the column object to the wanted
                ' state.
                If rzColumn.IsNullable Then
                    strSql &= " NULL"
                Else
                    strSql &= " NOT NULL"
                End If
            End If
            Dim nRC As Integer = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::AlterColumn", rzErr)
            ' After this the Oracle branch reaches the final Return 0, so a warning code from
            ' MODIFY is reported as success.
            If nRC > 4 Then Return nRC

        Else
            ' ****************************************************************************************
            ' ALL OTHER SERVERS
            ' ****************************************************************************************

            ' Changing DataTypes is not allowed in SQL Server or Access, so we will need to add a 
            ' temporary column, copy the data to the temp column, delete the old column, create a new
            ' column with the correct data type, copy the data from the temp column to the new column
            ' and then delete the temp column

            ' Changing from Nullable to Non-Nullable is not allowed in Access, so we need to perform
            ' the same process: add a temp column, copy the data, delete the old column, create a new
            ' column, copy the data from the temp column to the new column, and delete the temp column
            If (DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.Access) AndAlso (rblnChangeNull) Then
                ' On Access with a null change, a target column marked non-nullable is rebuilt
                ' through a TEMP_ column. Every other case falls through to ALTER COLUMN
                ' below.
                If Not rzColumn.IsNullable Then
                    ' Nullable to Non-nullable

                    ' Add the temp column
                    Dim zTempColumn = New DBColumn("TEMP_" & rzColumn.Name.ToValidSqlObjectName, rzColumn.DataType, True, rzColumn.TextLength)
                    ' The temporary column copies type and length from rzColumn and is nullable,
                    ' so it accepts every value of the original, nulls included.
                    Dim nRC As Integer = CreateColumn(rstrTableName, zTempColumn, rzErr)
                    ' Every step of the rebuild returns at once on a code above 4, and nothing
                    ' done before it is undone.
                    If nRC > 4 Then Return nRC

                    ' Copy the data to the temp column
                    nRC = CopyColumn(rstrTableName, rzColumn.Name, zTempColumn.Name, rzErr)
                    If nRC > 4 Then Return nRC

                    ' Delete the old column
                    nRC = DropColumn(rstrTableName, rzColumn.Name, rzErr)
                    ' From this drop onward the original values exist only in the TEMP_ column; a
                    ' failure before the final copy returns with the data left there.
                    If nRC > 4 Then Return nRC

                    ' Create a new column
                    nRC = CreateColumn(rstrTableName, rzColumn, rzErr)
                    ' The recreated column uses rzColumn's full definition, so it has the target
                    ' type and nullability before any data is copied back into it.
                    If nRC > 4 Then Return nRC

                    ' Copy the data from the temp column to the new column
                    nRC = CopyColumn(rstrTableName, zTempColumn.Name, rzColumn.Name, rzErr)
                    ' CopyColumn's UPDATE has no WHERE clause, so every row receives its value
                    ' back from the TEMP_ column.
                    If nRC > 4 Then Return nRC

                    ' Delete the temp column
                    nRC = DropColumn(rstrTableName, zTempColumn.Name, rzErr)
                    ' Returning here ends the rebuild so the ALTER COLUMN below is not also sent;
                    ' a warning from the final drop becomes 0.
                    If nRC <= 4 Then Return 0 Else Return nRC

                End If
            End If


            ' ****************************************************************************************
            ' ALTER TABLE <schema>.<table name> ALTER COLUMN <column name> <datatype>
            ' ****************************************************************************************

            ' ALTER TABLE cim_person ALTER COLUMN start_date datetime NULL
            ' ALTER TABLE vsRoles ALTER COLUMN number_of_devices int NULL

            Dim strSql As String
            ' ALTER COLUMN restates the whole definition from ToDDL, so type and nullability are
            ' both sent even when only one flag was set; with both flags False the method already
            ' returned 0 at the top.
            strSql = "ALTER TABLE " & DBAccessor.GetTableRef(rstrTableName) & " ALTER COLUMN " & rzColumn.ToDDL(DBAccessor.DbInfo)

            Dim nResult As Integer
            nResult = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::AlterColumn", rzErr)
            If nResult > 4 Then Return nResult

        End If

        Return 0

    End Function

    ''****************************************************************************************
    ''' Copies the data of one column to another column.
    ''' </summary>
    ''****************************************************************************************
    Public Function CopyColumn(ByVal rstrTableName As String, ByVal rstrFromCol As String, ByVal rstrToCol As String, ByVal rzErr As ErrorInfo) As Integer

        Dim strSql As String
        ' Each row's target column takes that same row's source value: for FromCol A and ToCol
        ' TEMP_A every TEMP_A becomes its row's A. Both names are bracketed, the table goes
        ' through GetTableRef.
        strSql = "UPDATE " & DBAccessor.GetTableRef(rstrTableName) & " SET " & rstrToCol.ToValidSqlObjectBracketedName() & "=" & rstrFromCol.ToValidSqlObjectBracketedName()
        Dim nRC As Integer = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CopyColumn", rzErr)
        If nRC > 4 Then Return nRC

        Return 0

    End Function

#End Region
#Region "View Methods"

    ''****************************************************************************************
    Public Function CreateView(ByVal rzView As DBView, ByVal rzErr As ErrorInfo) As Integer

        ' The whole CREATE statement comes from DBView.ToDDL for the current DbInfo; mzDBAccessor
        ' is the same object the DBAccessor property returns.
        Return DBAccessor.ExecuteCommand(rzView.ToDDL(mzDBAccessor.DbInfo), False, "DBAdministrator::CreateView", rzErr)

    End Function

    ''****************************************************************************************
    Public Function DropView(ByVal rstrViewName As String, ByVal rzErr As ErrorInfo) As Integer

        ' Unlike tables, the view name is only bracketed and not passed through GetTableRef, so no
        ' owner or database reference is added to it.
        Dim strSql = "DROP VIEW " & rstrViewName.ToValidSqlObjectBracketedName()
        Return DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::DropView", rzErr)

    End Function

    ''****************************************************************************************
    Public Function CreateAllViewsInSchema(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        ' Views are created in schema order; LoadSchema calls this only after every table exists,
        ' which views selecting from those tables depend on.
        For Each View As DBView In rzSchema.Views
            Dim nRC As Integer = CreateView(View, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllViewsInSchema(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        For Each Table As DBTable In rzSchema.Views
            ' Each entry is dropped by its name, stopping at the first code above 4.
            Dim nRC As Integer = DropView(Table.Name, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllViewsInList(ByVal rzViewNames As Strings, ByVal rzErr As ErrorInfo) As Integer

        ' Starting at 0 makes an empty list return 0; otherwise the last DropView code is returned
        ' as is, which may be a warning from 1 to 4.
        Dim nRC As Integer = 0
        For Each strViewName As String In rzViewNames
            nRC = DropView(strViewName, rzErr)
            If nRC > 4 Then Return nRC
        Next

        Return nRC

    End Function

    ''****************************************************************************************
    Public Function DropAllViewsInDatabase(ByVal rzErr As ErrorInfo) As Integer

        Dim ViewNames As New Strings
        ' Names are read from the database, so every view is dropped whether or not a schema
        ' describes it; on SQLite they come from sqlite_master.
        Dim nRC As Integer = GetAllViewNamesInDatabase(DBAccessor, ViewNames, rzErr)
        If nRC > 4 Then Return nRC

        Return DropAllViewsInList(ViewNames, rzErr)

    End Function

    ''****************************************************************************************
    Public Shared Function GetAllViewNamesInDatabase(ByVal rzDBAccessor As DBAccessor, ByRef rzViewNames As Strings, ByRef rzErr As ErrorInfo) As Integer

        If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then Return GetAllObjectNamesInSQLiteDatabase(rzDBAccessor, "view", rzViewNames, rzErr)
        Return GetAllObjectNamesInDatabase(rzDBAccessor, OleDbSchemaGuid.Views, rzViewNames, rzErr)

    End Function
#End Region
#Region "Index Methods"

    ''****************************************************************************************
    Public Function CreateIndex(ByVal rstrTableName As String, ByVal rzIndex As DBIndex, ByVal rzErr As ErrorInfo) As Integer

        ' CREATE [ UNIQUE ] [ CLUSTERED | NONCLUSTERED ] INDEX index_name
        ' ON { table | view } ( column [ ASC | DESC ] [ ,...n ] )
        ' [ WITH < index_option > [ ,...n] ]
        ' [ ON filegroup ]
        ' < index_option > ::= 
        ' [ PAD_INDEX ]
        ' [ [ , ] FILLFACTOR = fillfactor ]
        ' [ [ , ] IGNORE_DUP_KEY ]
        ' [ [ , ] DROP_EXISTING ]
        ' [ [ , ] STATISTICS_NORECOMPUTE ]

        ' ALTER TABLE STU_UNIV_PROGRAM_MAPPING  ADD CONSTRAINT XPkSTU_UNIV_PROGRAM_MAPPING
        ' PRIMARY KEY (UnivCode, UnivProgId, CimProgId) 

        Dim strSql As String

        ' A primary key is added as a named table constraint, while any other index becomes CREATE
        ' [UNIQUE] INDEX; IsUnique is consulted only on the second branch.
        If rzIndex.IsPrimary Then
            strSql = "ALTER TABLE "
            strSql &= DBAccessor.GetTableRef(rstrTableName)
            strSql &= " ADD "
            strSql &= "CONSTRAINT "
            strSql &= rzIndex.Name.ToValidSqlObjectBracketedName() & " PRIMARY KEY ("
        Else
            strSql = "CREATE "
            If rzIndex.IsUnique Then strSql &= "UNIQUE "
            strSql &= "INDEX "
            strSql &= rzIndex.Name.ToValidSqlObjectBracketedName()
            strSql &= " ON "
            strSql &= DBAccessor.GetTableRef(rstrTableName) & " ("
        End If

        ' Ascending columns get no keyword and descending ones " DESC", each followed by a comma
        ' the Trim removes: A ascending and B descending give "(A,B DESC)" with both names
        ' bracketed.
        For Each Column As DBIndexColumn In rzIndex.Columns
            strSql &= Column.Name.ToValidSqlObjectBracketedName()
            If Not Column.IsAscending Then
                strSql &= " DESC"
            End If
            strSql &= ","
        Next
        ' The SQLite rewrite that follows keeps everything from the first " (" onward. Example:
        ' primary key PK on table CIM_X over A and B descending becomes "CREATE UNIQUE INDEX", the
        ' bracketed name CIM_X_PK, " ON ", the table reference and " (A,B DESC)".
        strSql = strSql.Trim(","c) & ")"
        ' SQLite has no ADD CONSTRAINT and names indexes per database: a primary key becomes a
        ' unique index, and every index name is prefixed by its table's name. The column list stays.
        If DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then strSql = "CREATE " & If(rzIndex.IsPrimary OrElse rzIndex.IsUnique, "UNIQUE ", "") & "INDEX " & (rstrTableName & "_" & rzIndex.Name).ToValidSqlObjectBracketedName() & " ON " & DBAccessor.GetTableRef(rstrTableName) & strSql.Substring(strSql.IndexOf(" ("))

        ' Because of that rewrite, a primary key made on SQLite is read back by
        ' GetSchemaFromSQLiteDatabase as a unique index whose name has the table prefix stripped.
        Dim nRC As Integer = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::CreateIndex", rzErr)
        If nRC > 4 Then Return nRC

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropIndex(ByVal rstrTableName As String, ByVal rzIndex As DBIndex, ByVal rzErr As ErrorInfo) As Integer

        ' DROP INDEX 'table.index | view.index' [ ,...n ]
        ' DROP INDEX table_name.index_name [ ,...n ]
        ' ALTER TABLE table_name DROP CONSTRAINT constraint_name [ ,...n ]

        Dim strSql As String = ""
        ' Primary keys are dropped as the constraints CreateIndex added; plain indexes use each
        ' database's naming form: Access names the table after ON, Oracle needs only the index
        ' name, SQL Server qualifies it with the table reference and a dot.
        If rzIndex.IsPrimary Then
            strSql = "ALTER TABLE " & DBAccessor.GetTableRef(rstrTableName) & " DROP CONSTRAINT " & rzIndex.Name.ToValidSqlObjectBracketedName()
        Else
            Select Case DBAccessor.DbInfo.DBType
                Case DbInfo.DBSystemType.Access
                    strSql = "DROP INDEX " & rzIndex.Name.ToValidSqlObjectBracketedName() & " ON " & DBAccessor.GetTableRef(rstrTableName)
                Case DbInfo.DBSystemType.Oracle
                    strSql = "DROP INDEX " & rzIndex.Name.ToValidSqlObjectBracketedName()
                Case DbInfo.DBSystemType.SqlServer
                    strSql = "DROP INDEX " & DBAccessor.GetTableRef(rstrTableName) & "." & rzIndex.Name.ToValidSqlObjectBracketedName()
            End Select
        End If
        ' On SQLite this overrides both branches, primary keys included, since CreateIndex made
        ' every SQLite index with CREATE INDEX under a table-prefixed name; table CIM_X and index
        ' PK give the bracketed name CIM_X_PK.
        If DBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then strSql = "DROP INDEX " & (rstrTableName & "_" & rzIndex.Name).ToValidSqlObjectBracketedName()

        Dim nRC As Integer = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::DropIndex", rzErr)
        If nRC > 4 Then Return nRC

        Return 0

    End Function

    ''****************************************************************************************
    Public Function DropAllIndexes(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        ' Indexes are dropped table by table in schema order; the first code above 4 also skips
        ' every remaining table.
        For Each Table As DBTable In rzSchema.Tables
            For Each Index As DBIndex In Table.Indexes
                Dim nRC As Integer = DropIndex(Table.Name, Index, rzErr)
                If nRC > 4 Then Return nRC
            Next
        Next

        Return 0

    End Function

    ''****************************************************************************************
    Public Function CreateAllIndexes(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        ' CreateTable already makes each table's indexes, so calling this after
        ' CreateAllTablesInSchema would issue every index a second time.
        For Each Table As DBTable In rzSchema.Tables
            For Each Index As DBIndex In Table.Indexes
                Dim nRC As Integer = CreateIndex(Table.Name, Index, rzErr)
                If nRC > 4 Then Return nRC
            Next
        Next

        Return 0

    End Function

#End Region
#Region "Multi-Object Methods"

    ''****************************************************************************************
    ''' Removes any views then drops all tables in a schema.
    ''' </summary>
    ''****************************************************************************************
    Public Function UnLoadSchema(ByVal rzSchema As DBSchema, ByVal rblnTolerateFailure As Boolean, ByVal rzErr As ErrorInfo) As Integer

        'Drop all the Views
        For Each View As DBView In rzSchema.Views
            ' Views go first because they may select from the tables dropped below. With
            ' rblnTolerateFailure True every failure is ignored, both loops run to the end and the
            ' method returns 0.
            Dim nRC As Integer = DropView(View.Name, rzErr)
            If Not rblnTolerateFailure AndAlso nRC > 4 Then Return nRC
        Next

        'Drop all the Tables
        For Each Table As DBTable In rzSchema.Tables
            Dim nRC As Integer = DropTable(Table.Name, rzErr)
            If Not rblnTolerateFailure AndAlso nRC > 4 Then Return nRC
        Next

        Return 0

    End Function

#End Region
#Region "Schema Methods"

    ''****************************************************************************************
    Public Function LoadSchema(ByVal rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

        ' Create all tables
        Dim nRC As Integer = CreateAllTablesInSchema(rzSchema, rzErr)
        ' Tables, with their indexes and grants, must exist before the views that select from
        ' them, so the order of these two calls matters.
        If nRC > 4 Then Return nRC

        ' Create all views
        nRC = CreateAllViewsInSchema(rzSchema, rzErr)
        If nRC > 4 Then Return nRC

        ' Add the SYS table row
        Dim strSql = "INSERT INTO " & DBAccessor.GetTableRef("SYS") & " (SYSStatus,SYSDBSchema,SYSCacheLevel) VALUES(0,'" & rzSchema.SchemaLevel.ToString & "',0)"
        ' The schema must include a table named SYS, since this row is written only after all
        ' tables are made; it records status 0, cache level 0 and the schema level as text.
        nRC = DBAccessor.ExecuteCommand(strSql, False, "DBAdministrator::LoadSchema", rzErr)
        ' The failure code is replaced by error CIS279 added to rzErr, and whatever AddError
        ' returns is returned; the tables and views already created stay in place.
        If nRC > 4 Then Return rzErr.AddError(CimeraServerError.CIS279())

        'Return Success
        Return 0

    End Function

    ''****************************************************************************************
    ''' <summary>
    ''' Gets the system database schema        
    ''' </summary>
    ''' <param name="rzSchemaLevel"></param>
    ''' <param name="rzSchema"></param>
    ''' ************************************************************************************************
    Public Shared Function GetSchemaFromDatabase(ByVal rzDBAccessor As DBAccessor, ByVal reTableSubset As DBAdministrator.TableSchemaSubset, ByVal rstrTableNamePrefix As String, ByRef rzSchemaLevel As SchemaLevel, ByRef rzSchema As DBSchema, ByRef rzErr As ErrorInfo) As Integer

        ' SQLite has its own reader; otherwise only OleDb connections are read, since the rest of
        ' this method uses OLE DB schema rowsets, and any other connection type gets CIS285.
        If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then Return GetSchemaFromSQLiteDatabase(rzDBAccessor, reTableSubset, rstrTableNamePrefix, rzSchemaLevel, rzSchema, rzErr)
        ' Unsupported Database Type
        If rzDBAccessor.DbInfo.ConnectionType <> DbInfo.DBConnectionType.OleDb Then Return rzErr.AddError(CimeraServerError.CIS285())

        Dim nRC As Integer

        Dim DataReader As IDataReader = Nothing

        Try

            Dim zSystemStatus As CimeraStatus = Nothing
            nRC = SystemStatusControl.GetSystemStatus(rzDBAccessor, zSystemStatus, rzErr)
            ' The schema level comes from the system status rather than from the tables, and is
            ' written onto the root element below.
            If nRC > 4 Then Return nRC
            rzSchemaLevel = zSystemStatus.DBSchemaLevel

            ' Get the list of all table names
            Dim zConnection = CType(rzDBAccessor.Connection, OleDbConnection)
            Dim TableNames As Strings = Nothing
            nRC = GetAllTableNamesInDatabase(rzDBAccessor, TableNames, rzErr)
            ' Stricter than elsewhere: any code above 0 returns, and the value returned is
            ' rzErr.RC rather than nRC.
            If nRC > 0 Then Return rzErr.RC

            ' This table consists of all columns for all tables and views in the database
            Dim dtColumns As DataTable = zConnection.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Columns, Nothing)

            ' Gets the indexes and primary keys
            Dim dtIndexes As DataTable = zConnection.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Indexes, Nothing)

            ' Create the xml document
            Dim schemaDoc As System.Xml.XmlDocument = New XmlDocument()

            ' Create the root node
            Dim schemaNode As XmlElement = schemaDoc.CreateElement("Schema")
            ' The document has the shape Schema[SchemaLevel] > Table[Name] > Columns > Column, and
            ' Indexes > Index > IndexColumn; these element and attribute names are what the
            ' DBSchema constructor receives at the end.
            Dim attr As XmlAttribute = schemaDoc.CreateAttribute("SchemaLevel")
            attr.Value = rzSchemaLevel.ToString()
            schemaNode.Attributes.Append(attr)
            schemaDoc.AppendChild(schemaNode)

            ' Filtering follows reTableSubset: with BaseCimera, SYS is read and CIM_PERSON
            ' skipped; WithPrefix uses StartsWith, which compares case-sensitively.
            For Each sTableName As String In TableNames

                If _
                  (reTableSubset = TableSchemaSubset.AllTablesInDatabase) _
                  OrElse (reTableSubset = TableSchemaSubset.BaseCimera AndAlso sTableName.Length <= 3) _
                  OrElse (reTableSubset = TableSchemaSubset.WithPrefix AndAlso sTableName.StartsWith(rstrTableNamePrefix)) _
                  Then
                    ' Load the table metadata
                    Dim tableNode As XmlNode = schemaDoc.CreateElement("Table")
                    attr = schemaDoc.CreateAttribute("Name")
                    attr.Value = sTableName
                    tableNode.Attributes.Append(attr)
                    Dim columnsNode As XmlNode = schemaDoc.CreateElement("Columns")
                    tableNode.AppendChild(columnsNode)

                    ' Get all columns
                    For Each dr As DataRow In dtColumns.Select("TABLE_NAME = '" & sTableName & "'", "ORDINAL_POSITION ASC")

                        Dim columnElement As XmlElement = schemaDoc.CreateElement("Column")
                        ' Column rows are read by position: 3 gives the name, 10 the nullable
                        ' flag, 11 the OLE DB type code, 9 a flags value, 13 the length and 15 the
                        ' precision; the Select keeps this table's rows in ORDINAL_POSITION order.
                        Dim sCol = CStr(dr(3))
                        attr = schemaDoc.CreateAttribute("Name")
                        attr.Value = sCol
                        columnElement.Attributes.Append(attr)
                        attr = schemaDoc.CreateAttribute("Nullable")
                        attr.Value = CBool(dr(10)).ToString
                        columnElement.Attributes.Append(attr)

                        Dim nColLength = 0
                        ' When the length is DBNull it stays 0; it is written out only for the
                        ' text types selected further down.
                        If Not IsDBNull(dr(13)) Then
                            nColLength = CInt(dr(13))
                        End If

                        attr = schemaDoc.CreateAttribute("DataType")

                        Dim eDataType As DBDataType
                        ' Each OLE DB type maps to one DBDataType, with Boolean and
                        ' UnsignedTinyInt both becoming Logical; any unlisted type stops the whole
                        ' read with CIS286 naming the type, table and column, leaving rzSchema
                        ' unchanged.
                        Select Case CType(CInt(dr(11)), OleDbType)
                            Case OleDbType.Boolean
                                eDataType = DBDataType.Logical
                            Case OleDbType.Double
                                eDataType = DBDataType.Float
                            Case OleDbType.[Integer]
                                eDataType = DBDataType.Integer
                            Case OleDbType.UnsignedTinyInt
                                eDataType = DBDataType.Logical
                            Case OleDbType.SmallInt
                                eDataType = DBDataType.Integer16
                            Case OleDbType.BigInt
                                eDataType = DBDataType.Integer64
                            Case OleDbType.Char
                                ' Char becomes CharFixed when bit &H10 of the column-9 flags is
                                ' set and CharVariable otherwise.
                                If (CInt(dr(9)) And &H10) = &H10 Then
                                    eDataType = DBDataType.CharFixed
                                Else
                                    eDataType = DBDataType.CharVariable
                                End If
                            Case OleDbType.VarChar
                                eDataType = DBDataType.CharVariable
                            Case OleDbType.WChar
                                ' WChar with bit &H10 set is refused with CIS286; without it, both
                                ' bits of &H82 set give MemoFixed: flags &H82 give MemoFixed,
                                ' while &H80 And &H82 is &H80, not &H82, so &H80 gives
                                ' MemoVariable.
                                If (CInt(dr(9)) And &H10) = &H10 Then
                                    Return rzErr.AddError(CimeraServerError.CIS286(CType(CInt(dr(11)), OleDbType).ToString(), sTableName, sCol))
                                Else
                                    If (CInt(dr(9)) And &H82) = &H82 Then
                                        eDataType = DBDataType.MemoFixed
                                    Else
                                        eDataType = DBDataType.MemoVariable
                                    End If
                                End If
                            Case OleDbType.VarWChar
                                eDataType = DBDataType.MemoVariable
                            Case OleDbType.LongVarWChar
                                eDataType = DBDataType.MemoFixed
                            Case OleDbType.Date
                                eDataType = DBDataType.DateTime
                            Case Else
                                Return rzErr.AddError(CimeraServerError.CIS286(CType(CInt(dr(11)), OleDbType).ToString(), sTableName, sCol))
                        End Select

                        attr.Value = eDataType.ToString()
                        columnElement.Attributes.Append(attr)

                        Select Case eDataType
                            ' TextLength is written for CharVariable, CharFixed and MemoVariable
                            ' only; MemoFixed columns get none even when a length was read.
                            Case DBDataType.CharVariable, DBDataType.CharFixed, DBDataType.MemoVariable
                                attr = schemaDoc.CreateAttribute("TextLength")
                                attr.Value = CStr(nColLength)
                                columnElement.Attributes.Append(attr)
                        End Select

                        ' NumericPrecision is copied as text whenever the rowset holds a value,
                        ' whatever the data type.
                        If Not IsDBNull(dr(15)) Then
                            attr = schemaDoc.CreateAttribute("NumericPrecision")
                            attr.Value = CStr(dr(15))
                            columnElement.Attributes.Append(attr)
                        End If

                        columnsNode.AppendChild(columnElement)
                    Next

                    ' Let's get the indexes
                    Dim indexesNode As XmlNode = schemaDoc.CreateElement("Indexes")
                    tableNode.AppendChild(indexesNode)

                    ' Filtering on ORDINAL_POSITION=1 yields one row per index, from its first
                    ' column, so each index gets one Index element; the inner Select then gathers
                    ' all rows of that index by name, sorted by position, for its columns.
                    For Each idxDr As DataRow In dtIndexes.Select("TABLE_NAME = '" & sTableName & "' and ORDINAL_POSITION=1")
                        Dim sIndexName = CStr(idxDr(5))
                        Dim indexElement As XmlElement = schemaDoc.CreateElement("Index")
                        attr = schemaDoc.CreateAttribute("Name")
                        attr.Value = sIndexName
                        indexElement.Attributes.Append(attr)
                        attr = schemaDoc.CreateAttribute("Primary")
                        ' Columns 6, 7 and 8 of that first row give the Primary, Unique and
                        ' Clustered flags, written through CBool as "True" or "False".
                        attr.Value = CBool(idxDr(6)).ToString
                        indexElement.Attributes.Append(attr)
                        attr = schemaDoc.CreateAttribute("Unique")
                        attr.Value = CBool(idxDr(7)).ToString
                        indexElement.Attributes.Append(attr)
                        attr = schemaDoc.CreateAttribute("Clustered")
                        attr.Value = CBool(idxDr(8)).ToString
                        indexElement.Attributes.Append(attr)
                        For Each idxColDr As DataRow In dtIndexes.Select("TABLE_NAME = '" & sTableName & "' and INDEX_NAME = '" & sIndexName & "'", "ORDINAL_POSITION ASC")
                            Dim indexColElement As XmlElement = schemaDoc.CreateElement("IndexColumn")
                            attr = schemaDoc.CreateAttribute("Name")
                            ' Column 17 holds the indexed column's name and column 20 its sort
                            ' code; 1 is written as Ascending and every other value as Descending.
                            attr.Value = CStr(idxColDr(17))
                            indexColElement.Attributes.Append(attr)
                            attr = schemaDoc.CreateAttribute("Order")
                            If CInt(idxColDr(20)) = 1 Then
                                attr.Value = "Ascending"
                            Else
                                attr.Value = "Descending"
                            End If
                            indexColElement.Attributes.Append(attr)
                            indexElement.AppendChild(indexColElement)
                        Next
                        indexesNode.AppendChild(indexElement)
                    Next

                    ' The table element joins the root only once its columns and indexes are
                    ' complete; any error return happens before this point.
                    schemaNode.AppendChild(tableNode)

                End If

            Next

            ' rzSchema is assigned only on full success, so every earlier return leaves the
            ' caller's value as it was.
            rzSchema = New DBSchema(schemaDoc)

            Return 0

        Finally

            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then DataReader.Close()
            End If

        End Try

    End Function

    ''****************************************************************************************
    ''' <summary>
    ''' GetSchemaFromDatabase for SQLite, which has no OLE DB schema rowsets: the tables come from
    ''' sqlite_master, their columns and indexes from the table_info, index_list and index_xinfo
    ''' pragmas. Column types are read back from the texts the SQLITE branch of
    ''' DBColumn.GetDDLDataTypeText writes (so INTEGER reads as Int32 and DATETIME as DateTime),
    ''' and index names lose the table-name prefix CreateIndex gives them on SQLite.
    ''' </summary>
    ''****************************************************************************************
    Private Shared Function GetSchemaFromSQLiteDatabase(ByVal rzDBAccessor As DBAccessor, ByVal reTableSubset As DBAdministrator.TableSchemaSubset, ByVal rstrTableNamePrefix As String, ByRef rzSchemaLevel As SchemaLevel, ByRef rzSchema As DBSchema, ByRef rzErr As ErrorInfo) As Integer

        Dim zSystemStatus As CimeraStatus = Nothing
        Dim nRC As Integer = SystemStatusControl.GetSystemStatus(rzDBAccessor, zSystemStatus, rzErr)
        If nRC > 4 Then Return nRC
        rzSchemaLevel = zSystemStatus.DBSchemaLevel
        Dim TableNames As Strings = Nothing
        nRC = GetAllTableNamesInDatabase(rzDBAccessor, TableNames, rzErr)
        If nRC > 0 Then Return rzErr.RC

        ' Here the schema is built directly as objects instead of through an XML document,
        ' starting from the level read above; an error later returns with rzSchema holding the
        ' tables finished so far.
        rzSchema = New DBSchema(rzSchemaLevel)
        For Each sTableName As String In TableNames
            If (reTableSubset = TableSchemaSubset.AllTablesInDatabase) _
              OrElse (reTableSubset = TableSchemaSubset.BaseCimera AndAlso sTableName.Length <= 3) _
              OrElse (reTableSubset = TableSchemaSubset.WithPrefix AndAlso sTableName.StartsWith(rstrTableNamePrefix)) Then
                Dim zTable As New DBTable(sTableName)

                ' table_info: cid, name, type, notnull, dflt_value, pk
                Dim zRows As List(Of String()) = Nothing
                nRC = ReadSQLitePragma(rzDBAccessor, "pragma_table_info", sTableName, zRows, rzErr)
                If nRC > 4 Then Return nRC
                For Each zRow As String() In zRows
                    ' The declared type is upper-cased and split on both parentheses:
                    ' "varchar(40)" gives {"VARCHAR","40",""}, so element 0 picks the type and
                    ' element 1 the length, while "INTEGER" gives a single element and no length.
                    Dim zType() As String = zRow(2).ToUpper.Split("("c, ")"c)
                    Dim eDataType As DBDataType
                    Select Case zType(0)
                        Case "CHAR" : eDataType = DBDataType.char
                        Case "VARCHAR" : eDataType = DBDataType.varchar
                        Case "NVARCHAR" : eDataType = DBDataType.nvarchar
                        Case "TEXT" : eDataType = DBDataType.LongText
                        Case "TINYINT" : eDataType = DBDataType.Int8
                        Case "SMALLINT" : eDataType = DBDataType.Int16
                        Case "INTEGER" : eDataType = DBDataType.Int32
                        Case "FLOAT" : eDataType = DBDataType.Float
                        Case "DATETIME" : eDataType = DBDataType.DateTime
                        Case Else
                            ' Any other declared type text aborts the whole read with CIS286
                            ' naming that text, the table and the column.
                            Return rzErr.AddError(CimeraServerError.CIS286(zRow(2), sTableName, zRow(1)))
                    End Select
                    ' zRow(3) is the notnull value, so "0" makes the column nullable: the row
                    ' ("0","Code","VARCHAR(15)","1",…) gives a non-nullable varchar column named
                    ' Code with TextLength 15.
                    Dim zColumn As New DBColumn(zRow(1), eDataType, zRow(3) = "0")
                    If zType.Length > 1 Then zColumn.TextLength = CInt(zType(1))
                    zTable.Columns.Add(zColumn)
                Next

                ' index_list: seq, name, unique, origin, partial; index_xinfo: seqno, cid, name, desc, coll, key
                nRC = ReadSQLitePragma(rzDBAccessor, "pragma_index_list", sTableName, zRows, rzErr)
                If nRC > 4 Then Return nRC
                For Each zRow As String() In zRows
                    ' Only indexes whose origin is "c", made by CREATE INDEX, are kept; those
                    ' SQLite creates itself for UNIQUE or PRIMARY KEY constraints are skipped, and
                    ' every index CreateIndex writes on SQLite has origin "c".
                    If zRow(3) = "c" Then
                        ' The table prefix added by CreateIndex is stripped: for table CIM_X,
                        ' "CIM_X_PK" becomes "PK" by Substring from 5 + 1, while a name without
                        ' the prefix stays whole; zRow(2) of "1" marks the index unique.
                        Dim zIndex As New DBIndex(If(zRow(1).StartsWith(sTableName & "_"), zRow(1).Substring(sTableName.Length + 1), zRow(1)), False, zRow(2) = "1", False)
                        Dim zIndexColumns As List(Of String()) = Nothing
                        ' index_xinfo is queried with the full stored name, prefix included, since
                        ' that is the name SQLite holds.
                        nRC = ReadSQLitePragma(rzDBAccessor, "pragma_index_xinfo", zRow(1), zIndexColumns, rzErr)
                        If nRC > 4 Then Return nRC
                        For Each zIndexColumn As String() In zIndexColumns
                            ' Only rows with key "1" are the index's key columns, the others being
                            ' auxiliary entries; zIndexColumn(3) is the desc flag, so "0" is
                            ' passed for an ascending column.
                            If zIndexColumn(5) = "1" Then zIndex.Columns.Add(New DBIndexColumn(zIndexColumn(2), zIndexColumn(3) = "0"))
                        Next
                        zTable.Indexes.Add(zIndex)
                    End If
                Next

                ' A table is added only after all its columns and indexes were read without error.
                rzSchema.Tables.Add(zTable)
            End If
        Next

        Return 0

    End Function

    ''' <summary>
    ''' The rows of an SQLite pragma function (e.g. pragma_table_info) for one table or index, each
    ''' row's values as text.
    ''' </summary>
    Private Shared Function ReadSQLitePragma(ByVal rzDBAccessor As DBAccessor, ByVal rstrPragma As String, ByVal rstrName As String, ByRef rzRows As List(Of String()), ByRef rzErr As ErrorInfo) As Integer

        ' rzRows is replaced with a new list first, so on failure the caller receives an empty
        ' list rather than rows from an earlier call.
        rzRows = New List(Of String())
        Dim zRequest As New DBRequest_GENERAL(rzDBAccessor.DbInfo)
        zRequest.Sql = "SELECT * FROM " & rstrPragma & "(" & rzDBAccessor.DbInfo.GetParmRef("name") & ")"
        zRequest.AddParm("name", DbType.AnsiString, rstrName)
        Dim zReader As IDataReader = Nothing
        Dim nRC As Integer = rzDBAccessor.ExecuteQueryRequest(zRequest, zReader, False, "DBAdministrator::ReadSQLitePragma", rzErr)
        If nRC > 4 Then Return nRC
        While zReader.Read
            ' Every value is turned into text with ToString, so callers compare against strings
            ' such as "0", "1" and "c" and convert numbers back themselves.
            Dim zRow(zReader.FieldCount - 1) As String
            For intIndex As Integer = 0 To zReader.FieldCount - 1
                zRow(intIndex) = zReader.GetValue(intIndex).ToString
            Next
            rzRows.Add(zRow)
        End While
        zReader.Close()

        Return 0

    End Function

    ''' <summary>
    ''' BaseCimera keeps tables whose names have at most 3 characters, AllTablesInDatabase keeps
    ''' every table, and WithPrefix keeps names starting with the given prefix; both schema readers
    ''' apply these the same way.
    ''' </summary>
    Public Enum TableSchemaSubset
        BaseCimera
        AllTablesInDatabase
        WithPrefix
    End Enum

#End Region
#Region "Static Methods"

    ' ************************************************************************************************
    ''' <summary>
    ''' Create appropriate DBRequestParm object according to the value of the column's DBDataType.
    ''' </summary>
    ''' ************************************************************************************************
    Public Shared Function CreateDBRequestParmForColumn(ByVal rzDBColumn As DBColumn, ByVal rstrValue As String, ByVal rzDBInfo As DbInfo) As DBRequestParm

        ' Starts as Nothing, which is what the method returns for any DataType not listed in the
        ' Select Case.
        Dim zDBRequestParam As DBRequestParm = Nothing
        ' Numeric types convert the text with CType, so "12" becomes 12 and non-numeric text
        ' throws InvalidCastException; text types and dates pass the string through unconverted.
        Select Case rzDBColumn.DataType
            Case DBDataType.AutoNumber
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Int32, CType(rstrValue, Integer))
            Case DBDataType.Float
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Double, CType(rstrValue, Double))
            Case DBDataType.Integer16
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Int16, CType(rstrValue, Integer))
            Case DBDataType.Integer
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Int32, CType(rstrValue, Integer))
            Case DBDataType.Integer64
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Int64, CType(rstrValue, Long))
            Case DBDataType.Logical
                ' A Logical value is sent as Int16 on Oracle and as Byte elsewhere; either way the
                ' text is first converted to Integer, so "1" gives 1.
                If rzDBInfo.DBType = DbInfo.DBSystemType.Oracle Then
                    zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Int16, CType(rstrValue, Integer))
                Else
                    zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Byte, CType(rstrValue, Integer))
                End If
            Case DBDataType.MemoFixed, DBDataType.MemoVariable
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.String, rstrValue)
            Case DBDataType.CharFixed, DBDataType.CharVariable
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.AnsiString, rstrValue)
            Case DBDataType.Date
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.Date, rstrValue)
            Case DBDataType.DateTime
                zDBRequestParam = New DBRequestParm(rzDBColumn.Name, DbType.DateTime, rstrValue)
        End Select

        Return zDBRequestParam

    End Function

    ''****************************************************************************************
    ''' Gets the names of the tables or views in the database.
    ''' </summary>
    ''****************************************************************************************
    Private Shared Function GetAllObjectNamesInDatabase(ByVal rzDBAccessor As DBAccessor, ByVal rzOleDBSchemaGuid As Guid, ByRef rzObjectNames As Strings, ByRef rzErr As ErrorInfo) As Integer

        ' Get the list of tables
        rzObjectNames = New Strings
        Dim dt As New DataTable
        Try
            ' The reading method follows the connection type: OleDb uses its schema rowset,
            ' SqlClient queries INFORMATION_SCHEMA, None and File get CIS285, and any other
            ' connection type leaves dt empty so the result is an empty list with 0.
            Select Case rzDBAccessor.DbInfo.ConnectionType
                Case DbInfo.DBConnectionType.None, DbInfo.DBConnectionType.File
                    Return rzErr.AddError(CimeraServerError.CIS285())
                Case DbInfo.DBConnectionType.OleDb
                    dt = (CType(rzDBAccessor.Connection, OleDbConnection)).GetOleDbSchemaTable(rzOleDBSchemaGuid, Nothing)

                Case DbInfo.DBConnectionType.SqlClient

                    'Select 'dummycol1', 'dummycol2', table_name as Name, 'TABLE' 
                    'FROM INFORMATION_SCHEMA.Tables
                    'Where TABLE_TYPE ='BASE TABLE' 
                    '      TABLE_SCHEMA ='Root'

                    ' 5-31-2011 added schema fix to the method below
                    Dim cmd As SqlCommand = (CType(rzDBAccessor.Connection, SqlConnection)).CreateCommand()
                    ' The two literal columns pad the result so the name lands in column 2 and the
                    ' type text in column 3, the same positions the OLE DB Tables rowset uses,
                    ' letting one loop read either source.
                    Select Case rzOleDBSchemaGuid
                        Case OleDbSchemaGuid.Tables
                            cmd.CommandText = "SELECT 'dummycol1', 'dummycol2', table_name as Name, " & _
"'TABLE' FROM INFORMATION_SCHEMA.Tables " & _
"Where TABLE_TYPE ='BASE TABLE' AND " & _
"TABLE_SCHEMA = @Owner"
                        Case OleDbSchemaGuid.Views
                            cmd.CommandText = "SELECT 'dummycol1', 'dummycol2', table_name as Name, " & _
"'VIEW' FROM INFORMATION_SCHEMA.Views " & _
"WHERE TABLE_SCHEMA = @Owner"

                    End Select
                    ' Only objects in the schema named by DbInfo.Owner are returned; an owner of
                    ' Nothing is sent as an empty string rather than as Nothing.
                    cmd.Parameters.AddWithValue("@Owner", If(rzDBAccessor.DbInfo.Owner, ""))

                    Dim com As New SqlDataAdapter
                    com.SelectCommand = cmd
                    ' Any exception from the schema call or this query is caught and reported as
                    ' CIS302 carrying the exception.
                    com.Fill(dt)

            End Select

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS302(ex))
        End Try

        rzObjectNames = New Strings
        Dim strInfoType = ""
        Select Case rzOleDBSchemaGuid
            Case OleDbSchemaGuid.Tables : strInfoType = "TABLE"
            Case OleDbSchemaGuid.Views : strInfoType = "VIEW"
        End Select

        ' A row is kept only when column 3 equals "TABLE" or "VIEW" exactly, which leaves out
        ' system tables and other object types the OLE DB rowset lists; column 2 gives the name.
        For Each Dr As DataRow In dt.Rows
            If CStr(Dr.Item(3)) = strInfoType Then rzObjectNames.Add(CStr(Dr.Item(2)))
        Next Dr

        Return 0

    End Function

    ''****************************************************************************************
    ''' Gets the names of the tables or views (rstrType "table" or "view") of an SQLite database
    ''' from its sqlite_master; SQLite's own tables, named sqlite_..., are left out.
    ''' </summary>
    ''****************************************************************************************
    Private Shared Function GetAllObjectNamesInSQLiteDatabase(ByVal rzDBAccessor As DBAccessor, ByVal rstrType As String, ByRef rzObjectNames As Strings, ByRef rzErr As ErrorInfo) As Integer

        rzObjectNames = New Strings
        Dim zRequest As New DBRequest_GENERAL(rzDBAccessor.DbInfo)
        ' Both the type and the exclusion pattern are bound parameters; in LIKE the underscore
        ' matches any single character, so names such as "sqliteX…" are left out along with those
        ' starting "sqlite_".
        zRequest.Sql = "SELECT name FROM sqlite_master WHERE type=" & rzDBAccessor.DbInfo.GetParmRef("type") & " AND name NOT LIKE " & rzDBAccessor.DbInfo.GetParmRef("name")
        zRequest.AddParm("type", DbType.AnsiString, rstrType)
        zRequest.AddParm("name", DbType.AnsiString, "sqlite_%")
        Dim zReader As IDataReader = Nothing
        Dim nRC As Integer = rzDBAccessor.ExecuteQueryRequest(zRequest, zReader, False, "DBAdministrator::GetAllObjectNamesInSQLiteDatabase", rzErr)
        If nRC > 4 Then Return nRC
        ' Names are added in the order sqlite_master returns them, with no sorting.
        While zReader.Read
            rzObjectNames.Add(zReader.GetString(0))
        End While
        zReader.Close()

        Return 0

    End Function

#End Region

End Class
