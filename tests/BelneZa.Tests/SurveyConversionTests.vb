''' <summary>Profiles, sub-populations and portfolio items converted against their survey files.</summary>
Public Class SurveyConversionTests

    Private Const MAIN As String = "SyvonixVista.mdb"

    ''' <summary>A site whose two surveys have their survey files, and a user 1.</summary>
    Private Shared Function SurveySite() As TestSite
        ' The caller owns the returned site and must dispose it. By the asserts, survey 1's
        ' questions are Q1, closed with responses A, B and C, and Age, which is open, while survey
        ' 2's only question is Q9.
        Dim Site As New TestSite()
        File.WriteAllText(Site.Root & "Surveys/Held.qes", "<Survey><Question Key=""Q1"" Closed=""True""><Response EntryCode=""A"" /><Response EntryCode=""B"" /><Response EntryCode=""C"" /></Question><Question Key=""Age"" Closed=""False"" /></Survey>")
        File.WriteAllText(Site.Root & "Surveys/Lacked.qes", "<Survey><Question Key=""Q9"" Closed=""True""><Response EntryCode=""X"" /></Question></Survey>")
        Site.Execute(MAIN, "INSERT INTO AV_Users (UserId, UserName, UserEmail) VALUES (1, 'Alice', 'alice@example.com')")
        Return Site
    End Function

    <Fact>
    Public Sub ProfilesAreConvertedUnlessAQuestionIsMissing()
        Using Site As TestSite = SurveySite()
            ' P1 and P2 only use questions of their own survey, while P3 asks for Q9 in survey 1,
            ' which lacks it.
            Site.Execute(MAIN, "INSERT INTO AV_Survey_Profiles VALUES (1, 'P1', 1, 1, '<PROFILE><Q k=""Q1"" /><Q k=""Age"" /></PROFILE>'),
                (2, 'P2', 2, 1, '<PROFILE><Q k=""Q9"" /></PROFILE>'), (3, 'P3', 1, 1, '<PROFILE><Q k=""Q9"" /></PROFILE>')")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' The converted profiles take IsClosed from the survey file and get version 53, while
            ' P3 is left unchanged at 52.
            Assert.Equal({"<Questions><Question Key=""Q1"" IsClosed=""True"" /><Question Key=""Age"" IsClosed=""False"" /></Questions>|53",
                          "<Questions><Question Key=""Q9"" IsClosed=""True"" /></Questions>|53", "<PROFILE><Q k=""Q9"" /></PROFILE>|52"},
                         Site.Rows(MAIN, "SELECT SurveyProfileDefinition, Version FROM AV_Survey_Profiles ORDER BY SurveyProfileId"))
            Dim Lines() As String = TestSite.ErrorLogLines
            ' In the error log, the line before the error names the profile as Caption[Id] and the
            ' line after gives the reason.
            Dim i As Integer = Array.FindIndex(Lines, Function(Line) Line.StartsWith("ERROR: Cannot update the questions"))
            Assert.Contains("Updating profile 'P3[3]'", Lines(i - 1))
            Assert.Contains("'Q9' does not exist in the survey 1", Lines(i + 1))
        End Using
    End Sub

    <Fact>
    Public Sub UserSubPopulationsGetTheEntryCodes()
        Using Site As TestSite = SurveySite()
            ' Type 0 rows are expected to stay as they are. For the type 1 row, '0;2' are indexes
            ' into Q1's responses, so it becomes A;C. 'x' is not a number, so that row stays at
            ' version 52 and an error is logged.
            Site.Execute(MAIN, "INSERT INTO AV_Survey_SubPopulations (SubPopulationId, Caption, SurveyId, SubPopulationType, QuestionId1, arrSel1) VALUES
                (1, 'System', 1, 0, 'Q1', '0;2'), (2, 'Mine', 1, 1, 'Q1', '0;2'), (3, 'Bad', 1, 1, 'Q1', 'x')")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Equal({"0;2|53", "A;C|53", "x|52"}, Site.Rows(MAIN, "SELECT arrSel1, Version FROM AV_Survey_SubPopulations ORDER BY SubPopulationId"))
            Assert.Contains("ERROR: The value of field [arrSel1] is not a valid number!", TestSite.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub PortfolioItemsAreConvertedToTheNewDefinition()
        Using Site As TestSite = SurveySite()
            ' The style 1 and chart template 3 rows exist so that row 1's references resolve. Rows
            ' 3 to 5 (unknown root, unknown question Nope, non-numeric st) must stay as they are.
            Site.Execute(MAIN, "ALTER TABLE AV_FolderContent ADD COLUMN SurveyId LONG; ALTER TABLE AV_FolderContent ADD COLUMN UserId LONG; ALTER TABLE AV_FolderContent ADD COLUMN Version LONG;
                INSERT INTO AV_TabStyles (TabStyleId, Name) VALUES (1, 'Classic'); INSERT INTO AV_ChartTemplates (ChartTemplateId, Name) VALUES (3, 'Bars');
                INSERT INTO AV_FolderContent (FolderContentId, FolderId, FolderContentTitle, FolderContentDefinition, SurveyId, UserId, Version) VALUES
                (1, 1, 'R52', '<RESULT st=""1"" title=""Sales"" setId=""2"" chartId=""3"" lswu=""1;0;2;-1""><QnX><QS><Q k=""Q1"" /></QS></QnX><QnY><QS><Q k=""Age"" /></QS></QnY><QnZ><QS /></QnZ></RESULT>', 1, 1, 52),
                (2, 1, 'R53', '<XTAB title=""Old"" st=""1""><ROW><Questions><Question Key=""Q1"" IsClosed=""True"" /></Questions></ROW></XTAB>', 1, 1, 53),
                (3, 1, 'Other', '<OTHER />', 1, 1, 52), (4, 1, 'Missing', '<RESULT title=""M""><QnX><QS><Q k=""Nope"" /></QS></QnX></RESULT>', 1, 1, 52), (5, 1, 'Bad', '<XTAB st=""x"" />', 1, 1, 53)")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' Traced for row 1: st gives TabStyleId, chartId gives ChartTemplateId, lswu 1;0;2;-1
            ' gives Level, SubPopulation, Weighting and Universe, and QnX, QnY and QnZ become row,
            ' column and edge. Row 2, already at 53, gets zeroed properties and empty column and
            ' edge.
            Assert.Equal({"<PortfolioItem Id=""1"" Title=""R52""><XTab Title=""Sales"" TabStyleId=""1"" ChartTemplateId=""3""><Properties Level=""1"" SubPopulation=""0"" Weighting=""2"" Universe=""-1"" />" &
                              "<QuestionsInRow><Questions><Question Key=""Q1"" IsClosed=""True"" /></Questions></QuestionsInRow><QuestionsInColumn><Questions><Question Key=""Age"" IsClosed=""False"" /></Questions></QuestionsInColumn>" &
                              "<QuestionsInEdge><Questions /></QuestionsInEdge></XTab></PortfolioItem>|210",
                          "<PortfolioItem Id=""2"" Title=""R53""><XTab Title=""Old"" TabStyleId=""1""><Properties Level=""0"" SubPopulation=""0"" Weighting=""0"" Universe=""0"" />" &
                              "<QuestionsInRow><Questions><Question Key=""Q1"" IsClosed=""True"" /></Questions></QuestionsInRow><QuestionsInColumn /><QuestionsInEdge /></XTab></PortfolioItem>|210",
                          "<OTHER />|52", "<RESULT title=""M""><QnX><QS><Q k=""Nope"" /></QS></QnX></RESULT>|52", "<XTAB st=""x"" />|53"},
                         Site.Rows(MAIN, "SELECT FolderContentDefinition, Version FROM AV_FolderContent ORDER BY FolderContentId"))
        End Using
    End Sub

End Class
