Imports Mono.Data.Sqlite
Imports SyvonixCommon

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A folder laid out as a SyvonixVista install for one try: the databases made from Data/*.sql,
''' and AppSettings.xml beside the program pointed at them.
''' </summary>
Public Class TestSite
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per site keeps each try in its own folder. The trailing "/" lets callers append
    ''' subpaths directly.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "belneza-" & Guid.NewGuid().ToString("N")) & "/"
    ''' <summary>
    ''' Kept so that Dispose can kill a server that is still running.
    ''' </summary>
    Private m_Server As Process

    Public Sub New()
        For Each Folder As String In {"Data", "Surveys", "Install", "Mail", "Logs", "UserResources/Charts", "Web/UserResources/TemporaryFiles/old"}
            Directory.CreateDirectory(Root & Folder)
        Next
        ' The scripts are read from Data beside the test program, with {root} and {machine} filled
        ' in before the whole script runs as one command.
        CreateDatabase("SyvonixVista.mdb", "SyvonixVista51.sql")
        CreateDatabase("SyvonixVistaReport.mdb", "SyvonixVistaReport.sql")
        CreateDatabase("SyvonixNewVista.mdb", "SyvonixNewVista.sql")
        ' All sites share one AppSettings instance, and Save rewrites the single settings file
        ' beside the program, which is why the assembly turns off parallel test runs.
        Dim Settings As AppSettings = AppSettings.GetInstance()
        ' The strings name the Jet provider, while the tests open the same files through SQLite in
        ' Open.
        Settings(AppSettings.eKey.SyvonixVistaDatabaseConnection) = Connection("SyvonixVista.mdb")
        Settings(AppSettings.eKey.SyvonixVistaReportDatabaseConnection) = Connection("SyvonixVistaReport.mdb")
        Settings(AppSettings.eKey.UpdSyvonixVistaDatabaseConnection) = Connection("SyvonixNewVista.mdb")
        Settings(AppSettings.eKey.SyvonixNewVistaDBConnectionString) = Connection("SyvonixNewVista.mdb")
        ' Three keys point at the same reference database, SyvonixNewVista.mdb.
        Settings(AppSettings.eKey.iCodeConnectionString) = Connection("SyvonixNewVista.mdb")
        Settings(AppSettings.eKey.SyvonixPath) = Root & "Data/"
        Settings(AppSettings.eKey.AppRootSurveyPath) = Root & "Data/"
        Settings(AppSettings.eKey.AppRootServerResourcesPath) = Root
        Settings(AppSettings.eKey.GlobalDir) = Root
        Settings(AppSettings.eKey.SyvonixInstallPath) = Root & "Install/"
        Settings(AppSettings.eKey.SyvonixVistaRoot) = Root & "Web/"
        ' Unlike the other folder keys, this one has no trailing slash.
        Settings(AppSettings.eKey.eResourcesPath) = Root & "Web"
        Settings(AppSettings.eKey.XSSAllowedElements) = Root & "Web/XSSAllowedElements.xml"
        ' LiveUpdateTests looks in this folder for the notice mail.
        Settings(AppSettings.eKey.MailPickupDirectory) = Root & "Mail"
        Settings(AppSettings.eKey.WebSiteLocked) = "0"
        Settings(AppSettings.eKey.WebSiteParameters) = "-1"
        Settings.Save()
    End Sub

    Private Function Connection(ByVal Database As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Root & "Data/" & Database
    End Function

    Private Sub CreateDatabase(ByVal Database As String, ByVal Script As String)
        Dim Sql As String = File.ReadAllText(Path.Combine(AppContext.ApplicationPath, "Data", Script))
        Execute(Database, Sql.Replace("{root}", Root).Replace("{machine}", Environment.MachineName))
    End Sub

    Private Function Open(ByVal Database As String) As SqliteConnection
        ' Each call opens a new connection, which the caller must dispose.
        Dim Conn As New SqliteConnection("Data Source=" & Root & "Data/" & Database)
        Conn.Open()
        Return Conn
    End Function

    ''' <summary>Runs the SQL on the database, with @p0, @p1... as the values.</summary>
    Public Sub Execute(ByVal Database As String, ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using Conn As SqliteConnection = Open(Database), Command As SqliteCommand = Conn.CreateCommand()
            Command.CommandText = Sql
            For i As Integer = 0 To Values.Length - 1
                ' Parameter names follow position, so @p0 is Values(0), and SQL may use @p0 more
                ' than once.
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of the query, each as its column values joined with "|".</summary>
    Public Function Rows(ByVal Database As String, ByVal Sql As String) As List(Of String)
        Dim Result As New List(Of String)
        Using Conn As SqliteConnection = Open(Database), Command As SqliteCommand = Conn.CreateCommand()
            Command.CommandText = Sql
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                While Reader.Read()
                    ' The invariant culture keeps numbers such as 12.5 the same in any locale,
                    ' DBNull becomes "", and booleans become True or False.
                    Result.Add(String.Join("|", Enumerable.Range(0, Reader.FieldCount).Select(Function(i) Convert.ToString(Reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return Result
    End Function

    Public Function Columns(ByVal Database As String, ByVal Table As String) As List(Of String)
        Return Rows(Database, "SELECT name FROM pragma_table_info('" & Table & "')")
    End Function

    ''' <summary>Sets every empty column of the main database's table to the value.</summary>
    Public Sub FillNulls(ByVal Table As String, ByVal Value As Integer)
        For Each Column As String In Columns("SyvonixVista.mdb", Table)
            ' The brackets allow any column name. Only columns that are NULL are changed.
            Execute("SyvonixVista.mdb", "UPDATE " & Table & " SET [" & Column & "]=@p0 WHERE [" & Column & "] IS NULL", Value)
        Next
    End Sub

    ''' <summary>Runs the program as its users start it.</summary>
    Public Function Run(ByVal ParamArray Arguments() As String) As Integer
        ' Main runs in this process, so the program sees the AppSettings that the constructor
        ' saved, and its logs land beside the test program.
        Return BelneZa.Program.Main(Arguments)
    End Function

    Public Shared ReadOnly Property Log() As String
        Get
            ' BelneZa.log is shared by all sites, so it is read again whole each time.
            Return File.ReadAllText(Path.Combine(AppContext.ApplicationPath, "BelneZa.log"))
        End Get
    End Property

    Public Shared ReadOnly Property ErrorLog() As String
        Get
            Return File.ReadAllText(Path.Combine(AppContext.ApplicationPath, "BelneZaERROR.log"))
        End Get
    End Property

    Public Shared ReadOnly Property ErrorLogLines() As String()
        Get
            Return File.ReadAllLines(Path.Combine(AppContext.ApplicationPath, "BelneZaERROR.log"))
        End Get
    End Property

    ''' <summary>Starts the server stand-in as the README does: a copy of mono named after it.</summary>
    Public Function StartServer() As Process
        ' File.Copy without overwrite throws if the copy exists, so StartServer can be called at
        ' most once per site.
        File.Copy("/usr/bin/mono", Root & "SyvonixVistaServer")
        m_Server = Process.Start(New ProcessStartInfo(Root & "SyvonixVistaServer", Path.Combine(AppContext.ApplicationPath, "SyvonixVistaServer.exe")) With {.UseShellExecute = False})
        ' The half-second pause gives the server time to start before the test goes on.
        Threading.Thread.Sleep(500)
        Return m_Server
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a server that is still running is killed. The Root folder is left on disk.
        If m_Server IsNot Nothing AndAlso Not m_Server.HasExited Then m_Server.Kill()
    End Sub
End Class
