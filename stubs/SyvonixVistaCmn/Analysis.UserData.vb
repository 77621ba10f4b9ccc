' Stand-in for the Analysis.UserData part of SyvonixVistaCmn.dll: portfolio settings and items.
'
' A portfolio item is written as <PortfolioItem Id="..." Title="..."><XTab ... /></PortfolioItem>
' (the XTab element as Analysis.XTab writes it). The definition stored by 5.3 reads
'   <XTAB title="..." st="1" setId="2" chartId="3" lswu="1;0;2;-1"><ROW><Questions>...</Questions>
'   </ROW><COL>...</COL><EDGE>...</EDGE></XTAB>
Namespace Analysis.UserData

    Public Interface IPortfolioSettings
        Property ExportOptions As XTab.IMergeOptionsExport
        Function ToXml() As String
    End Interface

    Public Interface IPortfolioItem
        Function ToXml() As String
        ReadOnly Property LastException As Exception
    End Interface

    Public NotInheritable Class PortfolioFactory
        Private Sub New()
        End Sub

        Public Shared Function GetPortfolioSettings() As IPortfolioSettings
            Return New PortfolioSettings()
        End Function

        Public Shared Function GetPortfolioItem(ByVal Id As Integer, ByVal Title As String, ByVal Definition As XTab.IXTabDefinition) As IPortfolioItem
            Return New PortfolioItem(Id, Title, CType(Definition, XTab.XTabDefinition), Nothing)
        End Function

        ''' <summary>The item of a 5.3 AV_FolderContent row, read from its stored definition.</summary>
        Public Shared Function GetPortfolioItem(ByVal Composite As SyvonixDAL.DbObjectComposite) As IPortfolioItem
            Dim Id As Integer = CInt(Composite("FolderContentId").Value)
            Dim Title As String = Composite("FolderContentTitle").ValueAsString
            Try
                Dim Doc As New XmlDocument
                Doc.LoadXml(Composite("FolderContentDefinition").ValueAsString)
                Dim Root As XmlElement = Doc.DocumentElement
                Dim Definition As New XTab.XTabDefinition With {.Title = Root.GetAttribute("title")}
                If Root.HasAttribute("st") Then Definition.TabStyle = SyvonixStyleSheet.TabStyleFactory.GetTabStyle(CInt(Root.GetAttribute("st")))
                If Root.HasAttribute("setId") Then Definition.Settings = XTab.XTabSettingsFactory.GetSettings(CInt(Root.GetAttribute("setId")))
                If Root.HasAttribute("chartId") Then Definition.ChartTemplate = SyvonixChart.ChartTemplateFactory.GetChartTemplate(CInt(Root.GetAttribute("chartId")))
                If Root.HasAttribute("lswu") Then Definition.Properties.FromKey(Root.GetAttribute("lswu"))
                Definition.QuestionsInRow = GetQuestions(Root, "ROW")
                Definition.QuestionsInColumn = GetQuestions(Root, "COL")
                Definition.QuestionsInEdge = GetQuestions(Root, "EDGE")
                Return New PortfolioItem(Id, Title, Definition, Nothing)
            Catch ex As Exception
                Return New PortfolioItem(Id, Title, Nothing, ex)
            End Try
        End Function

        Private Shared Function GetQuestions(ByVal Root As XmlElement, ByVal Axis As String) As SyvonixSurvey.IQuestionCollection
            Dim Node As XmlElement = CType(Root.SelectSingleNode(Axis & "/Questions"), XmlElement)
            If Node Is Nothing Then Return Nothing
            Return New SyvonixSurvey.QuestionCollection(Node)
        End Function

        Private Class PortfolioItem
            Implements IPortfolioItem
            Private ReadOnly m_Id As Integer
            Private ReadOnly m_Title As String
            Private ReadOnly m_Definition As XTab.XTabDefinition
            Private ReadOnly m_LastException As Exception

            Public Sub New(ByVal Id As Integer, ByVal Title As String, ByVal Definition As XTab.XTabDefinition, ByVal LastException As Exception)
                m_Id = Id
                m_Title = Title
                m_Definition = Definition
                m_LastException = LastException
            End Sub

            ''' <summary>The item as XML, or "" when its definition could not be read.</summary>
            Public Function ToXml() As String Implements IPortfolioItem.ToXml
                If m_Definition Is Nothing Then Return String.Empty
                Dim Doc As New XmlDocument
                Dim Node As XmlElement = CType(Doc.AppendChild(Doc.CreateElement("PortfolioItem")), XmlElement)
                Node.SetAttribute("Id", m_Id.ToString())
                Node.SetAttribute("Title", m_Title)
                Node.AppendChild(m_Definition.ToXml(Doc))
                Return Doc.OuterXml
            End Function

            Public ReadOnly Property LastException() As Exception Implements IPortfolioItem.LastException
                Get
                    Return m_LastException
                End Get
            End Property
        End Class

        ''' <summary>Written as &lt;PortfolioSettings&gt;&lt;ExportOptions ... /&gt;&lt;/PortfolioSettings&gt;.</summary>
        Private Class PortfolioSettings
            Implements IPortfolioSettings
            Public Property ExportOptions As XTab.IMergeOptionsExport = XTab.MergeOptionsFactory.GetExportOptions() Implements IPortfolioSettings.ExportOptions

            Public Function ToXml() As String Implements IPortfolioSettings.ToXml
                Return XTab.OptionsXml.ToXml("PortfolioSettings", Me)
            End Function
        End Class
    End Class

End Namespace
