' Stand-in for the Analysis.XTab part of SyvonixVistaCmn.dll: the options of a cross-tab, the
' calculations and the cross-tab definition. These are plain holders of what is set on them;
' ToXml writes each option as an attribute named after it, each group as an element.
'
' Calculations of 5.2:  <CALCS><CALC t="0" cap="Count" />...</CALCS>
' Calculations of 5.3:  <Calculations><Calculation Type="0" Caption="Count" />...</Calculations>
' (any other attribute of a CALC is kept as it is)
Namespace Analysis.XTab

    Friend NotInheritable Class OptionsXml
        Private Sub New()
        End Sub

        ''' <summary>The object as an element: simple values as attributes, groups as child elements.</summary>
        Public Shared Function ToXml(ByVal Doc As XmlDocument, ByVal Name As String, ByVal Options As Object) As XmlElement
            Dim Node As XmlElement = Doc.CreateElement(Name)
            For Each Member As Reflection.PropertyInfo In Options.GetType().GetProperties()
                Dim Value As Object = Member.GetValue(Options, Nothing)
                If Value Is Nothing Then Continue For
                If TypeOf Value Is String OrElse Value.GetType().IsPrimitive Then
                    Node.SetAttribute(Member.Name, Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
                Else
                    Node.AppendChild(ToXml(Doc, Member.Name, Value))
                End If
            Next
            Return Node
        End Function

        Public Shared Function ToXml(ByVal Name As String, ByVal Options As Object) As String
            Return ToXml(New XmlDocument, Name, Options).OuterXml
        End Function
    End Class

    Public Class TotalOption
        Public Property Visible As Boolean
        Public Property ShowAtBeginning As Boolean
        Public Property Caption As String = String.Empty
    End Class

    Public Class TotalOptions
        Public ReadOnly Property Row As New TotalOption
        Public ReadOnly Property Column As New TotalOption
        Public ReadOnly Property Edge As New TotalOption
    End Class

    Public Interface IMergeOptionsCaptions
        Property ShowCalculationCaptions As Boolean
        Property QuestionCaptionsInTheirOwnRow As Boolean
        Property EmptyRowPerQuestion As Boolean
        Property EmptyRowPerResponse As Boolean
        Property ShowQuestionCaptionsInRow As Boolean
        Property ShowResponseCaptionsInRow As Boolean
        Property ShowQuestionCaptionsInColumn As Boolean
        Property ShowQuestionCaptionsInEdge As Boolean
        Property SuperposeResponses As Boolean
        Property ShowColumnOrderLetterForSig As Boolean
        Property ShowColumnOrderLetterInTotal As Boolean
        Property ShowColumnOrderLetterInEdgeTotal As Boolean
    End Interface

    Friend Class MergeOptionsCaptions
        Implements IMergeOptionsCaptions
        Public Property ShowCalculationCaptions As Boolean Implements IMergeOptionsCaptions.ShowCalculationCaptions
        Public Property QuestionCaptionsInTheirOwnRow As Boolean Implements IMergeOptionsCaptions.QuestionCaptionsInTheirOwnRow
        Public Property EmptyRowPerQuestion As Boolean Implements IMergeOptionsCaptions.EmptyRowPerQuestion
        Public Property EmptyRowPerResponse As Boolean Implements IMergeOptionsCaptions.EmptyRowPerResponse
        Public Property ShowQuestionCaptionsInRow As Boolean Implements IMergeOptionsCaptions.ShowQuestionCaptionsInRow
        Public Property ShowResponseCaptionsInRow As Boolean Implements IMergeOptionsCaptions.ShowResponseCaptionsInRow
        Public Property ShowQuestionCaptionsInColumn As Boolean Implements IMergeOptionsCaptions.ShowQuestionCaptionsInColumn
        Public Property ShowQuestionCaptionsInEdge As Boolean Implements IMergeOptionsCaptions.ShowQuestionCaptionsInEdge
        Public Property SuperposeResponses As Boolean Implements IMergeOptionsCaptions.SuperposeResponses
        Public Property ShowColumnOrderLetterForSig As Boolean Implements IMergeOptionsCaptions.ShowColumnOrderLetterForSig
        Public Property ShowColumnOrderLetterInTotal As Boolean Implements IMergeOptionsCaptions.ShowColumnOrderLetterInTotal
        Public Property ShowColumnOrderLetterInEdgeTotal As Boolean Implements IMergeOptionsCaptions.ShowColumnOrderLetterInEdgeTotal
    End Class

    Public Class SuppressionOption
        Public Property Activate As Boolean
        Public Property ThresholdValue As Double
    End Class

    Public Class SuppressionOptions
        Public ReadOnly Property Row As New SuppressionOption
        Public ReadOnly Property Column As New SuppressionOption
        Public ReadOnly Property Edge As New SuppressionOption
        Public Property Enabled3WaySuppression As Boolean
        Public Property UseUnweightingData As Boolean
    End Class

    Public Class SortingOptions
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property Edge As Integer
        Public Property UseUnweightingData As Boolean
    End Class

    Public Class NumberFormatting
        Public Property Digits As Integer
        Public Property ShowPercentageSign As Boolean
        Public Property WrapTextWithParenthesis As Boolean
        Public Property ReplaceZeroBy As String = String.Empty
    End Class

    Public Class NumberFormattingOptions
        Public ReadOnly Property Count As New NumberFormatting
        Public ReadOnly Property Percentage As New NumberFormatting
        Public ReadOnly Property Other As New NumberFormatting
    End Class

    Public Class BreakOptions
        Public Property CalculationAlignment As Integer
        Public Property OnePagePerQuestionInRow As Boolean
        Public Property OnePagePerQuestionInColumn As Boolean
        Public Property OnePagePerResponseInEdge As Boolean
        Public Property BreakRowFirst As Boolean
        Public Property BreakAccordingToPageLayout As Boolean
        Public Property CopyTotalRowsInBreaks As Boolean
        Public Property CopyTotalColumnInBreaks As Boolean
        Public Property RunBrokenTabsIndependently As Boolean
        Public Property Transpose As Boolean
    End Class

    Public Class Margins
        Public Property Left As Double
        Public Property Right As Double
        Public Property Top As Double
        Public Property Bottom As Double
    End Class

    Public Class TitleOption
        Public Property Visible As Boolean
        Public Property LocationTop As Double
        Public Property Alignment As Integer
    End Class

    Public Class CellSize
        Public Property WidthMin As Double
        Public Property WidthMax As Double
        Public Property HeightMin As Double
        Public Property HeightMax As Double
    End Class

    Public Class SizeOptions
        Public ReadOnly Property Margins As New Margins
        Public ReadOnly Property Title As New TitleOption
        Public ReadOnly Property DefaultCells As New CellSize
        Public ReadOnly Property TitleCells As New CellSize
        Public Property SameColumnsWidth As Boolean
        Public Property SameRowsHeight As Boolean
    End Class

    Public Class PageText
        Public Property Left As String = String.Empty
        Public Property Center As String = String.Empty
        Public Property Right As String = String.Empty
        Public Property Height As Integer
    End Class

    Public Class HeaderOptions
        Public ReadOnly Property Headers As New PageText
        Public ReadOnly Property Footers As New PageText
        Public Property TopLeft As String = String.Empty
    End Class

    Public Interface IMergeOptionsExport
        Property ImageType As Integer
        Property IsSummaryPage As Boolean
        Property IsSingleDocument As Boolean
        Property SummaryNumeralResult As Integer
        Property SummaryNumeralPage As Integer
        Property IsOneTabPerSheet As Boolean
        ReadOnly Property SummaryHeader As PageText
        ReadOnly Property SummaryFooter As PageText
    End Interface

    Friend Class MergeOptionsExport
        Implements IMergeOptionsExport
        Public Property ImageType As Integer Implements IMergeOptionsExport.ImageType
        Public Property IsSummaryPage As Boolean = True Implements IMergeOptionsExport.IsSummaryPage
        Public Property IsSingleDocument As Boolean Implements IMergeOptionsExport.IsSingleDocument
        Public Property SummaryNumeralResult As Integer Implements IMergeOptionsExport.SummaryNumeralResult
        Public Property SummaryNumeralPage As Integer Implements IMergeOptionsExport.SummaryNumeralPage
        Public Property IsOneTabPerSheet As Boolean Implements IMergeOptionsExport.IsOneTabPerSheet
        Public ReadOnly Property SummaryHeader As New PageText Implements IMergeOptionsExport.SummaryHeader
        Public ReadOnly Property SummaryFooter As New PageText Implements IMergeOptionsExport.SummaryFooter
    End Class

    Public Interface IMergeOptions
        ReadOnly Property Totals As TotalOptions
        ReadOnly Property Captions As IMergeOptionsCaptions
        ReadOnly Property Suppressions As SuppressionOptions
        ReadOnly Property Sortings As SortingOptions
        ReadOnly Property NumberFormattings As NumberFormattingOptions
        ReadOnly Property Breaks As BreakOptions
        ReadOnly Property Sizes As SizeOptions
        ReadOnly Property Headers As HeaderOptions
        Property Export As IMergeOptionsExport
        Function ToXml() As String
    End Interface

    Friend Class MergeOptions
        Implements IMergeOptions
        Public ReadOnly Property Totals As New TotalOptions Implements IMergeOptions.Totals
        Public ReadOnly Property Captions As IMergeOptionsCaptions = New MergeOptionsCaptions Implements IMergeOptions.Captions
        Public ReadOnly Property Suppressions As New SuppressionOptions Implements IMergeOptions.Suppressions
        Public ReadOnly Property Sortings As New SortingOptions Implements IMergeOptions.Sortings
        Public ReadOnly Property NumberFormattings As New NumberFormattingOptions Implements IMergeOptions.NumberFormattings
        Public ReadOnly Property Breaks As New BreakOptions Implements IMergeOptions.Breaks
        Public ReadOnly Property Sizes As New SizeOptions Implements IMergeOptions.Sizes
        Public ReadOnly Property Headers As New HeaderOptions Implements IMergeOptions.Headers
        Public Property Export As IMergeOptionsExport = New MergeOptionsExport Implements IMergeOptions.Export

        Public Function ToXml() As String Implements IMergeOptions.ToXml
            Return OptionsXml.ToXml("MergeOptions", Me)
        End Function
    End Class

    Public NotInheritable Class MergeOptionsFactory
        Private Sub New()
        End Sub

        Public Shared Function GetMergeOptions() As IMergeOptions
            Return New MergeOptions()
        End Function

        Public Shared Function GetExportOptions() As IMergeOptionsExport
            Return New MergeOptionsExport()
        End Function
    End Class

    Public Interface ICalculationCollection
        Function ToXml() As String
    End Interface

    Public Interface ICalculationTransformer
        Function GetCollection(ByVal Definition As XmlElement) As ICalculationCollection
    End Interface

    Public NotInheritable Class CalculationTransformerFactory
        Private Sub New()
        End Sub

        Public Enum eCalculationTransformerVersion
            Version52 = 52
        End Enum

        Public Shared Function GetTransformer(ByVal Version As eCalculationTransformerVersion) As ICalculationTransformer
            Return New CalculationTransformer52()
        End Function

        Private Class CalculationTransformer52
            Implements ICalculationTransformer

            ''' <summary>The calculations in the 5.3 layout, or Nothing when the definition is not a 5.2 list.</summary>
            Public Function GetCollection(ByVal Definition As XmlElement) As ICalculationCollection Implements ICalculationTransformer.GetCollection
                If Definition Is Nothing OrElse Definition.Name <> "CALCS" Then Return Nothing
                Dim Result As New CalculationCollection()
                Dim Root As XmlElement = Result.Doc.AppendChild(Result.Doc.CreateElement("Calculations"))
                For Each OldNode As XmlElement In Definition.SelectNodes("CALC")
                    Dim Node As XmlElement = Root.AppendChild(Result.Doc.CreateElement("Calculation"))
                    For Each Attribute As XmlAttribute In OldNode.Attributes
                        Select Case Attribute.Name
                            Case "t" : Node.SetAttribute("Type", Attribute.Value)
                            Case "cap" : Node.SetAttribute("Caption", Attribute.Value)
                            Case Else : Node.SetAttribute(Attribute.Name, Attribute.Value)
                        End Select
                    Next
                Next
                Return Result
            End Function
        End Class

        Private Class CalculationCollection
            Implements ICalculationCollection
            Public ReadOnly Doc As New XmlDocument

            Public Function ToXml() As String Implements ICalculationCollection.ToXml
                Return Doc.OuterXml
            End Function
        End Class
    End Class

    Public Interface IXTabProperties
        Sub FromKey(ByVal Key As String)
    End Interface

    Public Interface IXTabSettings
        ReadOnly Property Id() As Integer
    End Interface

    Public Interface IXTabDefinition
        Property TabStyle As SyvonixStyleSheet.ITabStyle
        Property Title As String
        ReadOnly Property Properties As IXTabProperties
        Property Settings As IXTabSettings
        Property ChartTemplate As SyvonixChart.IChartTemplate
        Property QuestionsInRow As SyvonixSurvey.IQuestionCollection
        Property QuestionsInColumn As SyvonixSurvey.IQuestionCollection
        Property QuestionsInEdge As SyvonixSurvey.IQuestionCollection
    End Interface

    Public NotInheritable Class XTabFactory
        Private Sub New()
        End Sub

        Public Shared Function GetDefinition() As IXTabDefinition
            Return New XTabDefinition()
        End Function
    End Class

    ''' <summary>The level, sub-population, weighting and universe of a cross-tab; its key is "1;0;2;-1".</summary>
    Friend Class XTabProperties
        Implements IXTabProperties
        Public Property Level As Integer
        Public Property SubPopulation As Integer
        Public Property Weighting As Integer
        Public Property Universe As Integer

        Public Sub FromKey(ByVal Key As String) Implements IXTabProperties.FromKey
            Dim Values() As Integer = Array.ConvertAll(Key.Split(";"c), Function(Part) CInt(Val(Part)))
            ReDim Preserve Values(3)
            Level = Values(0)
            SubPopulation = Values(1)
            Weighting = Values(2)
            Universe = Values(3)
        End Sub
    End Class

    Friend Class XTabDefinition
        Implements IXTabDefinition
        Public Property TabStyle As SyvonixStyleSheet.ITabStyle Implements IXTabDefinition.TabStyle
        Public Property Title As String = String.Empty Implements IXTabDefinition.Title
        Public ReadOnly Property Properties As IXTabProperties = New XTabProperties Implements IXTabDefinition.Properties
        Public Property Settings As IXTabSettings Implements IXTabDefinition.Settings
        Public Property ChartTemplate As SyvonixChart.IChartTemplate Implements IXTabDefinition.ChartTemplate
        Public Property QuestionsInRow As SyvonixSurvey.IQuestionCollection Implements IXTabDefinition.QuestionsInRow
        Public Property QuestionsInColumn As SyvonixSurvey.IQuestionCollection Implements IXTabDefinition.QuestionsInColumn
        Public Property QuestionsInEdge As SyvonixSurvey.IQuestionCollection Implements IXTabDefinition.QuestionsInEdge

        ''' <summary>
        ''' &lt;XTab Title="..." TabStyleId="..." SettingsId="..." ChartTemplateId="..."&gt;&lt;Properties ... /&gt;
        ''' &lt;QuestionsInRow&gt;&lt;Questions&gt;...&lt;/QuestionsInRow&gt;, QuestionsInColumn, QuestionsInEdge&lt;/XTab&gt;
        ''' </summary>
        Public Function ToXml(ByVal Doc As XmlDocument) As XmlElement
            Dim Node As XmlElement = Doc.CreateElement("XTab")
            Node.SetAttribute("Title", Title)
            If TabStyle IsNot Nothing Then Node.SetAttribute("TabStyleId", TabStyle.Id.ToString())
            If Settings IsNot Nothing Then Node.SetAttribute("SettingsId", Settings.Id.ToString())
            If ChartTemplate IsNot Nothing Then Node.SetAttribute("ChartTemplateId", ChartTemplate.Id.ToString())
            Node.AppendChild(OptionsXml.ToXml(Doc, "Properties", Properties))
            Dim Axes() As SyvonixSurvey.IQuestionCollection = {QuestionsInRow, QuestionsInColumn, QuestionsInEdge}
            Dim Names() As String = {"QuestionsInRow", "QuestionsInColumn", "QuestionsInEdge"}
            For i As Integer = 0 To 2
                Dim Axis As XmlNode = Node.AppendChild(Doc.CreateElement(Names(i)))
                If Axes(i) IsNot Nothing Then Axis.InnerXml = Axes(i).ToXml()
            Next
            Return Node
        End Function
    End Class

    Public NotInheritable Class XTabSettingsFactory
        Private Sub New()
        End Sub

        ''' <summary>The AV_Settings row of the default database.</summary>
        Public Shared Function GetSettings(ByVal SettingsId As Integer) As IXTabSettings
            Return SyvonixDAL.TableRow.Read("AV_Settings", "SettingsId", "SettingsId", SettingsId)
        End Function
    End Class

End Namespace
