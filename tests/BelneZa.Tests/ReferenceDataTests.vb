''' <summary>Reference data from the reference databases, translations, languages, tasks and versions.</summary>
Public Class ReferenceDataTests

    ''' <summary>
    ''' MAIN is the database being upgraded, and NEW_DB is the reference database that TestSite
    ''' points the update connection keys at.
    ''' </summary>
    Private Const MAIN As String = "SyvonixVista.mdb"
    Private Const NEW_DB As String = "SyvonixNewVista.mdb"

    <Fact>
    Public Sub ReferenceTablesAreReplaced()
        Using Site As New TestSite()
            ' Both tables are emptied first, so each holds only the rows inserted below and the
            ' asserts can list the exact result.
            For Each Db As String In {MAIN, NEW_DB}
                Site.Execute(Db, "DELETE FROM AV_Calculations; DELETE FROM AV_ScriptKeyWords")
            Next
            ' The rows with id 99 exist only in MAIN and must be gone after the run, which shows
            ' the tables are replaced rather than merged.
            Site.Execute(MAIN, "INSERT INTO AV_Calculations (CalculationId) VALUES (99); INSERT INTO AV_Menus (MenuOrder) VALUES (99); INSERT INTO AV_ScriptKeyWords (KeyWordId) VALUES (99)")
            ' Doubled quotes store one quote, so 'Count of ''all''' stores Count of 'all'. The -1
            ' and 0 flags are expected back from MAIN as True and False.
            Site.Execute(NEW_DB, "INSERT INTO AV_Calculations VALUES (1, 'Count of ''all''', 0, 1, 0, 'lblCount', 1, -1, 0);
                INSERT INTO AV_Menus VALUES (1, 0, 1, 'File', 'mnuFile', 'open(''x'')', 0, 0, 'F', 'Ctrl+F', 'file.png', 'tipFile', -1, 0, 0, 0, -1);
                INSERT INTO AV_ScriptKeyWords VALUES (5, 2057, 'if', 'if ''x''', 'tipIf', 1, 2);
                INSERT INTO AV_Parameters VALUES (8, 'Max ''rows''', 1, 'lblMax', 'MaxRows', '100')")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Equal({"1|Count of 'all'|0|1|0|lblCount|1|True|False"}, Site.Rows(MAIN, "SELECT * FROM AV_Calculations"))
            Assert.Equal({"1|0|1|File|mnuFile|open('x')|False|False|F|Ctrl+F|file.png|tipFile|True|False|False|False|True"},
                         Site.Rows(MAIN, "SELECT MenuOrder, ParentId, MenuType, Name, TranslationKey, Action, isChecked, isDisabled, Mnemonic, ShortCut, IconSrc, ToolTipTransKey, isInToolBar, isContainSubMenu, isAdminOnly, AsPlugIn, AddSeparatorAfter FROM AV_Menus"))
            Assert.Equal({"5|2057|if|if 'x'|tipIf|1|2"}, Site.Rows(MAIN, "SELECT * FROM AV_ScriptKeyWords"))
            Assert.Equal({"8|Max 'rows'|1|lblMax|MaxRows|100"}, Site.Rows(MAIN, "SELECT * FROM AV_Parameters"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableReferenceTableStopsTheUpgradeAndKeepsTheLocalRows()
        Using Site As New TestSite()
            ' With the table dropped from NEW_DB, reading its records fails.
            Site.Execute(NEW_DB, "DROP TABLE AV_ScriptKeyWords")
            Site.Execute(MAIN, "INSERT INTO AV_ScriptKeyWords (KeyWordId) VALUES (99)")
            Site.StartServer()
            ' Without /IgnoreErrors the failure makes Run return 1.
            Assert.Equal(1, Site.Run())
            Assert.Contains("Cannot obtain the set of records of AV_ScriptKeyWords.", TestSite.Log)
            ' Row 99 stays and the version stays 5.1, the value MAIN holds from
            ' SyvonixVista51.sql, so the failure stops the upgrade before anything is written.
            Assert.Equal({"99"}, Site.Rows(MAIN, "SELECT KeyWordId FROM AV_ScriptKeyWords"))
            Assert.Equal({"5.1"}, Site.Rows(MAIN, "SELECT Version FROM AV_DatabaseVersion"))
        End Using
    End Sub

    <Fact>
    Public Sub ReferenceRowThatCannotBeWrittenKeepsTheLocalRows()
        Using Site As New TestSite()
            ' AV_Parameters is created in MAIN here so that it, too, holds a local row 99 that
            ' must survive.
            Site.Execute(MAIN, "INSERT INTO AV_Calculations (CalculationId) VALUES (99); INSERT INTO AV_Menus (MenuOrder) VALUES (99); INSERT INTO AV_ScriptKeyWords (KeyWordId) VALUES (99);
                CREATE TABLE AV_Parameters (ParameterId LONG, Description MEMO, Type LONG, TranslationKey TEXT(50), ParameterName TEXT(50), ParameterValue TEXT(50)); INSERT INTO AV_Parameters (ParameterId) VALUES (99)")
            ' Each NEW_DB table gets one row with a NULL, and the test expects writing that row
            ' into MAIN to fail for all four tables.
            Site.Execute(NEW_DB, "INSERT INTO AV_Calculations VALUES (1, 'Count', NULL, 1, 0, 'lblCount', 1, -1, 0);
                INSERT INTO AV_Menus (MenuOrder, ParentId, MenuType) VALUES (NULL, 0, 1);
                INSERT INTO AV_ScriptKeyWords VALUES (5, 2057, 'if', 'if', 'tipIf', NULL, 2);
                INSERT INTO AV_Parameters VALUES (8, 'Max', NULL, 'lblMax', 'MaxRows', '100')")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            For Each Table As String In {"AV_Calculations", "AV_Menus", "AV_ScriptKeyWords", "AV_Parameters"}
                Assert.Contains("Cannot update the records of " & Table & ".", TestSite.Log)
                ' Only the first column of each row is compared, so all that must remain in each
                ' table is the local row 99.
                Assert.Equal({"99"}, Site.Rows(MAIN, "SELECT * FROM " & Table).Select(Function(Row) Row.Split("|"c)(0)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' MAIN keeps only languages 1036 and 1031, with German k1, an old French k1 and a French k2
    ''' marked as customized (-1). NEW_DB holds English (2057) k1 to k3 and French k1 and k3, all
    ''' with version 2.
    ''' </summary>
    Private Shared Sub AddTranslations(ByVal Site As TestSite)
        Site.Execute(MAIN, "DELETE FROM AV_Language; INSERT INTO AV_Language (LanguageId) VALUES (1036), (1031);
            ALTER TABLE AV_Translation ADD COLUMN IsCustomized YESNO;
            INSERT INTO AV_Translation VALUES ('k1', 'De1', 1, 1031, 1, 0), ('k1', 'Fr1 old', 1, 1036, 1, 0), ('k2', 'Fr2 custom', 1, 1036, 1, -1)")
        Site.Execute(NEW_DB, "INSERT INTO AV_Language VALUES (1036, 'French');
            INSERT INTO AV_Translation VALUES ('k1', 'En1', 1, 2057, 2), ('k2', 'En2', 1, 2057, 2), ('k3', 'En3', 1, 2057, 2), ('k1', 'Fr1 new', 1, 1036, 2), ('k3', 'Fr3', 1, 1036, 2)")
    End Sub

    <Fact>
    Public Sub TranslationsGetTheMissingKeysAndTheNewCaptions()
        Using Site As New TestSite()
            AddTranslations(Site)
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' Traced: 1031 has no rows in NEW_DB, so it keeps De1 and gets k2 and k3 from the
            ' English captions. 1036 takes Fr1 new, keeps the customized Fr2, and gets Fr3. No
            ' 2057 rows appear because MAIN has no language 2057.
            Assert.Equal({"1031|k1|De1|0", "1031|k2|En2|0", "1031|k3|En3|0", "1036|k1|Fr1 new|0", "1036|k2|Fr2 custom|-1", "1036|k3|Fr3|0"},
                         Site.Rows(MAIN, "SELECT LanguageId, TranslationKey, TranslationCaption, CAST(IsCustomized AS INTEGER) FROM AV_Translation ORDER BY LanguageId, TranslationKey"))
        End Using
    End Sub

    <Fact>
    Public Sub SkipTranslationsLeavesTheTranslations()
        Using Site As New TestSite()
            AddTranslations(Site)
            Const QUERY As String = "SELECT LanguageId, TranslationKey, TranslationCaption, TranslationVersion FROM AV_Translation ORDER BY LanguageId, TranslationKey"
            Dim Before As List(Of String) = Site.Rows(MAIN, QUERY)
            ' Even TranslationVersion must match, so with /SKIPTRANSLATIONS no translation row is
            ' touched at all.
            Assert.Equal(0, Site.Run("/IgnoreErrors", "/SKIPTRANSLATIONS"))
            Assert.Equal(Before, Site.Rows(MAIN, QUERY))
        End Using
    End Sub

    <Fact>
    Public Sub LanguagesAreRenumbered()
        Using Site As New TestSite()
            ' User 1 uses the language -2 so the test can check that users follow the renumbering.
            Site.Execute(MAIN, "INSERT INTO AV_Language (LanguageId) VALUES (-2); INSERT INTO AV_Users (UserId, LanguageId) VALUES (1, -2)")
            ' The style files carry the language id in their names, so they must be renamed along
            ' with the languages.
            Dim Styles As String = Site.Root & "Web/Pages/Analyse/BuildTabStyle/ExampleStyle_"
            Directory.CreateDirectory(Path.GetDirectoryName(Styles))
            File.WriteAllText(Styles & "-1.xml", "<style />")
            File.WriteAllText(Styles & "-2.xml", "<style />")
            File.WriteAllText(Site.Root & "Web/LicenseAgreement.xml", "<Licenses><License lg=""-1"" /><License lg=""-2"" /><License lg=""1031"" /></Licenses>")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' By the expected results, -1 becomes 2057 and -2 becomes 1036 in the table, in the
            ' user's row, in the style file names and in the license lg attributes. The lg value
            ' 1031 stays as it is.
            Assert.Equal({"1036", "2057"}, Site.Rows(MAIN, "SELECT LanguageId FROM AV_Language ORDER BY LanguageId"))
            Assert.Equal({"1036"}, Site.Rows(MAIN, "SELECT LanguageId FROM AV_Users"))
            Assert.True(File.Exists(Styles & "2057.xml") And File.Exists(Styles & "1036.xml") And Not File.Exists(Styles & "-1.xml"))
            Dim License As New Xml.XmlDocument
            License.Load(Site.Root & "Web/LicenseAgreement.xml")
            Assert.Equal({"2057", "1036", "1031"}, License.SelectNodes("//@lg").Cast(Of Xml.XmlNode).Select(Function(Node) Node.Value))
        End Using
    End Sub

    <Fact>
    Public Sub MissingTaskTypesAreAdded()
        Using Site As New TestSite()
            ' Task type 4 already exists with its own key, which must be kept rather than
            ' overwritten.
            Site.Execute(MAIN, "INSERT INTO AV_TaskType (TaskTypeId, TranslationKey) VALUES (4, 'custom4')")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim Tasks As List(Of String) = Site.Rows(MAIN, "SELECT TaskTypeId, TranslationKey FROM AV_TaskType ORDER BY TaskTypeId")
            Assert.Equal(9, Tasks.Count)
            ' With the rows ordered by id, GetRange(3, 2) takes the fourth and fifth rows: the
            ' kept 4 and the added 5.
            Assert.Equal({"4|custom4", "5|lblTasks5"}, Tasks.GetRange(3, 2))
        End Using
    End Sub

    <Fact>
    Public Sub OlderDatabaseIsReportedUnlessTheUpdateDatabaseIsCurrent()
        Using Site As New TestSite()
            ' MAIN is newer than the update database (4.2 against 4.1), which must be reported as
            ' an out-of-date database.
            Site.Execute(MAIN, "UPDATE AV_DatabaseVersion SET Version='4.2.0.0'")
            Site.Execute(NEW_DB, "UPDATE AV_DatabaseVersion SET Version='4.1.0.0'")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.StartsWith("The database is not up to date", TestSite.Log)

            ' MAIN is set back to 4.2 in case the first run changed it. StartsWith on this second
            ' run also requires the log to start afresh on each run.
            Site.Execute(MAIN, "UPDATE AV_DatabaseVersion SET Version='4.2.0.0'")
            Site.Execute(NEW_DB, "UPDATE AV_DatabaseVersion SET Version='9.0.0.0'")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.StartsWith("The database will be upgraded", TestSite.Log)
        End Using
    End Sub

End Class
