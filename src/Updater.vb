' Upgrades an application's database schema and data in place, and coordinates the processes,
' services and settings around the upgrade. The constructor opens two log writers and the main and
' report connections, then reads the stored schema version. Callers set the option properties and
' then call Execute. Execute kills or restarts the server and helper processes, stops two
' services, locks the web site through the shared AppSettings instance and runs a read-only
' survey-file check. It then calls Update, which adds missing columns and tables one table at a
' time and then runs a chain of data steps, each of which can end the run.
Option Explicit On

Partial Public Class Updater
    Private Const REG_PATH As String = "SOFTWARE\Jean Dupont\SyvonixVistaCmn\"

    ''' <summary>
    ''' Schema version read from the first row of AV_DatabaseVersion by the constructor; it stays
    ''' Nothing when that read fails, and both isCompatible and SyvonixVistaRights read its parts.
    ''' </summary>
    Private m_MyVersion As Version = Nothing
    ''' <summary>
    ''' Set by the constructor and by VerifyUpdDatabase when they fail, and exposed through
    ''' ErrorMessage; a later failure overwrites an earlier message.
    ''' </summary>
    Private m_strErrorMessage As String = String.Empty

    ''' <summary>
    ''' Shared settings object; indexer writes followed by Save persist the web-site lock and
    ''' parameter flags that Execute toggles before and after the update.
    ''' </summary>
    Private AppSettings As SyvonixCommon.AppSettings = SyvonixCommon.AppSettings.GetInstance()

    ''' <summary>
    ''' Main database connection, taken from the constructor argument or the factory default;
    ''' MyReportQuery comes from the report connection setting, and each schema step below picks one
    ''' or the other per table.
    ''' </summary>
    Private MyQuery As SyvonixDAL.Query = Nothing
    Private MyReportQuery As SyvonixDAL.Query = Nothing
    ''' <summary>
    ''' Both writers are opened with append set to False in the constructor, so each run replaces
    ''' the log files of the previous run.
    ''' </summary>
    Private MyLogFile As System.IO.StreamWriter = Nothing

    ''' <summary>
    ''' Option flags set through the public properties before Execute; the constructor reads none of
    ''' them.
    ''' </summary>
    Private m_isEmptyRecycleBin As Boolean = False
    Private m_isLiveUpdate As Boolean = False
    Private m_isSkipTranslation As Boolean = False
    Private m_isSkipLogs As Boolean = False
    Private m_isIgnoreError As Boolean = False

    Private Const DATABASE_ENCRYPT_KEY As String = "<DATABASE_ENCRYPT_KEY>"
    ''' <summary>
    ''' {0} is a language id to be filled in with String.Format.
    ''' </summary>
    Private Const SQL_QUERY_GET_TRANSLATION As String = "SELECT * FROM AV_Translation WHERE LanguageId={0}"
    Private m_strLastTraceItem As String = String.Empty
    Private m_MyErrorLog As System.IO.StreamWriter = Nothing
    ''' <summary>
    ''' Prefixes added to traced lines; MakeASurveysReport tags missing survey files with the error
    ''' prefix and surveys without a data directory with the warning prefix.
    ''' </summary>
    Public Const PREFIX_ITEM_MESSAGE As String = "--- "
    Public Const PREFIX_ERROR_MESSAGE As String = "ERROR: "
    Public Const PREFIX_WARNING_MESSAGE As String = "WARNING: "


    ''' <summary>
    ''' An empty argument selects the factory's default connection. A failed version read does not
    ''' throw: Version stays Nothing, and ErrorMessage is set and traced. isCompatible calls
    ''' CompareTo on that value, so Execute needs this read to succeed. Both log files are created
    ''' before any database access, so they exist even when connecting fails.
    ''' </summary>
    Public Sub New(Optional ByVal DatabaseConnection As String = "")

        Dim strLogFileName As String = SyvonixCommon.AppContext.ApplicationPath & "\BelneZa.log"
        Dim strSqlQuery As String
        Dim oReader As System.Data.IDataReader

        MyLogFile = New System.IO.StreamWriter(strLogFileName, False)
        m_MyErrorLog = New System.IO.StreamWriter(SyvonixCommon.AppContext.ApplicationPath & "\BelneZaERROR.log", False)

        If DatabaseConnection <> String.Empty Then
            MyQuery = SyvonixDAL.QueryFactory.GetQuery(DatabaseConnection)
        Else
            MyQuery = SyvonixDAL.QueryFactory.GetQuery()
        End If
        ' The report connection always comes from settings, even when a main connection string was
        ' passed in, so the two can point to different databases.
        MyReportQuery = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixVistaReportDatabaseConnection))

        strSqlQuery = "Select * from AV_DatabaseVersion"
        oReader = MyQuery.GetReader(strSqlQuery)
        If Not IsNothing(oReader) Then
            If oReader.Read Then
                ' Appending an empty string hands the Version constructor a String; a value that
                ' is not a dotted version string makes it throw.
                m_MyVersion = New Version(oReader.Item("Version") & "")
            Else
                ' A readable but empty AV_DatabaseVersion table ends up here, separate from the
                ' failed query handled below.
                m_strErrorMessage = "The format of database is incorrect."
                Me.Trace(m_strErrorMessage)
            End If
            oReader.Close()
        Else
            m_strErrorMessage = "Cannot obtain the version of database."
            Me.Trace(m_strErrorMessage)
        End If

    End Sub

    Public ReadOnly Property Version() As System.Version
        Get
            Return m_MyVersion
        End Get
    End Property


    Public ReadOnly Property ErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' When True, Execute replaces the installed binaries from a zip in the install path and
    ''' restarts the server itself. After Update it also restarts the manager service and sends a
    ''' notice mail when the update succeeds.
    ''' </summary>
    Public Property LiveUpdate() As Boolean
        Get
            Return m_isLiveUpdate
        End Get
        Set(ByVal value As Boolean)
            m_isLiveUpdate = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Update skips UpdateTranslation, so that step can neither run nor stop the run.
    ''' </summary>
    Public Property SkipTranslations() As Boolean
        Get
            Return m_isSkipTranslation
        End Get
        Set(ByVal value As Boolean)
            m_isSkipTranslation = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Update skips UpdateLogsFile.
    ''' </summary>
    Public Property SkipLogs() As Boolean
        Get
            Return m_isSkipLogs
        End Get
        Set(ByVal value As Boolean)
            m_isSkipLogs = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a missing server process no longer ends Execute early, and a failing checked step
    ''' no longer ends Update.
    ''' </summary>
    Public Property IgnoreErrors() As Boolean
        Get
            Return m_isIgnoreError
        End Get
        Set(ByVal value As Boolean)
            m_isIgnoreError = value
        End Set
    End Property

    ''' <summary>
    ''' When True, Execute deletes the rows flagged isDeleted from a fixed list of tables before any
    ''' process is touched.
    ''' </summary>
    Public Property EmptyRecycleBin() As Boolean
        Get
            Return m_isEmptyRecycleBin
        End Get
        Set(ByVal value As Boolean)
            m_isEmptyRecycleBin = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False early only when no server process is found and IgnoreErrors is off; otherwise
    ''' it returns the result of Update. Order matters: helpers are killed and services are stopped
    ''' before the site is locked and the schema is touched, and the lock is released only after
    ''' Update returns.
    ''' </summary>
    Public Function Execute() As Boolean
        ' The result of isCompatible only decides whether this extra line is traced; the upgrade
        ' goes ahead in both cases.
        If Not isCompatible() Then
            Me.Trace("The database is not up to date")
        End If
        Me.Trace("The database will be upgraded")

        ' The purge runs before the web-site flag is read and before any process is stopped.
        If m_isEmptyRecycleBin Then EmptyTheRecycleBin()

        ' The starting value is kept in bWebSiteAccess so that the same setting can be written
        ' back once the update is over.
        Dim bWebSiteAccess As Boolean = SyvonixCommon.Converter.ToBoolean(AppSettings(SyvonixCommon.AppSettings.eKey.WebSiteParameters))
        If bWebSiteAccess Then
            AppSettings(SyvonixCommon.AppSettings.eKey.WebSiteParameters) = "0"
            AppSettings.Save()
        End If

        Dim bResult As Boolean
        Dim oProcess As System.Diagnostics.Process = Nothing
        ' One pass over all processes. The server process is remembered, and when several names
        ' contain the text the last one wins. Any process whose name contains the task-manager
        ' text is killed, and a failed kill is only traced.
        Dim oProcesses() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()
        Dim i As Integer = 0
        For i = 0 To oProcesses.Length - 1
            If oProcesses(i).ProcessName.IndexOf("SyvonixVistaServer") <> -1 Then
                oProcess = oProcesses(i)
            End If
            If oProcesses(i).ProcessName.IndexOf("AVTasksManager") <> -1 Then
                Try
                    Me.Trace("Force to kill the process " & oProcesses(i).ProcessName)
                    oProcesses(i).Kill()
                Catch ex As System.Exception
                    Me.Trace(ex.Message)
                End Try
            End If
        Next

        ' The running server is killed so its files can be replaced. The archive in the install
        ' path is unpacked there, the post-installer is started, and a new server is started;
        ' oProcess then refers to that new process, so it is the one killed after Update.
        If m_isLiveUpdate Then
            If Not IsNothing(oProcess) Then oProcess.Kill()
            ' The install path is used with no separator added, for the archive, the parameter
            ' string and, read again below, the two executables.
            Dim pathLU As String = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixInstallPath)
            Dim oZipper As New SyvonixCommon.Zipper()
            ' pathLU is joined to file names with no separator, so SyvonixInstallPath must end
            ' with a backslash.
            oZipper.ZipPath = pathLU & "betaSyvonixCtrl.zip"
            oZipper.UnZip(pathLU)

            ' Start returns at once, so the post-installer may still be running when the server is
            ' started below.
            Dim oPostInstaller As New System.Diagnostics.Process()
            oPostInstaller.StartInfo.FileName = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixInstallPath) & "PostInstaller.exe"
            Dim param As String = pathLU & "SyvonixAPI.dll>" & pathLU & "SyvonixVistaCtrl.dll"
            oPostInstaller.StartInfo.Arguments = "type|3;f|" & param
            oPostInstaller.Start()

            oProcess = New System.Diagnostics.Process()
            oProcess.StartInfo.FileName = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixInstallPath) & "SyvonixVistaServer.exe"
            oProcess.Start()
        End If

        ' With IgnoreErrors on, a missing server is tolerated and oProcess stays Nothing, so the
        ' kill after Update is skipped.
        If IsNothing(oProcess) And Not m_isIgnoreError Then
            Me.Trace("PLEASE START THE SyvonixVistaServer.exe BEFORE TO START THE UPDATER")
            Return False
        End If

        ' Stop the SyvonixVistaListener service
        Dim oAVListenerService As New System.ServiceProcess.ServiceController("SyvonixVistaListener")
        ' Stop failures, such as a service that is not installed or is already stopped, are caught
        ' and traced so the run continues.
        If Not IsNothing(oAVListenerService) Then
            Me.Trace("Stop the service 'SyvonixVistaListener'")
            Try
                oAVListenerService.Stop()
            Catch ex As System.Exception
                Me.Trace(ex.Message)
            End Try
        End If
        ' Stop SyvonixVistaManager service
        Dim oAVManagerService As New System.ServiceProcess.ServiceController("SyvonixVistaManager")
        If Not IsNothing(oAVManagerService) Then
            Me.Trace("Stop the service 'SyvonixVistaManager'")
            Try
                oAVManagerService.Stop()
            Catch ex As System.Exception
                Me.Trace(ex.Message)
            End Try
        End If


        ' The lock is saved before the survey check and Update, so the site stays locked for the
        ' whole of both.
        Me.Trace("Lock the access to the web site")
        AppSettings(SyvonixCommon.AppSettings.eKey.WebSiteLocked) = "1"
        AppSettings.Save()
        ' A read-only check of survey files that only traces; its outcome never stops the update.
        MakeASurveysReport()
        ' The steps below run whatever Update returned: the site is unlocked and, for a live
        ' update, the manager service is restarted; the notice is sent only on success.
        bResult = Me.Update()
        ' This kills either the process found in the scan or the one started by the live-update
        ' branch.
        If Not IsNothing(oProcess) Then
            Me.Trace("Close the SyvonixVistaServer application")
            oProcess.Kill()
        End If

        Me.Trace("Unlock the access to the web site")
        AppSettings(SyvonixCommon.AppSettings.eKey.WebSiteLocked) = "0"
        ' A setting found enabled at the start is written back as -1; one found disabled keeps the
        ' value it already had.
        If bWebSiteAccess Then AppSettings(SyvonixCommon.AppSettings.eKey.WebSiteParameters) = "-1"
        AppSettings.Save()

        If m_isLiveUpdate Then
            Dim oAVMService As New System.ServiceProcess.ServiceController("SyvonixVistaManager")
            oAVMService.Start()

            Dim oSendEmail As SyvonixExchange.IMailSender
            oSendEmail = SyvonixExchange.MailFactory.GetMailSender()
            ' Sender, recipient and reply-to are all the same address; the message is built in
            ' every live update but sent only when bResult is True.
            Dim oMailObject As New System.Net.Mail.MailMessage()
            Dim authorMail As New System.Net.Mail.MailAddress("liveupdate@vendor.example", "Beta SyvonixVista LiveUpdate")
            oMailObject.To.Add(authorMail)
            oMailObject.Subject = "Syvonix - Beta SyvonixVista LiveUpdate"
            oMailObject.Body = "The live update was successfully done!"
            oMailObject.From = authorMail
            oMailObject.Sender = authorMail
            oMailObject.ReplyTo = authorMail
            If bResult Then oSendEmail.Send(oMailObject)
        End If


        Return bResult
    End Function

    ''' <summary>
    ''' Delete the records marked as deleted
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EmptyTheRecycleBin()
        Me.Trace("Empty the recycle bin")
        ' The twelve tables are purged in list order with one DELETE each; the names come from
        ' this fixed list, so no outside input is formatted into the SQL.
        Dim oArray As New System.Collections.ArrayList
        oArray.Add("AV_Companies")
        oArray.Add("AV_Groups")
        oArray.Add("AV_Users")
        oArray.Add("AV_Rights")
        oArray.Add("AV_Surveys")
        oArray.Add("AV_Language")
        oArray.Add("AV_ChartTemplates")
        oArray.Add("AV_Survey_Weightings")
        oArray.Add("AV_Survey_SubPopulations")
        oArray.Add("AV_Survey_Variables")
        oArray.Add("AV_TabStyles")
        oArray.Add("AV_Folders")

        Dim sTable As String
        ' A new query on the factory default connection is used instead of MyQuery, so the purge
        ' targets the default database even when the constructor was given another connection
        ' string. The result of each Execute is not checked.
        With SyvonixDAL.QueryFactory.GetQuery
            For Each sTable In oArray
                .Execute(String.Format("DELETE FROM {0} WHERE isDeleted<>0", sTable))
            Next
        End With
        Me.Trace("The recycle bin is now empty")
    End Sub

    Private Function isCompatible() As Boolean
        Dim appVersion As Version = SyvonixCommon.AppContext.ApplicationVersion
        If m_MyVersion.CompareTo(appVersion) < 0 Then
            Dim bMajor As Boolean = (m_MyVersion.Major = appVersion.Major)
            Dim bMinor As Boolean = (m_MyVersion.Minor = appVersion.Minor)
            Dim bBuild As Boolean = (m_MyVersion.Build = appVersion.Build)
            If bMajor Or bMinor Or bBuild Then Return False
            If Not VerifyUpdDatabase() Then Return False
        End If
        Return True
    End Function

    Private Function VerifyUpdDatabase() As Boolean
        Dim strSqlQuery As String
        Dim oReader As System.Data.IDataReader
        Dim MyUpdQuery As SyvonixDAL.Query

        ' A separate connection built from its own setting; a LastException set on the returned
        ' query marks a failed connection before any query runs.
        MyUpdQuery = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.UpdSyvonixVistaDatabaseConnection))

        If Not IsNothing(MyUpdQuery.LastException) Then
            m_strErrorMessage = "Cannot connect on UpdSyvonixVista database." & vbCrLf & "Source: SyvonixVista.csDatabase.VerifyUpdDatabase()"
            Return False
        End If

        strSqlQuery = "Select * from AV_DatabaseVersion"

        oReader = MyUpdQuery.GetReader(strSqlQuery)

        If IsNothing(oReader) Then
            m_strErrorMessage = "Cannot obtain the version of UpdSyvonixVista database." & vbCrLf & "Source: SyvonixVista.csDatabase.VerifyUpdDatabase()"
            Return False
        End If

        If oReader.Read Then
            Dim oUpdVersion As New Version(oReader.Item("Version") & "")
            Dim appVersion As Version = SyvonixCommon.AppContext.ApplicationVersion

            If oUpdVersion.CompareTo(appVersion) < 0 Then
                oReader.Close()
                m_strErrorMessage = "Incorrect version of UpdSyvonixVista database." & vbCrLf & "Source: SyvonixVista.csDatabase.VerifyUpdDatabase()"
                Return False
            End If
        Else
            m_strErrorMessage = "Cannot read the version of UpdSyvonixVista database." & vbCrLf & "Source: SyvonixVista.csDatabase.VerifyUpdDatabase()"
            oReader.Close()
            Return False
        End If

        oReader.Close()
        Return True
    End Function

    Private Function Update() As Boolean

        ' Runs in two phases. The backup, settings and schema steps up to EncryptUserInformations
        ' always run, and their outcomes are not checked. From UpdateSurveys on, a step that
        ' returns False ends Update with False unless IgnoreErrors is set, and the steps already
        ' done are not undone.
        DoBackup()

        UpdateApplicationSettings()

        UpdateXSSAllowedElements()

        ' Creation table Events for report
        SyvonixVistaReport_Events()

        ' Creation table AV_DatabaseVersion
        Me.SyvonixVistaDatabaseVersion()

        ' Update table AV_Servers
        SyvonixVistaServers()

        ' Update AV_Users table
        Me.SyvonixVistaUsers()

        ' Update AV_Groups table
        Me.SyvonixVistaGroups()

        ' Update AV_Companies table
        Me.SyvonixVistaCompanies()

        ' Update AV_Rights table
        Me.SyvonixVistaRights()

        ' Update AV_Surveys table
        Me.SyvonixVistaSurveys()

        ' Update AV_GroupSurveyPackages table
        Me.SyvonixVistaGroupSurveyPackages()

        ' Update AV_Menus table
        Me.SyvonixVistaMenus()

        ' Update AV_GroupSurveyPlugIn table
        Me.SyvonixVistaGroupSurveyPlugIn()

        ' Update AV_Parameters table
        Me.SyvonixVistaParameters()

        ' Update AV_PlugIn table
        Me.SyvonixVistaPlugIns()

        Me.SyvonixVistaPlugInParameters()

        ' Update AV_PlugInTranslation table
        Me.SyvonixVistaPlugInTranslation()

        ' Update AV_ChartTemplate table
        Me.SyvonixVistaChartTemplate()

        ' Update AV_TabStyle table
        Me.SyvonixVistaTabStyle()

        ' Update AV_Settings table
        Me.SyvonixVistaSettings()

        ' Update AV_Folder table
        Me.SyvonixVistaFolder()

        Me.SyvonixVistaFolderContent()

        ' Update AV_UserAdmin table
        Me.SyvonixVistaUserAdmin()

        ' Update AV_SurveyRemovedLanguages table
        Me.SyvonixVistaSurveyRemovedLanguages()

        ' Update AV_Language table
        Me.SyvonixVistaLanguage()

        ' Update AV_Translation table
        Me.SyvonixVistaTranslation()

        ' Update AV_Survey_Profile table
        Me.SyvonixVistaSurveyProfiles()

        ' Update AV_Survey_Weighting table
        Me.SyvonixVistaSurveyWeightings()

        ' Update AV_Survey_SubPopulation table
        Me.SyvonixVistaSubPopulation()

        ' Update AV_Survey_Variables table
        Me.SyvonixVistaCalculatedQuestions()

        ' Update AV_DbObject_Table table
        Me.SyvonixVistaDbObjectTable()

        ' Drop old tables
        Me.DropTables()

        Me.EncryptUserInformations()

        If Not m_isSkipLogs Then
            UpdateLogsFile()
        End If

        ' VB And does not short-circuit, so the step always runs. With IgnoreErrors True the test
        ' is (Not False) And (Not True), which is False, so the run goes on past the failed step.
        If Not UpdateSurveys() And Not m_isIgnoreError Then Return False

        If Not UpdateCalculations() And Not m_isIgnoreError Then Return False

        If Not UpdateMenus() And Not m_isIgnoreError Then Return False

        If Not UpdateScriptKeyWords() And Not m_isIgnoreError Then Return False

        If Not UpdateParameters() And Not m_isIgnoreError Then Return False

        If Not m_isSkipTranslation Then
            If Not UpdateTranslation() And Not m_isIgnoreError Then Return False
        End If

        If Not UpdateAdminGroup() And Not m_isIgnoreError Then Return False

        If Not UpdateTasks() And Not m_isIgnoreError Then Return False

        If Not UpdateRights() And Not m_isIgnoreError Then Return False

        If Not UpdateLanguages() And Not m_isIgnoreError Then Return False

        ' The result of UpdateSplashPage is not tested, so it cannot stop the run.
        UpdateSplashPage()

        If Not UpdateChartTemplate() And Not m_isIgnoreError Then Return False

        If Not UpdateSettings() And Not m_isIgnoreError Then Return False

        If Not UpdateSubPopulations() And Not m_isIgnoreError Then Return False

        If Not UpdatePortfolio() And Not m_isIgnoreError Then Return False

        If Not UpdatePortfolioItem() And Not m_isIgnoreError Then Return False

        If Not UpdateProfileQuestions() And Not m_isIgnoreError Then Return False

        If Not UpdateServers() And Not m_isIgnoreError Then Return False

        ' The stored version is written as the last checked step, after every earlier step has
        ' passed or been ignored.
        If Not UpdateDatabaseVersion() And Not m_isIgnoreError Then Return False

        ' Settings are reloaded only once all checked steps have passed or been ignored, ahead of
        ' the null cleanup, compaction, log entry and directory cleanup.
        AppSettings.Reload()

        CleanDatabaseNulls()

        ' Only a Jet database is compacted. SyvonixPath must end with a separator because the file
        ' name is appended directly.
        If MyQuery.Provider = SyvonixDAL.Query.eProvider.eMicrosoftJetOLEDB4 Then
            ' The file name is appended with no separator, so the configured path must end with
            ' one.
            Dim sAVDatabase As String = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixPath)
            sAVDatabase &= "SyvonixVista.mdb"
            SyvonixDAL.DbFile.Compact(sAVDatabase)
        End If

        ' Add the line to Log
        SyvonixVista.csLog.Trace(SyvonixVista.csLog.eType.sys_Info, "Update of SyvonixVista database", "Update SyvonixVista database with the BelneZa (version:" & SyvonixCommon.AppContext.ApplicationVersion.ToString & ")", "BelneZa")
        ' Reached only when no checked step ended the run early.
        CleanDirectories()

        Return True
    End Function

    Private Sub CleanDatabaseNulls()
        ' Walks every user table in the main database. For each number column that is not
        ' auto-increment, and for each text column, it queues one UPDATE that replaces NULL with 0
        ' or with an empty string; other field types are left as they are. All statements run as
        ' one QueryTransaction, and the trace line is written only when Execute reports success.
        System.Threading.Thread.Sleep(1000)
        Me.Trace("Replacing null values with default values")
        Dim tblSchema As System.Data.DataTable = MyQuery.GetSchemaDatabase
        Dim oTransaction As New SyvonixDAL.QueryTransaction
        Dim i As Integer = 0
        Dim fields As SyvonixDAL.IDbFieldCollection
        Dim tblTableSchema As System.Data.DataTable
        Dim j As Integer
        Dim sql As String


        For i = 0 To tblSchema.Rows.Count - 1
            ' Rows whose TABLE_TYPE is not TABLE, such as views or system tables, are skipped.
            If tblSchema.Rows(i).Item("TABLE_TYPE") = "TABLE" Then
                tblTableSchema = MyQuery.GetSchemaTable(tblSchema.Rows(i).Item("TABLE_NAME"))
                ' {0} appears twice, so one Format call fills both the SET and the WHERE column; a
                ' number column LatestSurveyId in AV_Users gives UPDATE [AV_Users] SET
                ' [LatestSurveyId]=0 WHERE [LatestSurveyId] IS NULL.
                sql = "UPDATE [" & tblTableSchema.TableName & "] SET [{0}]={1} WHERE [{0}] IS NULL"
                fields = SyvonixDAL.DbObjectFactory.GetDbFieldCollection(tblTableSchema)
                For j = 0 To fields.Count - 1
                    ' Auto-increment keys are left out of the number updates.
                    If fields.Item(j).Type = SyvonixDAL.DbObjectFactory.eFieldType.eNumber And Not fields.Item(j).IsAutoIncrement Then
                        oTransaction.Add(String.Format(sql, fields.Item(j).Name, 0))
                    End If
                    If fields.Item(j).Type = SyvonixDAL.DbObjectFactory.eFieldType.eText Then
                        oTransaction.Add(String.Format(sql, fields.Item(j).Name, "''"))
                    End If
                Next
            End If
        Next
        If MyQuery.Execute(oTransaction) Then
            Me.Trace("Writing default values")
        End If

    End Sub

    Private Sub MakeASurveysReport()
        ' Reports, without changing anything, survey categories whose file is missing (an error)
        ' or whose data directory is missing (a warning). Categories of Type 1 are excluded by the
        ' query. If the reader cannot be opened, it traces an error and returns without the
        ' closing banner.
        Me.Trace("----------------------------- Survey file verification -----------------------------")
        Dim sQuery As String
        Dim sQuestSchema As String
        Dim oReader As System.Data.IDataReader
        sQuery = "SELECT AV_Surveys.SurveyId, AV_Surveys.Name, AV_Survey_Categories.CategoryId, AV_Survey_Categories.Path, AV_Survey_Categories.Type FROM AV_Surveys INNER JOIN AV_Survey_Categories ON AV_Surveys.SurveyId = AV_Survey_Categories.SurveyId WHERE AV_Survey_Categories.Type<>1"
        oReader = MyQuery.GetReader(sQuery)
        If IsNothing(oReader) Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot read the surveys")
            Return
        End If
        While oReader.Read()
            If Not IO.File.Exists(CStr(oReader.Item("Path"))) Then
                Me.Trace(PREFIX_ERROR_MESSAGE & String.Format("The survey '{0}[{1}]' (category {2}, path {3}) cannot be found!", oReader.Item("Name"), oReader.Item("SurveyId"), oReader.Item("CategoryId"), oReader.Item("Path")))
            Else
                ' Paths ending in .qew are only checked for existence and never for a data
                ' directory.
                If CStr(oReader.Item("Path")).Substring(CStr(oReader.Item("Path")).Length - 4, 4) = ".qew" Then
                    Continue While
                End If
                ' The data directory is the path with .qes, .qew and .qem removed and .dat
                ' appended; C:\Surveys\s1.qes becomes C:\Surveys\s1.dat. Replace removes these
                ' texts wherever they appear in the path, not only at the end.
                sQuestSchema = CStr(oReader.Item("Path")).Replace(".qes", String.Empty)
                sQuestSchema = sQuestSchema.Replace(".qew", String.Empty)
                sQuestSchema = sQuestSchema.Replace(".qem", String.Empty)
                sQuestSchema += ".dat"
                ' The .dat path is tested as a directory, so a plain file with that name still
                ' gives the warning.
                If Not System.IO.Directory.Exists(sQuestSchema) Then
                    Me.Trace(PREFIX_WARNING_MESSAGE & String.Format("The survey '{0}[{1}]' (category {2}, path {3}) is not inverted!", oReader.Item("Name"), oReader.Item("SurveyId"), oReader.Item("CategoryId"), oReader.Item("Path")))
                End If
            End If
        End While
        oReader.Close()
        Me.Trace("----------------------------- End of survey file verification -----------------------------")
    End Sub

    ''' <summary>
    ''' Création et mise à jour de la table Version
    ''' </summary>
    Private Sub SyvonixVistaDatabaseVersion()
        ' Field definitions and their default values are appended in matching order to two arrays
        ' that start as Nothing and are grown by AddInArray, then passed together to AddFields;
        ' every schema step below follows the same pattern.
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing

        ' Add the fields
        AddInArray(cFields, "CompanyName " & GetFieldsType(eFieldsType.eText, 255))
        AddInArray(cValues, "CompanyName=''")
        AddInArray(cFields, "License " & GetFieldsType(eFieldsType.eMemo))
        AddInArray(cValues, "License=''")

        ' Add all the fields to connection AV Vista
        AddFields("AV_DatabaseVersion", cFields, cValues)
    End Sub

    ''' <summary>
    ''' Events exists only in the report database, so MyReportQuery is passed explicitly.
    ''' </summary>
    Private Sub SyvonixVistaReport_Events()
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing

        ' Add the fields
        AddInArray(cFields, "PlugInId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "PlugInId=0")

        ' Add all the fields to connection AV Vista
        AddFields(MyReportQuery, "Events", cFields, cValues)
    End Sub

    ''' <summary>
    ''' The two arrays are not cleared after the main-database call. The report copy of AV_Users is
    ''' therefore created with the first seven columns as well as the identity, login and preference
    ''' columns added afterwards.
    ''' </summary>
    Private Sub SyvonixVistaUsers()
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing

        ' Add the fields
        AddInArray(cFields, "LatestSurveyId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "LatestSurveyId=0")

        AddInArray(cFields, "DateOfPasswordChange " & GetFieldsType(eFieldsType.eDouble))
        AddInArray(cValues, "DateOfPasswordChange=0")

        AddInArray(cFields, "DateOfLastConnexion " & GetFieldsType(eFieldsType.eDouble))
        AddInArray(cValues, "DateOfLastConnexion=0")

        AddInArray(cFields, "IsDisabled " & GetFieldsType(eFieldsType.eBoolean))
        AddInArray(cValues, "IsDisabled=0")

        AddInArray(cFields, "IsVirtual " & GetFieldsType(eFieldsType.eBoolean))
        AddInArray(cValues, "IsVirtual=0")

        AddInArray(cFields, "SurveyDirectory " & GetFieldsType(eFieldsType.eText, 255))
        AddInArray(cValues, "SurveyDirectory=''")

        AddInArray(cFields, "ProfileDefViewMode " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "ProfileDefViewMode=0")

        ' Add all the fields to connection AV Vista
        AddFields("AV_Users", cFields, cValues)

        AddInArray(cFields, "UserId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "UserId=0")

        AddInArray(cFields, "CompanyId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "CompanyId=0")

        AddInArray(cFields, "GroupId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "GroupId=0")

        AddInArray(cFields, "RightId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "RightId=0")

        AddInArray(cFields, "LanguageId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "LanguageId=0")

        AddInArray(cFields, "UserName " & GetFieldsType(eFieldsType.eText, 150))
        AddInArray(cValues, "UserName=''")

        AddInArray(cFields, "UserEmail " & GetFieldsType(eFieldsType.eText, 150))
        AddInArray(cValues, "UserEmail=''")

        AddInArray(cFields, "UserLogin " & GetFieldsType(eFieldsType.eText, 255))
        AddInArray(cValues, "UserLogin=''")

        AddInArray(cFields, "UserPassword " & GetFieldsType(eFieldsType.eText, 255))
        AddInArray(cValues, "UserPassword=''")

        AddInArray(cFields, "LatestKeyWordSeparator " & GetFieldsType(eFieldsType.eText))
        AddInArray(cValues, "LatestKeyWordSeparator=''")

        AddInArray(cFields, "isUseBreakLine " & GetFieldsType(eFieldsType.eBoolean))
        AddInArray(cValues, "isUseBreakLine=0")

        AddInArray(cFields, "LatestSubPopMode " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "LatestSubPopMode=0")


        ' AddTable receives only the field definitions; AddFields then receives the same fields
        ' with their defaults on the report connection.
        AddTable(MyReportQuery, "AV_Users", cFields)
        AddFields(MyReportQuery, "AV_Users", cFields, cValues)
    End Sub

    ''' <summary>
    ''' Adds six columns to the main AV_Groups and drops LanguageId from it, then builds a separate
    ''' AV_Groups table in the report database.
    ''' </summary>
    Private Sub SyvonixVistaGroups()
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing
        ' Add all the fields
        AddInArray(cFields, "AlertLicenceEmail " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "AlertLicenceEmail=0")

        AddInArray(cFields, "dateOfExpiration " & GetFieldsType(eFieldsType.eDouble))
        AddInArray(cValues, "dateOfExpiration=0")

        'Add the DefaultSurveyId
        AddInArray(cFields, "DefaultSurveyId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "DefaultSurveyId=0")

        'Add the DefaultPlugInId
        AddInArray(cFields, "DefaultPlugInId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "DefaultPlugInId=0")

        'Add the HideAnalysisMode
        AddInArray(cFields, "HideAnalysisMode " & GetFieldsType(eFieldsType.eBoolean))
        AddInArray(cValues, "HideAnalysisMode=0")

        'Add the SendAlertTo
        AddInArray(cFields, "SendAlertTo " & GetFieldsType(eFieldsType.eText, 50))
        AddInArray(cValues, "SendAlertTo=''")
        ' Add all the fields to connection AV Vista
        AddFields("AV_Groups", cFields, cValues)

        ' Both arrays are reset so that the drop list and the report list start empty.
        cFields = Nothing
        cValues = Nothing

        ' LanguageId has no type because it is only passed to DropFields; the list is cleared
        ' before the report table's fields are added.
        AddInArray(cFields, "LanguageId") ' Suppress this field from the structure of the table

        'Drop the fields if they exist
        DropFields("AV_Groups", cFields)
        ' Only cFields needs resetting, because cValues is still empty from the reset above, so
        ' the two arrays line up again.
        cFields = Nothing

        AddInArray(cFields, "GroupId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "GroupId=0")

        AddInArray(cFields, "CompanyId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "CompanyId=0")

        AddInArray(cFields, "GroupName " & GetFieldsType(eFieldsType.eText))
        AddInArray(cValues, "GroupName=''")

        AddInArray(cFields, "TabStyleId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "TabStyleId=0")

        AddInArray(cFields, "Description " & GetFieldsType(eFieldsType.eMemo))
        AddInArray(cValues, "Description=''")

        AddTable(MyReportQuery, "AV_Groups", cFields)
        AddFields(MyReportQuery, "AV_Groups", cFields, cValues)

    End Sub

    Private Sub SyvonixVistaCompanies()
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing

        ' Add the fields
        AddInArray(cFields, "CompanyId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "CompanyId=0")

        AddInArray(cFields, "CompanyName " & GetFieldsType(eFieldsType.eText))
        AddInArray(cValues, "CompanyName=''")

        AddInArray(cFields, "Description " & GetFieldsType(eFieldsType.eMemo))
        AddInArray(cValues, "Description=''")

        AddInArray(cFields, "LanguageId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "LanguageId=0")

        AddTable(MyReportQuery, "AV_Companies", cFields)
        AddFields(MyReportQuery, "AV_Companies", cFields, cValues)
    End Sub

    ''' <summary>
    ''' Columns for the main AV_Rights and AV_Right_Options are added only when the stored version
    ''' has major 5 and minor below 2; 5.1 qualifies, while 5.2 and 4.9 do not. Description and
    ''' Definition are added whatever the version.
    ''' </summary>
    Private Sub SyvonixVistaRights()
        Dim cFields() As String = Nothing
        Dim cValues() As String = Nothing

        If m_MyVersion.Major = 5 And m_MyVersion.Minor < 2 Then
            ' Add the AdminLevel fields
            AddInArray(cFields, "AdminLevel " & GetFieldsType(eFieldsType.eLong))
            AddInArray(cValues, "AdminLevel=0")

            ' Add the isShowCalculatedResponse fields
            AddInArray(cFields, "isShowCalculatedResponse " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowCalculatedResponse=0")

            ' Add the isShowProfileColumns fields
            AddInArray(cFields, "isShowProfileColumns " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowProfileColumns=-1")

            ' Add the isShowProfileEdges fields
            AddInArray(cFields, "isShowProfileEdges " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowProfileEdges=-1")

            AddFields("AV_Rights", cFields, cValues)
        End If

        cFields = Nothing
        cValues = Nothing

        ' Add the Description field
        AddInArray(cFields, "Description " & GetFieldsType(eFieldsType.eMemo))
        ' The doubled quotes give the SQL text Description="", a double-quoted empty string, where
        ' the other steps use ''.
        AddInArray(cValues, "Description=""""")

        ' Add the Definition field
        AddInArray(cFields, "Definition " & GetFieldsType(eFieldsType.eMemo))
        AddInArray(cValues, "Definition=""""")

        AddFields("AV_Rights", cFields, cValues)

        ' Runs whatever the version, giving row RightId 1 admin level 4 with calculated responses
        ' shown.
        Dim sQuery As String = "Update AV_Rights set AdminLevel=4,isShowCalculatedResponse=-1 where RightId=1"
        MyQuery.Execute(sQuery)

        ' cFields and cValues still hold Description and Definition, so the report AV_Rights gets
        ' those two columns along with RightId and RightName.
        AddInArray(cFields, "RightId " & GetFieldsType(eFieldsType.eLong))
        AddInArray(cValues, "RightId=0")

        AddInArray(cFields, "RightName " & GetFieldsType(eFieldsType.eText, 150))
        AddInArray(cValues, "RightName=''")

        AddTable(MyReportQuery, "AV_Rights", cFields)
        AddFields(MyReportQuery, "AV_Rights", cFields, cValues)

        If m_MyVersion.Major = 5 And m_MyVersion.Minor < 2 Then
            cFields = Nothing
            cValues = Nothing

            AddInArray(cFields, "isShowFolder0 " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowFolder0=0")

            AddInArray(cFields, "isShowCalculation0 " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowCalculation0=0")

            AddInArray(cFields, "isShowCalculation1 " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowCalculation1=0")

            AddInArray(cFields, "isShowCalculation2 " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowCalculation2=0")

            AddInArray(cFields, "isShowCalculation3 " & GetFieldsType(eFieldsType.eBoolean))
            AddInArray(cValues, "isShowCalculation3=0")

            AddFields("AV_Right_Options", cFields, cValues)

            ' Right 1 gets every new option set to -1, while other rows keep the default 0 given
            ' above.
            Dim sOptionsQuery As String = "Update AV_Right_Options set isShowFolder0=-1,isShowCalculation0=-1,isShowCalculation1=-1,isShowCalculation2=-1,isShowCalculation3=-1 where RightId=1"
            MyQuery.Execute(sOptionsQuery)
        End If
    End Sub

End Class
