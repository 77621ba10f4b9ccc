' Stand-in for the SyvonixSurvey part of SyvonixVistaCmn.dll: the survey settings of a group and
' the questions of the current survey.
'
' A survey file (AV_Survey_Categories.Path, Type <> 1) is read as plain XML:
'   <Survey><Question Key="Q1" Closed="True"><Response EntryCode="A" />...</Question>...</Survey>
' Questions of 5.2 (a profile, or an axis of a portfolio item) are elements whose k attribute
' names the question:  <QS><Q k="Q1" /><Q k="Age" /></QS>
' Questions of 5.3:     <Questions><Question Key="Q1" IsClosed="True" />...</Questions>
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
            Return New QuestionTransformer52()
        End Function

        Private Class QuestionTransformer52
            Implements IQuestionTransformer
            Private m_LastException As Exception

            ''' <summary>The questions of the 5.2 node, each found in the current survey; Nothing when one is not there.</summary>
            Public Function GetCollection(ByVal Node As XmlNode) As IQuestionCollection Implements IQuestionTransformer.GetCollection
                m_LastException = Nothing
                Dim Result As New QuestionCollection(New XmlDocument().CreateElement("Questions"))
                For Each OldNode As XmlElement In Node.SelectNodes("*[@k]")
                    Dim Question As New Question With {.Key = OldNode.GetAttribute("k")}
                    If Not Question.Refresh() Then
                        m_LastException = Question.LastException
                        Return Nothing
                    End If
                    Dim NewNode As XmlElement = Result.Root.OwnerDocument.CreateElement("Question")
                    NewNode.SetAttribute("Key", Question.Key)
                    NewNode.SetAttribute("IsClosed", Question.IsClosed.ToString())
                    Result.Root.AppendChild(NewNode)
                Next
                Return Result
            End Function

            Public ReadOnly Property LastException() As Exception Implements IQuestionTransformer.LastException
                Get
                    Return m_LastException
                End Get
            End Property
        End Class
    End Class

    ''' <summary>Questions in the 5.3 layout, under a Questions element.</summary>
    Friend Class QuestionCollection
        Implements IQuestionCollection
        Public ReadOnly Root As XmlElement

        Public Sub New(ByVal Root As XmlElement)
            Me.Root = Root
        End Sub

        Public Function ToXml() As String Implements IQuestionCollection.ToXml
            Return Root.OuterXml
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
            Return New Question()
        End Function
    End Class

    ''' <summary>A question of the current survey; its responses are the Response elements of its node.</summary>
    Friend Class Question
        Implements IQuestion, IResponseCollection
        Private m_Node As XmlElement
        Private m_LastException As Exception

        Public Property Key() As String Implements IQuestion.Key

        ''' <summary>Loads the question from the current survey; False when the survey lacks it.</summary>
        Public Function Refresh() As Boolean Implements IQuestion.Refresh
            m_LastException = Nothing
            If Survey.Questions.TryGetValue(Key, m_Node) Then Return True
            m_LastException = New Generic.KeyNotFoundException(String.Format("The question '{0}' does not exist in the survey {1}.", Key, Survey.SurveyId))
            Return False
        End Function

        Public ReadOnly Property LastException() As Exception Implements IQuestion.LastException
            Get
                Return m_LastException
            End Get
        End Property

        Public ReadOnly Property IsClosed() As Boolean Implements IQuestion.IsClosed
            Get
                Return CBool(m_Node.GetAttribute("Closed"))
            End Get
        End Property

        Public ReadOnly Property Responses() As IResponseCollection Implements IQuestion.Responses
            Get
                Return Me
            End Get
        End Property

        Private ReadOnly Property Count() As Integer Implements IResponseCollection.Count
            Get
                Return m_Node.SelectNodes("Response").Count
            End Get
        End Property

        Private ReadOnly Property Item(ByVal Index As Integer) As IResponse Implements IResponseCollection.Item
            Get
                Return New Response(CType(m_Node.SelectNodes("Response")(Index), XmlElement).GetAttribute("EntryCode"))
            End Get
        End Property

        Private Class Response
            Implements IResponse
            Private ReadOnly m_EntryCode As String

            Public Sub New(ByVal EntryCode As String)
                m_EntryCode = EntryCode
            End Sub

            Public ReadOnly Property EntryCode() As String Implements IResponse.EntryCode
                Get
                    Return m_EntryCode
                End Get
            End Property
        End Class
    End Class

    ''' <summary>The current survey: the questions of its survey file, by key.</summary>
    Friend NotInheritable Class Survey
        Private Sub New()
        End Sub

        Public Shared SurveyId As Integer
        Public Shared ReadOnly Questions As New Generic.Dictionary(Of String, XmlElement)

        ''' <summary>Reads the survey file; a survey without a readable file has no questions.</summary>
        Public Shared Sub Open(ByVal Id As Integer)
            SurveyId = Id
            Questions.Clear()
            Dim Reader As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader("SELECT Path FROM AV_Survey_Categories WHERE SurveyId=@p0 AND Type<>1", Id)
            If Reader Is Nothing Then Return
            Dim FilePath As String = Nothing
            If Reader.Read() Then FilePath = Reader("Path") & ""
            Reader.Close()
            If FilePath Is Nothing OrElse Not File.Exists(FilePath) Then Return
            Dim Doc As New XmlDocument
            Doc.Load(FilePath)
            For Each Node As XmlElement In Doc.DocumentElement.SelectNodes("Question")
                Questions(Node.GetAttribute("Key")) = Node
            Next
        End Sub
    End Class

End Namespace
