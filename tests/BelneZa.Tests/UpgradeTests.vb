Imports SyvonixCommon

''' <summary>The start, the structure steps and the steps of the upgrade that need no stand-in engine.</summary>
Public Class UpgradeTests

    <Fact>
    Public Sub MissingDatabaseEndsWithExitCode1()
        Using Site As New TestSite()
            ' The connection string points at a file that does not exist, so reading the database
            ' version fails and the run must end with exit code 1.
            Assert.Equal(1, Site.Run("Data Source=" & Site.Root & "Data/Missing.mdb"))
            Assert.Contains("Cannot obtain the version of database.", TestSite.Log)
            ' Opening the missing database must not create an empty file in its place.
            Assert.False(File.Exists(Site.Root & "Data/Missing.mdb"))
        End Using
    End Sub

    <Fact>
    Public Sub UpgradeRunsEveryStep()
        Using Site As New TestSite()
            ' The report database gets old-layout AV_Users and AV_Language tables holding one row
            ' each, so the structure steps must add columns to tables that already hold data.
            Site.Execute("SyvonixVistaReport.mdb", "CREATE TABLE AV_Users (UserId LONG, UserName TEXT(150)); INSERT INTO AV_Users VALUES (10, 'Ann');
                CREATE TABLE AV_Language (LanguageId LONG); INSERT INTO AV_Language VALUES (2057)")
            ' The server is started first because, as the next test shows, the run stops without
            ' it. The server process must then exit within 5000 ms of the run.
            Dim Server As Process = Site.StartServer()
            Assert.Equal(0, Site.Run())
            Assert.True(Server.WaitForExit(5000))

            Dim Users As List(Of String) = Site.Columns("SyvonixVista.mdb", "AV_Users")
            Assert.Contains("LatestSurveyId", Users)
            Assert.Contains("CreatedBy", Users)
            Assert.DoesNotContain("IsZoomAccess", Site.Columns("SyvonixVista.mdb", "AV_Surveys"))
            Assert.DoesNotContain("isNotAvailable", Site.Columns("SyvonixVista.mdb", "AV_Language"))
            Assert.DoesNotContain("TotalRowsCaption", Site.Columns("SyvonixVista.mdb", "AV_Settings"))
            ' The query must return no rows, so all three tables must be gone.
            Assert.Empty(Site.Rows("SyvonixVista.mdb", "SELECT name FROM sqlite_master WHERE name IN ('AV_Zooms', 'AV_UserSettings', 'AV_Right_Options')"))
            Assert.Contains("PlugInId", Site.Columns("SyvonixVista.mdb", "AV_PlugIns"))
            Assert.Contains("PlugInId", Site.Columns("SyvonixVistaReport.mdb", "Events"))
            Assert.Contains("LatestSubPopMode", Site.Columns("SyvonixVistaReport.mdb", "AV_Users"))
            ' Rows joins each row's columns with '|'. The existing row keeps 10 and 'Ann', and the
            ' added UserLogin column comes back empty.
            Assert.Equal({"10|Ann|"}, Site.Rows("SyvonixVistaReport.mdb", "SELECT UserId, UserName, UserLogin FROM AV_Users"))
            ' The added DecimalSymbol and ThousandsSeparator columns give the existing row '.' and
            ' ','.
            Assert.Equal({"2057|.|,"}, Site.Rows("SyvonixVistaReport.mdb", "SELECT LanguageId, DecimalSymbol, ThousandsSeparator FROM AV_Language"))
            ' Take(5) checks only the order of the first five columns; any later columns are not
            ' checked.
            Assert.Equal({"GroupId", "CompanyId", "GroupName", "TabStyleId", "Description"}, Site.Columns("SyvonixVistaReport.mdb", "AV_Groups").Take(5))

            Dim FileVersion As String = FileVersionInfo.GetVersionInfo(Path.Combine(AppContext.ApplicationPath, "SyvonixVistaCmn.dll")).FileVersion
            ' The stored database version must equal the file version of SyvonixVistaCmn.dll in
            ' the application directory.
            Assert.Equal({FileVersion}, Site.Rows("SyvonixVista.mdb", "SELECT Version FROM AV_DatabaseVersion"))
            Assert.Contains("<add key=""WebSiteLocked"" value=""0"" />", File.ReadAllText(Path.Combine(AppContext.ApplicationPath, "AppSettings.xml")))
            ' Exactly two backup files must exist afterwards.
            Assert.Equal(2, Directory.GetFiles(Site.Root & "ServerResources/DbBackup").Length)
            Dim Xss As String = File.ReadAllText(Site.Root & "Web/XSSAllowedElements.xml")
            For Each Tag As String In {"font", "strike", "sub", "sup"}
                Assert.Contains("<Element Name=""" & Tag & """", Xss)
            Next
            ' The trace log's file name is built from today's date as yyyyMMdd, so a run that
            ' crosses midnight would be looked for in the wrong file.
            Assert.Contains("Update SyvonixVista database with the BelneZa", File.ReadAllText(Site.Root & "Logs/" & Date.Now.ToString("yyyyMMdd") & "_TraceLog.xml"))
            Assert.False(Directory.Exists(Site.Root & "Web/UserResources/TemporaryFiles/old"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutServerTheUpgradeStopsUnlessErrorsAreIgnored()
        Using Site As New TestSite()
            Assert.Equal(1, Site.Run())
            Assert.Contains("PLEASE START THE SyvonixVistaServer.exe BEFORE TO START THE UPDATER", TestSite.Log)
            ' The version is still 5.1, so the stop comes before the version is written.
            Assert.Equal({"5.1"}, Site.Rows("SyvonixVista.mdb", "SELECT Version FROM AV_DatabaseVersion"))

            ' The switch is lower case here but written /IgnoreErrors elsewhere, so the run must
            ' match it regardless of case.
            Assert.Equal(0, Site.Run("/ignoreerrors"))
            Assert.NotEqual({"5.1"}, Site.Rows("SyvonixVista.mdb", "SELECT Version FROM AV_DatabaseVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableSurveyListIsReportedAndTheSiteUnlocked()
        Using Site As New TestSite()
            ' Dropping this table makes the survey list unreadable.
            Site.Execute("SyvonixVista.mdb", "DROP TABLE AV_Survey_Categories")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Contains("ERROR: Cannot read the surveys", TestSite.ErrorLog)
            ' Even after this failure, WebSiteLocked must be back to 0 so that the site is not
            ' left locked.
            Assert.Contains("<add key=""WebSiteLocked"" value=""0"" />", File.ReadAllText(Path.Combine(AppContext.ApplicationPath, "AppSettings.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyRecycleBinDeletesTheRowsMarkedDeleted()
        Using Site As New TestSite()
            ' Company 2 is marked with -1 and folder 5 with 1, so both values must count as
            ' deleted, while folder 6 with 0 must be kept.
            Site.Execute("SyvonixVista.mdb", "INSERT INTO AV_Companies VALUES (2, 'Gone', -1); INSERT INTO AV_Folders (FolderId, isDeleted) VALUES (5, 1); INSERT INTO AV_Folders (FolderId, isDeleted) VALUES (6, 0)")
            ' With /EmptyRecycleBin the run is expected to return 1 even though the rows are
            ' deleted.
            Assert.Equal(1, Site.Run("/EmptyRecycleBin"))
            Assert.Equal({"1"}, Site.Rows("SyvonixVista.mdb", "SELECT CompanyId FROM AV_Companies"))
            Assert.Equal({"6"}, Site.Rows("SyvonixVista.mdb", "SELECT FolderId FROM AV_Folders"))
        End Using
    End Sub

    <Fact>
    Public Sub OldTraceLogsAreRewrittenUnlessSkipped()
        Using Site As New TestSite()
            Dim OldLog As String = Site.Root & "Logs/20090101_TraceLog.xml"
            Const OLD_LAYOUT As String = "<Log><Trace date=""2009-01-01"" type=""sys_Info"" title=""Start"" source=""Web"" message=""Started"" /></Log>"
            File.WriteAllText(OldLog, OLD_LAYOUT)
            Assert.Equal(0, Site.Run("/IgnoreErrors", "/SkipLogs"))
            ' With /SkipLogs the old log must stay the same, byte for byte.
            Assert.Equal(OLD_LAYOUT, File.ReadAllText(OldLog))

            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim NewLayout As New Xml.XmlDocument
            NewLayout.Load(OldLog)
            ' Comparing DocumentElement.OuterXml ignores the XML declaration. The attributes
            ' become capitalised, and the message attribute becomes the element's text.
            Assert.Equal("<TraceLog><Entry Date=""2009-01-01"" Type=""sys_Info"" Title=""Start"" Source=""Web"">Started</Entry></TraceLog>", NewLayout.DocumentElement.OuterXml)
        End Using
    End Sub

    <Fact>
    Public Sub AdminGroupGetsEverySurveyAndSurveysGetTheServer()
        Using Site As New TestSite()
            ' Surveys 1 and 2 get ServerId 0, and survey 4 gets ServerId 7.
            Site.Execute("SyvonixVista.mdb", "ALTER TABLE AV_Surveys ADD COLUMN ServerId LONG; UPDATE AV_Surveys SET ServerId=0; INSERT INTO AV_Surveys (SurveyId, Name, ServerId) VALUES (4, 'Elsewhere', 7)")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Equal({"1|1", "1|2", "1|4"}, Site.Rows("SyvonixVista.mdb", "SELECT GroupId, SurveyId FROM AV_GroupSurveyPackages WHERE UserId=0 ORDER BY SurveyId"))
            ' Surveys 1 and 2 end with 3 while survey 4 keeps its 7, so only the 0 values are
            ' replaced.
            Assert.Equal({"1|3", "2|3", "4|7"}, Site.Rows("SyvonixVista.mdb", "SELECT SurveyId, ServerId FROM AV_Surveys ORDER BY SurveyId"))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorLogHoldsEachErrorAfterItsItemLine()
        Using Site As New TestSite()
            ' An empty Held.qes and a directory named Held.dat.
            File.WriteAllText(Site.Root & "Surveys/Held.qes", "")
            Directory.CreateDirectory(Site.Root & "Surveys/Held.dat")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim Lines() As String = TestSite.ErrorLogLines
            Dim i As Integer = Array.FindIndex(Lines, Function(Line) Line.StartsWith("ERROR: The survey 'Lacked[2]'"))
            ' A value above 0 proves both that the error line was found and that a line comes
            ' before it.
            Assert.True(i > 0)
            Assert.Contains(BelneZa.Updater.PREFIX_ITEM_MESSAGE, Lines(i - 1))
            ' Nothing about the Held survey may appear in the error log.
            Assert.DoesNotContain("'Held[1]'", TestSite.ErrorLog)
        End Using
    End Sub

End Class
