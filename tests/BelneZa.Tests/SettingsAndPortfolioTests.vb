''' <summary>The settings' merge options and calculations, the portfolios and the chart templates.</summary>
Public Class SettingsAndPortfolioTests

    Private Const MAIN As String = "SyvonixVista.mdb"
    Private Const EXPORTS As String = "<exportOptions><opt id=""ImageType"" v=""2"" /><opt id=""SummaryHeaderLeft"" v=""Left"" /></exportOptions>"

    ''' <summary>
    ''' SelectSingleNode returns Nothing when no node matches, so a missing attribute makes .Value
    ''' throw and fails the test.
    ''' </summary>
    Private Shared Function Attribute(ByVal Xml As String, ByVal XPath As String) As String
        Dim Doc As New Xml.XmlDocument
        Doc.LoadXml(Xml)
        Return Doc.SelectSingleNode(XPath).Value
    End Function

    <Fact>
    Public Sub SettingsAreUpgradedOnce()
        Using Site As New TestSite()
            ' Settings 1 and 2 share an old CALCS definition, while 3 has an unknown one that must
            ' be kept. The translation with key calcCount and caption Count is expected to turn
            ' the Count caption into calcCount, while Mean has no translation and stays.
            Site.Execute(MAIN, "INSERT INTO AV_Settings (SettingsId, Caption, CalculationsDefinition) VALUES (1, 'One', @p0), (2, 'Two', @p0), (3, 'Three', '<Other />');
                INSERT INTO AV_Translation VALUES ('calcCount', 'Count', 10, -1, 1)", "<CALCS><CALC t=""0"" cap=""Count"" /><CALC t=""1"" cap=""Mean"" /></CALCS>")
            ' Every remaining NULL column of setting 1 is set to 1 before the next line sets the
            ' cases under test.
            Site.FillNulls("AV_Settings", 1)
            ' Traced in the asserts below: a NULL TotalRowsCaption gives an empty Caption,
            ' HeaderHeight 12.5 gives Height 12, '12abc' gives ThresholdValue 12, and the Exports
            ' XML moves under Export.
            Site.Execute(MAIN, "UPDATE AV_Settings SET TotalRowsCaption=NULL, HeaderHeight=12.5 WHERE SettingsId=1; UPDATE AV_Settings SET RowSupprInferiorValue='12abc', Exports=@p0 WHERE SettingsId=2", EXPORTS)
            Assert.Equal(0, Site.Run("/IgnoreErrors"))

            Const QUERY As String = "SELECT MergeOptionsDefinition, CalculationsDefinition, Version FROM AV_Settings ORDER BY SettingsId"
            Dim Settings As List(Of String) = Site.Rows(MAIN, QUERY)
            Dim One() As String = Settings(0).Split("|"c), Two() As String = Settings(1).Split("|"c), Three() As String = Settings(2).Split("|"c)
            Assert.Equal("", Attribute(One(0), "/MergeOptions/Totals/Row/@Caption"))
            Assert.Equal("12", Attribute(One(0), "/MergeOptions/Headers/Headers/@Height"))
            Assert.Equal("True", Attribute(One(0), "/MergeOptions/Captions/@SuperposeResponses"))
            Assert.Equal("12", Attribute(Two(0), "/MergeOptions/Suppressions/Row/@ThresholdValue"))
            Assert.Equal("2", Attribute(Two(0), "/MergeOptions/Export/@ImageType"))
            Assert.Equal("Left", Attribute(Two(0), "/MergeOptions/Export/SummaryHeader/@Left"))
            Assert.Equal("True", Attribute(Two(0), "/MergeOptions/Export/@IsSummaryPage"))
            ' The converted rows get Version 53, and even the unknown definition of setting 3
            ' keeps its text but gets version 53.
            Assert.Equal("<Calculations><Calculation Type=""0"" Caption=""calcCount"" /><Calculation Type=""1"" Caption=""Mean"" /></Calculations>|53", One(1) & "|" & One(2))
            Assert.Equal("True", Attribute(Three(0), "/MergeOptions/Captions/@SuperposeResponses"))
            Assert.Equal("<Other />|53", Three(1) & "|" & Three(2))

            ' A second run must leave every converted row exactly as the first run left it.
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Equal(Settings, Site.Rows(MAIN, QUERY))
        End Using
    End Sub

    <Fact>
    Public Sub FailedSavesKeepTheOldColumnsAndFiles()
        Using Site As New TestSite()
            Site.Execute(MAIN, "INSERT INTO AV_Settings (SettingsId, CalculationsDefinition) VALUES (1, '<CALCS />'); INSERT INTO AV_Folders (FolderId, Exports) VALUES (1, '<exportOptions />');
                ALTER TABLE AV_ChartTemplates ADD COLUMN SourceEngine LONG; INSERT INTO AV_ChartTemplates (ChartTemplateId, Name, Definition, SourceEngine) VALUES (1, 'Orina', '', 0)")
            Site.FillNulls("AV_Settings", 1)
            For Each Saved As String In {"MergeOptionsDefinition ON AV_Settings", "Settings ON AV_Folders", "Definition ON AV_ChartTemplates"}
                ' Each SQLite trigger aborts any update of one column, so the save of merge
                ' options, portfolio settings and chart definitions fails.
                Site.Execute(MAIN, "CREATE TRIGGER [" & Saved & "] BEFORE UPDATE OF " & Saved & " BEGIN SELECT RAISE(ABORT, 'read-only'); END")
            Next
            File.WriteAllText(Site.Root & "UserResources/Charts/ChartTemplate_1.nsv", "orina chart")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' When the new data cannot be saved, the old columns and the chart file must still be
            ' there.
            Assert.Contains("TotalRowsCaption", Site.Columns(MAIN, "AV_Settings"))
            Assert.Contains("Exports", Site.Columns(MAIN, "AV_Folders"))
            Assert.True(File.Exists(Site.Root & "UserResources/Charts/ChartTemplate_1.nsv"))
        End Using
    End Sub

    <Fact>
    Public Sub PortfoliosGetTheirExportSettings()
        Using Site As New TestSite()
            ' Folder 2 has empty options, and the asserts below expect it to get ImageType 0.
            Site.Execute(MAIN, "INSERT INTO AV_Folders (FolderId, Exports) VALUES (1, @p0), (2, '<exportOptions />')", EXPORTS)
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim Folders As List(Of String) = Site.Rows(MAIN, "SELECT Settings, Version FROM AV_Folders ORDER BY FolderId")
            Assert.Equal("2", Attribute(Folders(0).Split("|"c)(0), "/PortfolioSettings/ExportOptions/@ImageType"))
            Assert.Equal("0", Attribute(Folders(1).Split("|"c)(0), "/PortfolioSettings/ExportOptions/@ImageType"))
            Assert.All(Folders, Sub(Row) Assert.EndsWith("|210", Row))
            ' After the conversion, the Exports column must be dropped from AV_Folders.
            Assert.DoesNotContain("Exports", Site.Columns(MAIN, "AV_Folders"))
        End Using
    End Sub

    <Fact>
    Public Sub ChartTemplateFilesMoveIntoTheDatabase()
        Using Site As New TestSite()
            ' Template 1 (SourceEngine 0) has a .nsv file, template 2 (SourceEngine 1) has an .xml
            ' file, and template 3 has no file, so its Definition 'kept' must stay.
            Site.Execute(MAIN, "ALTER TABLE AV_ChartTemplates ADD COLUMN SourceEngine LONG; INSERT INTO AV_ChartTemplates (ChartTemplateId, Name, Definition, SourceEngine) VALUES (1, 'Orina', '', 0), (2, 'Technic', '', 1), (3, 'Missing', 'kept', 0)")
            Dim Charts As String = Site.Root & "UserResources/Charts/ChartTemplate_"
            File.WriteAllText(Charts & "1.nsv", "orina chart")
            File.WriteAllText(Charts & "2.xml", "<technic />")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim Definitions As List(Of String) = Site.Rows(MAIN, "SELECT Definition FROM AV_ChartTemplates ORDER BY ChartTemplateId")
            ' The definitions are stored as Base64 of the file's UTF-8 bytes, so they are decoded
            ' here before comparing.
            Assert.Equal({"orina chart", "<technic />"}, Definitions.Take(2).Select(Function(Data) Text.Encoding.UTF8.GetString(Convert.FromBase64String(Data))))
            Assert.Equal("kept", Definitions(2))
            ' The files are renamed with REMOVABLE before the extension, and not deleted.
            Assert.True(File.Exists(Charts & "1.REMOVABLE.nsv") And File.Exists(Charts & "2.REMOVABLE.xml") And Not File.Exists(Charts & "1.nsv"))
        End Using
    End Sub

End Class
