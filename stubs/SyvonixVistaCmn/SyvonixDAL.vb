' Stand-in for the SyvonixDAL part of SyvonixVistaCmn.dll: the data layer, over SQLite files
' (Mono.Data.Sqlite) in place of the Jet databases. A connection string names the file with
' "Data Source=..."; a Jet "Provider=..." part is ignored.
Imports Mono.Data.Sqlite

Namespace SyvonixDAL

    Public NotInheritable Class QueryFactory
        Private Sub New()
        End Sub

        ''' <summary>A query on the default database, the setting SyvonixVistaDatabaseConnection.</summary>
        Public Shared Function GetQuery() As Query
            Return New Query(SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.SyvonixVistaDatabaseConnection))
        End Function

        Public Shared Function GetQuery(ByVal ConnectionString As String) As Query
            Return New Query(ConnectionString)
        End Function
    End Class

    Public Class QueryTransaction
        Friend ReadOnly Statements As New Generic.List(Of String)

        Public Sub Add(ByVal Sql As String)
            Statements.Add(Sql)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Statements.Count
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs SQL on one database file. Every Query on one file shares one open connection, so that
    ''' a write runs while a reader of the same database is open, as on Jet.
    ''' </summary>
    Public Class Query
        ''' <summary>A file database is ACCESS, OLE_DB and eMicrosoftJetOLEDB4 at once.</summary>
        Public Enum eProvider
            ACCESS = 0
            OLE_DB = 0
            eMicrosoftJetOLEDB4 = 0
            SQLServer = 1
        End Enum

        Private Shared ReadOnly m_Connections As New Generic.Dictionary(Of String, SqliteConnection)
        Private ReadOnly m_Connection As SqliteConnection
        Private m_LastException As Exception

        Public Sub New(ByVal ConnectionString As String)
            Dim Builder As New Common.DbConnectionStringBuilder()
            Try
                Builder.ConnectionString = ConnectionString
                Dim FilePath As String = Path.GetFullPath(CStr(Builder("Data Source")).Replace("\"c, Path.DirectorySeparatorChar))
                SyncLock m_Connections
                    If Not m_Connections.TryGetValue(FilePath, m_Connection) Then
                        If Not File.Exists(FilePath) Then Throw New FileNotFoundException("The database file does not exist.", FilePath)
                        m_Connection = New SqliteConnection("Data Source=" & FilePath)
                        m_Connection.Open()
                        m_Connections.Add(FilePath, m_Connection)
                    End If
                End SyncLock
            Catch ex As Exception
                m_LastException = ex
            End Try
        End Sub

        ''' <summary>The last failure of this query, or Nothing when its last call succeeded.</summary>
        Public ReadOnly Property LastException() As Exception
            Get
                Return m_LastException
            End Get
        End Property

        Public ReadOnly Property Provider() As eProvider
            Get
                Return eProvider.ACCESS
            End Get
        End Property

        Private Function OpenConnection() As SqliteConnection
            If m_Connection Is Nothing Then Throw New InvalidOperationException("There is no connection to the database.", m_LastException)
            Return m_Connection
        End Function

        Private Function CreateCommand(ByVal Sql As String, ByVal Values() As Object) As SqliteCommand
            Dim Command As SqliteCommand = OpenConnection().CreateCommand()
            ' Jet's counter type; an INTEGER primary key numbers itself in SQLite.
            Command.CommandText = Text.RegularExpressions.Regex.Replace(Sql, "\bAUTOINCREMENT\b", "INTEGER", Text.RegularExpressions.RegexOptions.IgnoreCase)
            For i As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return Command
        End Function

        ''' <summary>A reader on the result, or Nothing with LastException set.</summary>
        Public Function GetReader(ByVal Sql As String) As IDataReader
            Return GetReader(Sql, New Object() {})
        End Function

        Friend Function GetReader(ByVal Sql As String, ByVal ParamArray Values() As Object) As IDataReader
            m_LastException = Nothing
            Try
                Return CreateCommand(Sql, Values).ExecuteReader()
            Catch ex As Exception
                m_LastException = ex
                Return Nothing
            End Try
        End Function

        Public Function Execute(ByVal Sql As String) As Boolean
            Return Execute(Sql, New Object() {})
        End Function

        Friend Function Execute(ByVal Sql As String, ByVal ParamArray Values() As Object) As Boolean
            m_LastException = Nothing
            Try
                CreateCommand(Sql, Values).ExecuteNonQuery()
                Return True
            Catch ex As Exception
                m_LastException = ex
                Return False
            End Try
        End Function

        ''' <summary>Runs every statement of the transaction, or none of them.</summary>
        Public Function Execute(ByVal Transaction As QueryTransaction) As Boolean
            m_LastException = Nothing
            Dim Trans As SqliteTransaction = Nothing
            Try
                Trans = OpenConnection().BeginTransaction()
                For Each Sql As String In Transaction.Statements
                    CreateCommand(Sql, New Object() {}).ExecuteNonQuery()
                Next
                Trans.Commit()
                Return True
            Catch ex As Exception
                m_LastException = ex
                If Trans IsNot Nothing Then Trans.Rollback()
                Return False
            End Try
        End Function

        ''' <summary>One row for each user table, with TABLE_NAME and TABLE_TYPE ("TABLE").</summary>
        Public Function GetSchemaDatabase() As DataTable
            Dim Schema As New DataTable("Tables")
            Schema.Columns.Add("TABLE_NAME", GetType(String))
            Schema.Columns.Add("TABLE_TYPE", GetType(String))
            Dim Reader As IDataReader = GetReader("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%' ORDER BY name")
            If Reader Is Nothing Then Return Schema
            While Reader.Read()
                Schema.Rows.Add(Reader.GetString(0), "TABLE")
            End While
            Reader.Close()
            Return Schema
        End Function

        ''' <summary>The column schema of the table, named after it.</summary>
        Public Function GetSchemaTable(ByVal TableName As String) As DataTable
            m_LastException = Nothing
            Try
                Using Reader As IDataReader = CreateCommand("SELECT * FROM [" & TableName & "]", New Object() {}).ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)
                    Dim Schema As DataTable = Reader.GetSchemaTable()
                    Schema.TableName = TableName
                    Return Schema
                End Using
            Catch ex As Exception
                m_LastException = ex
                Return Nothing
            End Try
        End Function

        Public Shared Function FormatString(ByVal Value As String) As String
            Return Value.Replace("'", "''")
        End Function

        ''' <summary>-1 for true, 0 for false or a null.</summary>
        Public Shared Function FormatBoolean(ByVal Value As Object) As String
            If IsDBNull(Value) OrElse Not CBool(Value) Then Return "0"
            Return "-1"
        End Function

        Private Shared Function FormatValue(ByVal Field As IDbField) As String
            If Field.Type = DbObjectFactory.eFieldType.eText Then Return "'" & FormatString(Field.ValueAsString) & "'"
            Return Field.ValueAsString
        End Function

        Public Shared Function GetInsertQuery(ByVal TableName As String, ByVal Fields As IDbFieldCollection) As String
            Dim Names As New Generic.List(Of String)
            Dim Values As New Generic.List(Of String)
            For i As Integer = 0 To Fields.Count - 1
                Names.Add("[" & Fields(i).Name & "]")
                Values.Add(FormatValue(Fields(i)))
            Next
            Return "INSERT INTO [" & TableName & "] (" & String.Join(",", Names) & ") VALUES (" & String.Join(",", Values) & ")"
        End Function

        Public Shared Function GetUpdateQuery(ByVal TableName As String, ByVal Fields As IDbFieldCollection, ByVal WhereClause As String) As String
            Dim Pairs As New Generic.List(Of String)
            For i As Integer = 0 To Fields.Count - 1
                Pairs.Add("[" & Fields(i).Name & "]=" & FormatValue(Fields(i)))
            Next
            Return "UPDATE [" & TableName & "] SET " & String.Join(",", Pairs) & WhereClause
        End Function
    End Class

    Public Interface IDbField
        ReadOnly Property Name() As String
        ReadOnly Property Type() As DbObjectFactory.eFieldType
        Property Value() As Object
        ReadOnly Property ValueAsString() As String
        ReadOnly Property IsAutoIncrement() As Boolean
    End Interface

    Public Interface IDbFieldCollection
        Sub Add(ByVal Field As IDbField)
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As IDbField
        Default ReadOnly Property Item(ByVal Name As String) As IDbField
    End Interface

    Public NotInheritable Class DbObjectFactory
        Private Sub New()
        End Sub

        Public Enum eFieldType
            eNumber
            eText
            eOther
            NumericInteger = eNumber
            [String] = eText
        End Enum

        Public Shared Function GetDbField(ByVal Name As String, ByVal Type As eFieldType, ByVal Value As Object) As IDbField
            Return New DbField(Name, Type, Value, False)
        End Function

        Public Shared Function GetDbFieldCollection() As IDbFieldCollection
            Return New DbFieldCollection()
        End Function

        ''' <summary>One field for each column of the schema, with no value.</summary>
        Public Shared Function GetDbFieldCollection(ByVal SchemaTable As DataTable) As IDbFieldCollection
            Dim Fields As New DbFieldCollection()
            For Each Column As DataRow In SchemaTable.Rows
                Dim FieldType As eFieldType = eFieldType.eOther
                Select Case Type.GetTypeCode(CType(Column("DataType"), Type))
                    Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        FieldType = eFieldType.eNumber
                    Case TypeCode.String
                        FieldType = eFieldType.eText
                End Select
                Fields.Add(New DbField(CStr(Column("ColumnName")), FieldType, DBNull.Value, Not IsDBNull(Column("IsAutoIncrement")) AndAlso CBool(Column("IsAutoIncrement"))))
            Next
            Return Fields
        End Function

        Private Class DbField
            Implements IDbField
            Private ReadOnly m_Name As String
            Private ReadOnly m_Type As eFieldType
            Private ReadOnly m_IsAutoIncrement As Boolean
            Private m_Value As Object

            Public Sub New(ByVal Name As String, ByVal Type As eFieldType, ByVal Value As Object, ByVal IsAutoIncrement As Boolean)
                m_Name = Name
                m_Type = Type
                m_Value = Value
                m_IsAutoIncrement = IsAutoIncrement
            End Sub

            Public ReadOnly Property Name() As String Implements IDbField.Name
                Get
                    Return m_Name
                End Get
            End Property

            Public ReadOnly Property Type() As eFieldType Implements IDbField.Type
                Get
                    Return m_Type
                End Get
            End Property

            Public Property Value() As Object Implements IDbField.Value
                Get
                    Return m_Value
                End Get
                Set(ByVal value As Object)
                    m_Value = value
                End Set
            End Property

            Public ReadOnly Property ValueAsString() As String Implements IDbField.ValueAsString
                Get
                    If m_Value Is Nothing OrElse IsDBNull(m_Value) Then Return String.Empty
                    Return Convert.ToString(m_Value, Globalization.CultureInfo.InvariantCulture)
                End Get
            End Property

            Public ReadOnly Property IsAutoIncrement() As Boolean Implements IDbField.IsAutoIncrement
                Get
                    Return m_IsAutoIncrement
                End Get
            End Property
        End Class

        Private Class DbFieldCollection
            Implements IDbFieldCollection
            Private ReadOnly m_Fields As New Generic.List(Of IDbField)

            Public Sub Add(ByVal Field As IDbField) Implements IDbFieldCollection.Add
                m_Fields.Add(Field)
            End Sub

            Public ReadOnly Property Count() As Integer Implements IDbFieldCollection.Count
                Get
                    Return m_Fields.Count
                End Get
            End Property

            Default Public ReadOnly Property Item(ByVal Index As Integer) As IDbField Implements IDbFieldCollection.Item
                Get
                    Return m_Fields(Index)
                End Get
            End Property

            Default Public ReadOnly Property Item(ByVal Name As String) As IDbField Implements IDbFieldCollection.Item
                Get
                    Return m_Fields.Find(Function(Field) String.Equals(Field.Name, Name, StringComparison.OrdinalIgnoreCase))
                End Get
            End Property
        End Class
    End Class

    ''' <summary>The current row of a reader, as one field for each column of the table's schema.</summary>
    Public Class DbObjectComposite
        Private ReadOnly m_Fields As IDbFieldCollection

        Public Sub New(ByVal TableName As String, ByVal IdField As String, ByVal NameField As String, ByVal SchemaTable As DataTable, ByVal Reader As IDataReader)
            m_Fields = DbObjectFactory.GetDbFieldCollection(SchemaTable)
            For i As Integer = 0 To m_Fields.Count - 1
                m_Fields(i).Value = Reader(m_Fields(i).Name)
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As IDbField
            Get
                Return m_Fields(Name)
            End Get
        End Property
    End Class

    Public NotInheritable Class DbFile
        Private Sub New()
        End Sub

        Public Shared Sub Compact(ByVal FilePath As String)
            QueryFactory.GetQuery("Data Source=" & FilePath).Execute("VACUUM")
        End Sub

        ''' <summary>Copies the file into Folder, named with the date and time of the copy.</summary>
        Public Shared Sub DoBackup(ByVal FilePath As String, ByVal Folder As String)
            Dim Target As String = Folder & Path.GetFileNameWithoutExtension(FilePath) & "_" & Date.Now.ToString("yyyyMMdd_HHmmss") & Path.GetExtension(FilePath)
            File.Copy(FilePath, Target, True)
        End Sub
    End Class

    ''' <summary>
    ''' The id of the first row of a table whose field holds the value, or Nothing when the default
    ''' database has none.
    ''' </summary>
    Friend Class TableRow
        Implements SyvonixCommon.ILanguage, SyvonixExchange.IServer, SyvonixStyleSheet.ITabStyle, SyvonixChart.IChartTemplate, Analysis.XTab.IXTabSettings
        Private m_Id As Integer

        Public Shared Function Read(ByVal TableName As String, ByVal IdField As String, ByVal Field As String, ByVal Value As Object) As TableRow
            Dim Reader As IDataReader = QueryFactory.GetQuery().GetReader("SELECT [" & IdField & "] FROM [" & TableName & "] WHERE [" & Field & "]=@p0", Value)
            If Reader Is Nothing Then Return Nothing
            Try
                If Reader.Read() Then Return New TableRow With {.m_Id = CInt(Reader(0))}
                Return Nothing
            Finally
                Reader.Close()
            End Try
        End Function

        Public ReadOnly Property Id() As Integer Implements SyvonixCommon.ILanguage.Id, SyvonixExchange.IServer.Id, SyvonixStyleSheet.ITabStyle.Id, SyvonixChart.IChartTemplate.Id, Analysis.XTab.IXTabSettings.Id
            Get
                Return m_Id
            End Get
        End Property
    End Class

End Namespace
