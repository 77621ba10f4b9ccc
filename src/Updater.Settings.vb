' Migrates stored settings and task types while the database is upgraded. UpdateSettingsBefore52
' reads each AV_Settings row and turns its flat columns into a merge options object and a
' calculations collection. It queues one UPDATE per row in a single transaction that writes both
' back as XML, and drops the flat columns only after that transaction succeeds. GetExportOptions
' helps it by turning the old export XML into an export options object. UpdateTasks inserts a
' default AV_TaskType row for each id from 1 to 9 that is not already present. All three work
' through the shared MyQuery object and report progress through Trace.
Imports System.Xml
Imports SyvonixDAL
Imports SyvonixDAL.Query
Imports SyvonixDAL.DbObjectFactory
Imports Analysis.XTab

Imports SyvonixCommon
Partial Public Class Updater

#Region "Settings and tasks"

    ''' <summary>
    ''' Upgrade the settings from 5.2 to 5.3
    ''' </summary>
    Private Function UpdateSettingsBefore52() As Boolean
        ' SELECT * is needed because every obsolete flat column is read by name below, so this
        ' method must run while those columns still exist. It drops them itself at the end.
        Const query As String = "SELECT * FROM AV_Settings"
        Dim reader As IDataReader
        ' The reader stays open for the whole loop. Updates are only collected in trans while it
        ' is open, and they are executed after it has been closed.
        reader = MyQuery.GetReader(query)
        Dim trans As New QueryTransaction
        Trace("Upgrade the settings from 5.2 to 5.3 ...")
        Do While reader.Read
            ' If any row has a Version above 52, the method returns True at once. Updates already
            ' queued for earlier rows are then never executed, and no columns are dropped. For
            ' example, with rows at Version 52 and then 53, the first row's update is queued and
            ' then discarded when the second row is read.
            If reader.Item("Version") > 52 Then
                Trace("The settings were already upgraded!")
                reader.Close()
                Return True
            End If

            ' calculations is assigned from the transformer on every pass, so a row never reuses
            ' the previous row's collection.
            Dim calculations As ICalculationCollection
            Dim mergeOptions As IMergeOptions = MergeOptionsFactory.GetMergeOptions

            'Global
            With mergeOptions.Totals
                ' Each value is assigned straight from the untyped reader.Item, so it relies on
                ' implicit conversion. A DBNull in a boolean or numeric column throws
                ' InvalidCastException, which is not caught here.
                .Row.Visible = reader.Item("isShowTotalRows")
                .Row.ShowAtBeginning = reader.Item("isTotalRowsAtBegin")
                ' Concatenating with an empty string turns a DBNull caption into an empty string
                ' instead of failing. The same is done for every text column below.
                .Row.Caption = reader.Item("TotalRowsCaption") & ""
                .Column.Visible = reader.Item("isShowTotalCols")
                .Column.ShowAtBeginning = reader.Item("isTotalColsAtBegin")
                .Column.Caption = reader.Item("TotalColsCaption") & ""
                .Edge.Visible = reader.Item("isShowTotalEdges")
                .Edge.ShowAtBeginning = reader.Item("isTotalEdgesAtBegin")
                .Edge.Caption = reader.Item("TotalEdgesCaption") & ""
            End With

            Dim captions As IMergeOptionsCaptions = mergeOptions.Captions
            captions.ShowCalculationCaptions = reader.Item("isShowCalculationCaption")
            captions.QuestionCaptionsInTheirOwnRow = reader.Item("isEmptyRowForEachQ")
            captions.EmptyRowPerQuestion = reader.Item("isEmptyRowAfterQ")
            captions.EmptyRowPerResponse = reader.Item("isEmptyRowAfterR")
            captions.ShowQuestionCaptionsInRow = reader.Item("isShowQCaptionsInRows")
            captions.ShowResponseCaptionsInRow = reader.Item("isShowRCaptionsInRows")
            captions.ShowQuestionCaptionsInColumn = reader.Item("isShowQCaptionsInCols")
            captions.ShowQuestionCaptionsInEdge = reader.Item("isShowQCaptionsInEdges")
            captions.SuperposeResponses = reader.Item("isSuperposeResponse")
            captions.ShowColumnOrderLetterForSig = reader.Item("isShowColOrderLetter")
            captions.ShowColumnOrderLetterInTotal = reader.Item("isTotalOrderLetter")
            captions.ShowColumnOrderLetterInEdgeTotal = reader.Item("isEdgeTotalOrderLetter")

            'Suppression
            With mergeOptions.Suppressions
                .Row.Activate = reader.Item("isRowSuppr")
                ' Only the row threshold goes through Val, which keeps the leading numeric part of
                ' the value's text. For example, "5%" gives 5 and "abc" gives 0. The column and
                ' edge thresholds are converted directly, so non-numeric text there throws.
                .Row.ThresholdValue = Val(reader.Item("RowSupprInferiorValue"))
                .Column.Activate = reader.Item("isColSuppr")
                .Column.ThresholdValue = reader.Item("ColSupprInferiorValue")
                .Edge.Activate = reader.Item("isEdgeSuppr")
                .Edge.ThresholdValue = reader.Item("EdgeSupprInferiorValue")
                .Enabled3WaySuppression = reader.Item("isUse3WaySuppression")
                .UseUnweightingData = reader.Item("isUseUWDataForSuppr")
            End With

            'Tri
            With mergeOptions.Sortings
                .Row = reader.Item("SortRows")
                .Column = reader.Item("SortCols")
                .Edge = reader.Item("SortEdges")
                .UseUnweightingData = reader.Item("isUseUWDataForSorts")
            End With

            'Formatting
            'Decimals
            With mergeOptions.NumberFormattings
                'Count
                .Count.Digits = reader.Item("Decimal0")
                ' The suffixes 0, 1 and 2 on the column names select the Count, Percentage and
                ' Other formats respectively.
                .Count.ShowPercentageSign = reader.Item("isShowPercentageSign0")
                .Count.WrapTextWithParenthesis = reader.Item("isWrapTextWithParenthesis0")
                .Count.ReplaceZeroBy = reader.Item("ReplaceZeroBy0") & ""

                'Percentage
                .Percentage.Digits = reader.Item("Decimal1")
                .Percentage.ShowPercentageSign = reader.Item("isShowPercentageSign1")
                .Percentage.WrapTextWithParenthesis = reader.Item("isWrapTextWithParenthesis1")
                .Percentage.ReplaceZeroBy = reader.Item("ReplaceZeroBy1") & ""

                'Other
                .Other.Digits = reader.Item("Decimal2")
                .Other.ShowPercentageSign = reader.Item("isShowPercentageSign2")
                .Other.WrapTextWithParenthesis = reader.Item("isWrapTextWithParenthesis2")
                .Other.ReplaceZeroBy = reader.Item("ReplaceZeroBy2") & ""
            End With

            'Breaks
            With mergeOptions.Breaks
                .CalculationAlignment = reader.Item("CalculationAlignment")
                .OnePagePerQuestionInRow = reader.Item("isOnePagePerQInRow")
                .OnePagePerQuestionInColumn = reader.Item("isOnePagePerQInCol")
                .OnePagePerResponseInEdge = reader.Item("isOnePagePerRInEdge")
                .BreakRowFirst = reader.Item("isBreakRowFirst")
                .BreakAccordingToPageLayout = reader.Item("isBreakAccordingLayout")
                .CopyTotalRowsInBreaks = reader.Item("isCopyTotalRowsInBreak")
                .CopyTotalColumnInBreaks = reader.Item("isCopyTotalColsInBreak")
                .RunBrokenTabsIndependently = reader.Item("isBreakIntoIndependentTables")
                .Transpose = reader.Item("isTranspose")
            End With


            With mergeOptions.Sizes
                .Margins.Left = reader.Item("MarginLeft")
                .Margins.Right = reader.Item("MarginRight")
                .Margins.Top = reader.Item("MarginTop")
                .Margins.Bottom = reader.Item("MarginBottom")

                .Title.Visible = reader.Item("isShowTitle")
                .Title.LocationTop = reader.Item("TitleCellTop")
                .Title.Alignment = reader.Item("TitleAlignment")

                .DefaultCells.WidthMin = reader.Item("MinDefaultCellWidth")
                .DefaultCells.WidthMax = reader.Item("MaxDefaultCellWidth")
                .DefaultCells.HeightMin = reader.Item("MinDefaultCellHeight")
                .DefaultCells.HeightMax = reader.Item("MaxDefaultCellHeight")

                .TitleCells.WidthMin = reader.Item("MinTitleCellWidth")
                .TitleCells.WidthMax = reader.Item("MaxTitleCellWidth")
                .TitleCells.HeightMin = reader.Item("MinTitleCellHeight")
                .TitleCells.HeightMax = reader.Item("MaxTitleCellHeight")

                .SameColumnsWidth = reader.Item("isColsSameWidth")
                .SameRowsHeight = reader.Item("isRowsSameHeight")
            End With

            'Header, Footer and Top-Left cell
            With mergeOptions.Headers
                .Headers.Left = reader.Item("HeaderLeft") & ""
                .Headers.Center = reader.Item("HeaderCenter") & ""
                .Headers.Right = reader.Item("HeaderRight") & ""
                ' The height is converted to Double and then to Integer, so a fractional stored
                ' value is rounded. CInt rounds halves to even: 12.7 gives 13, 12.5 gives 12 and
                ' 13.5 gives 14.
                .Headers.Height = CInt(CDbl(reader.Item("HeaderHeight")))
                .Footers.Left = reader.Item("FooterLeft") & ""
                .Footers.Center = reader.Item("FooterCenter") & ""
                .Footers.Right = reader.Item("FooterRight") & ""
                .Footers.Height = CInt(CDbl(reader.Item("FooterHeight")))
                .TopLeft = reader.Item("TopLeftCell") & ""
            End With

            'Exports
            Try
                ' Any failure while parsing the old export XML, or while assigning its values, is
                ' swallowed. mergeOptions then keeps whatever Export value it already had, and the
                ' row is still upgraded.
                mergeOptions.Export = GetExportOptions(reader.Item("Exports") & "")
            Catch
            End Try

            Dim doc As New XmlDocument
            ' LoadXml throws XmlException on an empty or malformed definition. It is not caught,
            ' so one bad row stops the whole upgrade before anything is executed.
            doc.LoadXml(reader.Item("CalculationsDefinition") & "")
            ' The Version52 transformer reads the definition in its old layout. The collection it
            ' returns is serialized again through ToXml in the UPDATE below.
            Dim transformer As ICalculationTransformer = CalculationTransformerFactory.GetTransformer(CalculationTransformerFactory.eCalculationTransformerVersion.Version52)
            calculations = transformer.GetCollection(doc.DocumentElement)

            ' When no calculations are returned, the row keeps its CalculationsDefinition, but its
            ' merge options are still saved, as its obsolete columns are dropped below like every
            ' other row's. Version is set to 53, and the check at the top of the loop treats that
            ' as already upgraded. Both XML strings are passed through FormatString because they
            ' are embedded between single quotes.
            trans.Add("UPDATE AV_Settings SET " _
                & "MergeOptionsDefinition='" & FormatString(mergeOptions.ToXml()) _
                    & "'," _
                & If(IsNothing(calculations), "", "CalculationsDefinition='" & FormatString(calculations.ToXml()) _
                    & "',") _
                & "Version=53" _
                & " WHERE SettingsId=" & reader.Item("SettingsId"))
        Loop
        ' The reader is closed before the queued transaction runs, so the updates do not execute
        ' while it is still open.
        reader.Close()

        'Execute the transaction; the obsolete fields are dropped only when it succeeds
        If Not MyQuery.Execute(trans) Then
            Trace(PREFIX_ERROR_MESSAGE & "Cannot save the upgraded settings")
            Return False
        End If

        'Drop obsoletes fields
        Dim arrDrop() As String
        ' The list names every column that the loop read into the merge options or export options,
        ' plus Orientation, which the loop never reads. Version, SettingsId,
        ' MergeOptionsDefinition and CalculationsDefinition are kept.
        AddInArray(arrDrop, "isShowTotalRows")
        AddInArray(arrDrop, "isTotalRowsAtBegin")
        AddInArray(arrDrop, "TotalRowsCaption")
        AddInArray(arrDrop, "isShowTotalCols")
        AddInArray(arrDrop, "isTotalColsAtBegin")
        AddInArray(arrDrop, "TotalColsCaption")
        AddInArray(arrDrop, "isShowTotalEdges")
        AddInArray(arrDrop, "isTotalEdgesAtBegin")
        AddInArray(arrDrop, "TotalEdgesCaption")

        AddInArray(arrDrop, "isShowCalculationCaption")
        AddInArray(arrDrop, "isEmptyRowForEachQ")
        AddInArray(arrDrop, "isEmptyRowAfterQ")
        AddInArray(arrDrop, "isEmptyRowAfterR")
        AddInArray(arrDrop, "isShowQCaptionsInRows")
        AddInArray(arrDrop, "isShowRCaptionsInRows")
        AddInArray(arrDrop, "isShowQCaptionsInCols")
        AddInArray(arrDrop, "isShowQCaptionsInEdges")
        AddInArray(arrDrop, "isSuperposeResponse")
        AddInArray(arrDrop, "isShowColOrderLetter")
        AddInArray(arrDrop, "isTotalOrderLetter")
        AddInArray(arrDrop, "isEdgeTotalOrderLetter")

        AddInArray(arrDrop, "isRowSuppr")
        AddInArray(arrDrop, "RowSupprInferiorValue")
        AddInArray(arrDrop, "isColSuppr")
        AddInArray(arrDrop, "ColSupprInferiorValue")
        AddInArray(arrDrop, "isUse3WaySuppression")
        AddInArray(arrDrop, "isEdgeSuppr")
        AddInArray(arrDrop, "EdgeSupprInferiorValue")
        AddInArray(arrDrop, "isUseUWDataForSuppr")

        AddInArray(arrDrop, "SortRows")
        AddInArray(arrDrop, "SortCols")
        AddInArray(arrDrop, "SortEdges")
        AddInArray(arrDrop, "isUseUWDataForSorts")

        AddInArray(arrDrop, "Decimal0")
        AddInArray(arrDrop, "isShowPercentageSign0")
        AddInArray(arrDrop, "isWrapTextWithParenthesis0")
        AddInArray(arrDrop, "ReplaceZeroBy0")
        AddInArray(arrDrop, "Decimal1")
        AddInArray(arrDrop, "isShowPercentageSign1")
        AddInArray(arrDrop, "isWrapTextWithParenthesis1")
        AddInArray(arrDrop, "ReplaceZeroBy1")
        AddInArray(arrDrop, "Decimal2")
        AddInArray(arrDrop, "isShowPercentageSign2")
        AddInArray(arrDrop, "isWrapTextWithParenthesis2")
        AddInArray(arrDrop, "ReplaceZeroBy2")

        AddInArray(arrDrop, "CalculationAlignment")
        AddInArray(arrDrop, "isOnePagePerQInRow")
        AddInArray(arrDrop, "isOnePagePerQInCol")
        AddInArray(arrDrop, "isOnePagePerRInEdge")
        AddInArray(arrDrop, "isBreakRowFirst")
        AddInArray(arrDrop, "isBreakAccordingLayout")
        AddInArray(arrDrop, "isCopyTotalRowsInBreak")
        AddInArray(arrDrop, "isCopyTotalColsInBreak")
        AddInArray(arrDrop, "isBreakIntoIndependentTables")
        AddInArray(arrDrop, "isTranspose")
        AddInArray(arrDrop, "Orientation")

        AddInArray(arrDrop, "MarginLeft")
        AddInArray(arrDrop, "MarginRight")
        AddInArray(arrDrop, "MarginTop")
        AddInArray(arrDrop, "MarginBottom")
        AddInArray(arrDrop, "HeaderHeight")
        AddInArray(arrDrop, "FooterHeight")
        AddInArray(arrDrop, "isShowTitle")
        AddInArray(arrDrop, "TitleCellTop")
        AddInArray(arrDrop, "TitleAlignment")
        AddInArray(arrDrop, "MinDefaultCellWidth")
        AddInArray(arrDrop, "MinDefaultCellHeight")
        AddInArray(arrDrop, "MinTitleCellWidth")
        AddInArray(arrDrop, "MinTitleCellHeight")
        AddInArray(arrDrop, "MaxDefaultCellWidth")
        AddInArray(arrDrop, "MaxDefaultCellHeight")
        AddInArray(arrDrop, "MaxTitleCellWidth")
        AddInArray(arrDrop, "MaxTitleCellHeight")
        AddInArray(arrDrop, "isColsSameWidth")
        AddInArray(arrDrop, "isRowsSameHeight")
        AddInArray(arrDrop, "HeaderLeft")
        AddInArray(arrDrop, "HeaderCenter")
        AddInArray(arrDrop, "HeaderRight")
        AddInArray(arrDrop, "FooterLeft")
        AddInArray(arrDrop, "FooterCenter")
        AddInArray(arrDrop, "FooterRight")

        AddInArray(arrDrop, "TopLeftCell")

        AddInArray(arrDrop, "Exports")

        ' The method goes on to report success without looking at any outcome of DropFields.
        DropFields("AV_Settings", arrDrop)


        Trace("Settings upgraded (5.2 to 5.3)!")
        Return True
    End Function

    ''' <summary>
    ''' Builds an export options object from the factory's defaults and then overwrites only the
    ''' options found in XmlDefinition. FromXml is given the names exportOptions, opt, id and v to
    ''' read the key and value pairs. Values are assigned from the list without explicit conversion,
    ''' so a value that does not convert throws to the caller. The only caller swallows that
    ''' exception.
    ''' </summary>
    Private Function GetExportOptions(ByVal XmlDefinition As String) As IMergeOptionsExport
        Dim list As New HashList
        list.FromXml(XmlDefinition, "exportOptions", "opt", "id", "v")

        Dim expOpt As IMergeOptionsExport
        expOpt = Analysis.XTab.MergeOptionsFactory.GetExportOptions
        With expOpt
            ' Each option is copied only when its key is present. For example, XML without
            ' SummaryHeaderLeft leaves SummaryHeader.Left as the factory set it.
            If list.ContainsKey("ImageType") Then _
                .ImageType = list("ImageType")
            If list.ContainsKey("IsSummaryPage") Then _
                .IsSummaryPage = list("IsSummaryPage")
            If list.ContainsKey("IsSingleDocument") Then _
                .IsSingleDocument = list("IsSingleDocument")
            If list.ContainsKey("SummaryNumeralResult") Then _
                .SummaryNumeralResult = list("SummaryNumeralResult")
            If list.ContainsKey("SummaryNumeralPage") Then _
                .SummaryNumeralPage = list("SummaryNumeralPage")
            If list.ContainsKey("IsOneTabPerSheet") Then _
                .IsOneTabPerSheet = list("IsOneTabPerSheet")
            If list.ContainsKey("SummaryHeaderLeft") Then _
                .SummaryHeader.Left = list("SummaryHeaderLeft")
            If list.ContainsKey("SummaryHeaderCenter") Then _
                .SummaryHeader.Center = list("SummaryHeaderCenter")
            If list.ContainsKey("SummaryHeaderRight") Then _
                .SummaryHeader.Right = list("SummaryHeaderRight")
            If list.ContainsKey("SummaryFooterLeft") Then _
                .SummaryFooter.Left = list("SummaryFooterLeft")
            If list.ContainsKey("SummaryFooterCenter") Then _
                .SummaryFooter.Center = list("SummaryFooterCenter")
            If list.ContainsKey("SummaryFooterRight") Then _
                .SummaryFooter.Right = list("SummaryFooterRight")
        End With
        Return expOpt
    End Function

    ''' <summary>
    ''' Brings AV_TaskType up to the task type ids 1 to 9. It records which of those ids exist, then
    ''' inserts a default row for each one that is missing. Existing rows are never changed, so
    ''' running it again inserts nothing new.
    ''' </summary>
    Private Function UpdateTasks() As Boolean
        Trace("Update tasks")
        ' The upper bound is 9, so the array has ten entries (0 to 9) and can be indexed by id
        ' directly. Entry 0 is filled when present but never used by the insert loop.
        Dim existingTaskType(9) As Boolean
        Dim query As String = "SELECT * FROM AV_TaskType"
        Dim reader As IDataReader = MyQuery.GetReader(query)
        Dim iId As Integer
        Do While reader.Read
            iId = reader.Item("TaskTypeId")
            ' Ids above 9 are ignored. A negative id would throw IndexOutOfRangeException, because
            ' only the upper bound is checked.
            If iId <= 9 Then
                existingTaskType(iId) = True
            End If
        Loop

        reader.Close()


        ' One field collection is reused for every insert. Only TaskTypeId and TranslationKey
        ' change per row, while MaxTryCount, TryTime and EmailId stay 0 and isAdministrativeTask
        ' stays -1.
        Dim fields As IDbFieldCollection = GetDbFieldCollection
        fields.Add(GetDbField("TaskTypeId", DbObjectFactory.eFieldType.NumericInteger, 0))
        fields.Add(GetDbField("TranslationKey", DbObjectFactory.eFieldType.String, String.Empty))
        fields.Add(GetDbField("MaxTryCount", DbObjectFactory.eFieldType.NumericInteger, 0))
        fields.Add(GetDbField("TryTime", DbObjectFactory.eFieldType.NumericInteger, 0))
        fields.Add(GetDbField("EmailId", DbObjectFactory.eFieldType.NumericInteger, 0))
        fields.Add(GetDbField("isAdministrativeTask", DbObjectFactory.eFieldType.NumericInteger, -1))

        For iId = 1 To 9
            If Not existingTaskType(iId) Then
                fields("TaskTypeId").Value = iId
                ' The translation key is derived from the id; for example, id 4 gets "lblTasks4".
                fields("TranslationKey").Value = "lblTasks" & iId
                query = GetInsertQuery("AV_TaskType", fields)
                ' Each insert runs on its own, outside any transaction. Its result is not checked,
                ' so the function returns True even if an insert fails.
                MyQuery.Execute(query)
            End If
        Next

        Return True
    End Function

#End Region


End Class
