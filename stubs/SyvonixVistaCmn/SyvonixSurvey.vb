' Stand-in for the SyvonixSurvey part of SyvonixVistaCmn.dll: the survey settings of a group and
' the questions of the current survey.
Namespace SyvonixSurvey

    Public NotInheritable Class SurveySettingsFactory
        Private Sub New()
        End Sub

        ''' <summary>Gives the group the survey: a row of AV_GroupSurveyPackages with UserId 0.</summary>
        Public Shared Sub AddSurvey(ByVal SurveyId As Integer, ByVal GroupId As Integer)
            SyvonixDAL.QueryFactory.GetQuery().Execute("INSERT INTO AV_GroupSurveyPackages (GroupId, SurveyId, UserId) VALUES (@p0, @p1, 0)", GroupId, SurveyId)
        End Sub
    End Class

    Public Interface IQuestionCollection
        Function ToXml() As String
    End Interface

    Public Interface IQuestionTransformer
        Function GetCollection(ByVal Node As XmlNode) As IQuestionCollection
        ReadOnly Property LastException() As Exception
    End Interface

    Public NotInheritable Class QuestionTransformerFactory
        Private Sub New()
        End Sub

        Public Enum eQuestionTransformerVersion
            QUES_TRANS_52 = 52
            QUES_TRANS_53 = 53
        End Enum

        Public Shared Function GetTransformer(ByVal Version As eQuestionTransformerVersion) As IQuestionTransformer
            Throw New NotImplementedException("Issue 6: survey conversions")
        End Function
    End Class

    Public Interface IResponse
        ReadOnly Property EntryCode() As String
    End Interface

    Public Interface IResponseCollection
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As IResponse
    End Interface

    Public Interface IQuestion
        Property Key() As String
        Function Refresh() As Boolean
        ReadOnly Property LastException() As Exception
        ReadOnly Property IsClosed() As Boolean
        ReadOnly Property Responses() As IResponseCollection
    End Interface

    Public NotInheritable Class QuestionFactory
        Private Sub New()
        End Sub

        Public Shared Function GetQuestion() As IQuestion
            Throw New NotImplementedException("Issue 6: survey conversions")
        End Function
    End Class

    Friend NotInheritable Class Survey
        Private Sub New()
        End Sub

        Public Shared Sub Open(ByVal SurveyId As Integer)
            Throw New NotImplementedException("Issue 6: survey conversions")
        End Sub
    End Class

End Namespace
