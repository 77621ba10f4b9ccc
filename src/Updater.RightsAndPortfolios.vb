' Brings an existing database up to a newer structure for the Updater class, one step per method.
' Parameters are replaced from a reference database, rights are first converted from the old
' option columns and then given any missing items, and portfolios and their items get new settings
' and versions. Each step reads rows through an IDataReader and queues most of its writes. Those
' writes usually run together in a SyvonixDAL.QueryTransaction after the reader is closed.
' UpdateRights calls UpdateRightsBefore52 itself before its own pass, progress and failures go to
' Trace, and columns and tables that have been converted are dropped at the end of the step that
' converts them.
Imports SyvonixAnalysis
Imports SyvonixAnalysis.Analysis
Imports SyvonixAnalysis.Profiling
Imports SyvonixAnalysis.Analysis.Chart
Imports SyvonixAnalysis.Analysis.TabStyle
Imports SyvonixAnalysis.Analysis.UserData

Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Data


Partial Public Class Updater

#Region "Privates Functions"

    ''' <summary>
    ''' Replaces the rows of AV_Parameters in the database behind MyQuery with the rows read through
    ''' the code connection, so after a success the target holds the same parameters, inserted in
    ''' ParameterId order. It returns False, with m_strErrorMessage set and traced, when the reader
    ''' cannot be obtained or the transaction fails.
    ''' </summary>
    Private Function UpdateParameters() As Boolean

        ' CodeQuery reads from the connection named by iCodeConnectionString, while every write
        ' below goes through MyQuery, so source and target are separate query objects.
        Dim CodeQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.iCodeConnectionString))
        Dim strQuery As String = "SELECT * FROM AV_Parameters order by ParameterId"
        Dim dr As IDataReader = CodeQuery.GetReader(strQuery)

        If IsNothing(dr) Then
            m_strErrorMessage = "Cannot obtain the set of records of AV_Parameters." & ControlChars.CrLf & _
                        "Source: SyvonixVista.csDatabase.UpdateParameters()"
            Trace(m_strErrorMessage)
            Return False
        End If

        ' The target table is emptied only after the reference reader has opened. A failure to
        ' read therefore leaves the existing parameters untouched. The delete and the inserts run
        ' as one transaction.
        Dim Transaction As New SyvonixDAL.QueryTransaction()
        ' The DELETE is queued first, so inside the transaction it comes before every INSERT built
        ' from the reader.
        strQuery = "DELETE FROM AV_Parameters"
        Transaction.Add(strQuery)

        ' Each source row becomes one INSERT text. ParameterId and Type are concatenated unquoted
        ' as numbers. The four text columns get & "" so a DBNull becomes an empty string, then
        ' pass through FormatString and are wrapped in single quotes. For example, a row with
        ' ParameterId 7, Description abc and Type 2 yields values (7,'abc',2,...).
        While dr.Read()
            strQuery = "Insert into AV_Parameters (ParameterId,Description,Type,TranslationKey,ParameterName,ParameterValue) values " & _
                                        "(" & dr("ParameterId") & _
                                        ",'" & SyvonixDAL.Query.FormatString(dr("Description") & "") & "'" & _
                                        "," & dr("Type") & _
                                        "," & "'" & SyvonixDAL.Query.FormatString(dr("TranslationKey") & "") & "'" & _
                                        ",'" & SyvonixDAL.Query.FormatString(dr("ParameterName") & "") & "'" & _
                                        ",'" & SyvonixDAL.Query.FormatString(dr("ParameterValue") & "") & "')"
            Transaction.Add(strQuery)
        End While
        ' The reader is closed before the transaction runs, so the source read is finished before
        ' the target is written.
        dr.Close()

        If Not MyQuery.Execute(Transaction) Then
            m_strErrorMessage = "Cannot update the records of AV_Parameters." & ControlChars.CrLf & _
                        "Source: SyvonixVista.csDatabase.UpdateParameters()"
            Trace(m_strErrorMessage)
            Return False
        End If

        Trace("Parameters updated!")
        Return True
    End Function

    '-----------------------------------------------------------------------------------------------------------------

    Private Function UpdateRights() As Boolean

        ' Converts the old option columns first and ignores that call's result, then walks every
        ' row of AV_Rights and adds any of six right items that a right lacks. Each item is added
        ' only when Contains reports it missing, so running this pass again on an updated right
        ' changes and saves nothing. The method always returns True, and save failures are only
        ' traced.
        UpdateRightsBefore52()

        Trace("Updating the right ...")
        System.Threading.Thread.Sleep(500)

        Dim strQuery As String = "SELECT * FROM AV_Rights"
        Dim dr As IDataReader = MyQuery.GetReader(strQuery)
        ' The schema table is fetched once and shared by every DbObjectComposite built in the
        ' loop. Each composite pairs it with the current reader row, with "RightId" and
        ' "RightName" passed as its second and third arguments.
        Dim dt As DataTable = MyQuery.GetSchemaTable("AV_Rights")
        Dim bModified As Boolean

        Dim oRow As SyvonixDAL.DbObjectComposite
        Dim oRight As SyvonixUsers.Right

        While dr.Read()

            ' bModified is reset for each row, so only rights that gained at least one item are
            ' saved. For example, a right lacking only Servers sets it once and is saved once,
            ' while a right that has all six items is not saved.
            bModified = False
            oRow = New SyvonixDAL.DbObjectComposite("AV_Rights", "RightId", "RightName", dt, dr)
            oRight = New SyvonixUsers.Right(oRow)

            '-----------------------------------------------------------------------------------------
            'Settings:
            '-----------------------------------------------------------------------------------------
            Dim oRightItem As SyvonixUsers.RightItem = oRight.Analyse("Settings")
            '-----------------------------------------------------------------------------------------
            If Not oRightItem.Contains("SettingsExport") Then
                ' The check uses oRightItem, fetched once above, while the Add goes through
                ' Analyse("Settings") again. The SettingsChart check further down also reads
                ' oRightItem.
                oRight.Analyse("Settings").Add(New SyvonixUsers.RightItem("SettingsExport"))
                bModified = True
            End If

            '-----------------------------------------------------------------------------------------
            'Analyse:
            '-----------------------------------------------------------------------------------------
            If Not oRight.Analyse.Contains("OpenResponses") Then
                ' OpenResponses is added directly under Analyse, not under its Settings item.
                oRight.Analyse.Add(New SyvonixUsers.RightItem("OpenResponses"))
                bModified = True
            End If

            '-----------------------------------------------------------------------------------------
            'Settings:
            '-----------------------------------------------------------------------------------------
            If Not oRightItem.Contains("SettingsChart") Then
                oRight.Analyse("Settings").Add(New SyvonixUsers.RightItem("SettingsChart"))
                bModified = True
            End If


            '-----------------------------------------------------------------------------------------
            'Authentication:
            '-----------------------------------------------------------------------------------------
            If Not oRight.Authentication.Contains("DisableEulaOnActivation") Then
                oRight.Authentication.Add(New SyvonixUsers.RightItem("DisableEulaOnActivation"))
                bModified = True
            End If
            If Not oRight.Authentication.Contains("AutoReconnectSession") Then
                oRight.Authentication.Add(New SyvonixUsers.RightItem("AutoReconnectSession"))
                bModified = True
            End If

            '-----------------------------------------------------------------------------------------
            'Administration:
            '-----------------------------------------------------------------------------------------
            If Not oRight.Administration.Contains("Servers") Then
                oRight.Administration.Add(New SyvonixUsers.RightItem("Servers"))
                bModified = True
            End If

            If bModified Then
                Trace(PREFIX_ITEM_MESSAGE & String.Format("Updating the right '{0}'({1})", oRight.Name, oRight.Id))
                ' A failed save is traced only when LastException is set. A failed save without an
                ' exception passes silently, and in both cases the loop moves on to the next
                ' right.
                If Not oRight.Save() AndAlso Not IsNothing(oRight.LastException) Then
                    Trace(PREFIX_ERROR_MESSAGE & "Cannot update the right '" & oRight.Name & "'(" & oRight.Id & ")" & ControlChars.CrLf & oRight.LastException.Message)
                End If
            End If
        End While
        dr.Close()

        Trace("Rights updated!")
        Return True

    End Function

    '-----------------------------------------------------------------------------------------------------------------

    Private Function UpdateRightsBefore52() As Boolean
        ' Copies each right's settings from the old AV_Right_Options table and the old AV_Rights
        ' columns into the right's item structure, saves it, and then drops those columns and the
        ' table. The inner join yields one row per right that has an options row. RightId exists
        ' in both tables, so it is aliased as RID to read it unambiguously. Rights without a row
        ' in AV_Right_Options are not converted.
        Dim strQuery As String = "SELECT AV_Rights.RightId As RID, AV_Rights.*, AV_Right_Options.* " & _
                                 "FROM AV_Rights INNER JOIN AV_Right_Options ON AV_Rights.RightId = AV_Right_Options.RightId;"
        Dim dr As IDataReader = MyQuery.GetReader(strQuery)

        ' bSaved starts True, so when the reader is Nothing no right is touched and the drops
        ' below still run.
        Dim bSaved As Boolean = True
        If Not IsNothing(dr) Then

            With dr
                Dim oRight As SyvonixUsers.Right
                While .Read()
                    ' The right is built from its id alone, and the joined row is used only for
                    ' the values copied below.
                    oRight = New SyvonixUsers.Right(CInt(dr.Item("RID")))

                    'Authentification
                    oRight.Authentication("PasswordExpiration").MaxUnits = -1
                    ' Every right gets PasswordExpiration MaxUnits -1 and PasswordQuality level
                    ' CHARACTER, whatever its old options were.
                    oRight.Authentication("PasswordQuality").Level = SyvonixUsers.Right.eLevel.CHARACTER

                    'Administration
                    With oRight.Administration("Administration")
                        ' Visibility comes from CBool on the old flag columns and levels from
                        ' CType to eLevel, so the stored level number is taken as the enum value
                        ' as is.
                        .Visible = CBool(dr.Item("isAdminRight"))
                        .Level = CType(dr.Item("AdminLevel"), SyvonixUsers.Right.eLevel)
                    End With

                    'Analyse
                    oRight.Analyse("Analyse").Visible = True
                    ' Analyse itself is made visible for every right, while each item below
                    ' follows its own old column.
                    oRight.Analyse("ProfileColumns").Visible = CBool(dr.Item("isShowProfileColumns"))
                    oRight.Analyse("ProfileEdges").Visible = CBool(dr.Item("isShowProfileEdges"))

                    oRight.Analyse("MyView").Visible = CBool(dr.Item("isShowMyView"))

                    With oRight.Analyse("Profiles")
                        .Visible = CBool(dr.Item("isShowProfile"))
                        .Level = CType(dr.Item("ProfileSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxProfileCount"))
                    End With

                    With oRight.Analyse("CalculatedQuestion")
                        .Visible = CBool(dr.Item("isShowVariable"))
                        .Level = CType(dr.Item("VariableSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxVariableCount"))
                    End With

                    oRight.Analyse("CalculatedResponse").Visible = CBool(dr.Item("isShowCalculatedResponse"))
                    oRight.Analyse("Search").Visible = CBool(dr.Item("isShowSearch"))

                    With oRight.Analyse("Portfolio")
                        .Visible = CBool(dr.Item("isShowFolder"))
                        .Level = CType(dr.Item("FolderSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxFolderCount"))
                        ' PortfolioLink is a child of Portfolio and takes its visibility from
                        ' isShowFolder0.
                        .Item("PortfolioLink").Visible = CBool(dr.Item("isShowFolder0"))
                    End With

                    With oRight.Analyse("TabStyle")
                        .Visible = CBool(dr.Item("isShowTabStyle"))
                        .Level = CType(dr.Item("TabStyleSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxTabStyleCount"))
                    End With

                    With oRight.Analyse("SubPopulation")
                        .Visible = CBool(dr.Item("isShowSubPop"))
                        .Level = CType(dr.Item("SubPopulationSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxSubPopCount"))
                    End With

                    With oRight.Analyse("Universe")
                        .Visible = CBool(dr.Item("isShowUniverse"))
                        ' The six universe options map in order to isShowUniverseOption-1 through
                        ' isShowUniverseOption-5 and isShowUniverseOption+. These column names
                        ' contain - and + and are read by their exact names.
                        .Item("UniverseAllInterview").Visible = CBool(dr.Item("isShowUniverseOption-1"))
                        .Item("UniverseSelResponses").Visible = CBool(dr.Item("isShowUniverseOption-2"))
                        .Item("UniverseQuestionBase").Visible = CBool(dr.Item("isShowUniverseOption-3"))
                        .Item("UniverseAnsweringBase").Visible = CBool(dr.Item("isShowUniverseOption-4"))
                        .Item("UniverseSelSubPop").Visible = CBool(dr.Item("isShowUniverseOption-5"))
                        .Item("UniverseAnotherSubPop").Visible = CBool(dr.Item("isShowUniverseOption+"))
                    End With

                    oRight.Analyse("Weighting").Visible = CBool(dr.Item("isShowWeighting"))
                    oRight.Analyse("Level").Visible = CBool(dr.Item("isShowLevel"))

                    With oRight.Analyse("Settings")
                        .Visible = CBool(dr.Item("isShowSettings"))
                        .Level = CType(dr.Item("SettingsSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxSettingsCount"))
                        ' Settings tab columns 0 to 5 map in order to Total, Sorting, Breaks,
                        ' Size, NumberFormat and HeaderFooter.
                        .Item("SettingsTotal").Visible = CBool(dr.Item("isShowSettingsTab0"))
                        .Item("SettingsSorting").Visible = CBool(dr.Item("isShowSettingsTab1"))
                        .Item("SettingsBreaks").Visible = CBool(dr.Item("isShowSettingsTab2"))
                        .Item("SettingsSize").Visible = CBool(dr.Item("isShowSettingsTab3"))
                        .Item("SettingsNumberFormat").Visible = CBool(dr.Item("isShowSettingsTab4"))
                        .Item("SettingsHeaderFooter").Visible = CBool(dr.Item("isShowSettingsTab5"))
                    End With

                    With oRight.Analyse("Chart")
                        .Visible = CBool(dr.Item("isShowChart"))
                        .Level = CType(dr.Item("ChartSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxChartCount"))
                    End With

                    With oRight.Analyse("CustomCalculations")
                        .Visible = CBool(dr.Item("isAllowCustomCalculation"))
                        ' Calculation columns 0 to 3 map in order to Ranking,
                        ' ConditionalFormatting, CalcAdvancedOptions and CalcScript.
                        .Item("Ranking").Visible = CBool(dr.Item("isShowCalculation0"))
                        .Item("ConditionalFormatting").Visible = CBool(dr.Item("isShowCalculation1"))
                        .Item("CalcAdvancedOptions").Visible = CBool(dr.Item("isShowCalculation2"))
                        .Item("CalcScript").Visible = CBool(dr.Item("isShowCalculation3"))
                    End With

                    With oRight.Analyse("ScheduledTasks")
                        .Visible = CBool(dr.Item("isShowTasks"))
                        .Level = CType(dr.Item("TasksSaveLevel"), SyvonixUsers.Right.eLevel)
                        .MaxUnits = CInt(dr.Item("MaxTasksCount"))
                    End With

                    ' A failed save sets bSaved to False but does not stop the loop, so the
                    ' remaining rights are still converted and saved.
                    If oRight.Save() Then
                        Trace("Update right '" & oRight.Name & "'with the newest structure")
                    Else
                        bSaved = False
                        Trace(PREFIX_ERROR_MESSAGE & "Cannot update the right '" & oRight.Name & "'(" & oRight.Id & ")")
                    End If
                End While
                .Close()
            End With

        End If

        ' A right that could not be saved still needs the old columns, so nothing is dropped.
        If Not bSaved Then Return False

        ' fields starts as Nothing and AddInArray fills it with the old option column names. It is
        ' then passed to DropFields for AV_Rights, and AV_Right_Options is removed after that.
        Dim fields() As String = Nothing
        AddInArray(fields, "isAdminRight")
        AddInArray(fields, "isAllowToDoUpdate")
        AddInArray(fields, "isReceivAlertLicence")
        AddInArray(fields, "IsZoomRight")
        AddInArray(fields, "AdminLevel")
        AddInArray(fields, "isShowProfile")
        AddInArray(fields, "ProfileSaveLevel")
        AddInArray(fields, "MaxProfileCount")
        AddInArray(fields, "isShowSubPop")
        AddInArray(fields, "SubPopulationSaveLevel")
        AddInArray(fields, "MaxSubPopCount")
        AddInArray(fields, "isShowVariable")
        AddInArray(fields, "VariableSaveLevel")
        AddInArray(fields, "MaxVariableCount")
        AddInArray(fields, "isShowTabStyle")
        AddInArray(fields, "TabStyleSaveLevel")
        AddInArray(fields, "MaxTabStyleCount")
        AddInArray(fields, "isShowFolder")
        AddInArray(fields, "FolderSaveLevel")
        AddInArray(fields, "MaxFolderCount")
        AddInArray(fields, "isShowUniverse")
        AddInArray(fields, "isShowWeighting")
        AddInArray(fields, "isShowLevel")
        AddInArray(fields, "isShowSettings")
        AddInArray(fields, "SettingsSaveLevel")
        AddInArray(fields, "MaxSettingsCount")
        AddInArray(fields, "isAllowCustomCalculation")
        AddInArray(fields, "isShowMyView")
        AddInArray(fields, "isShowSearch")
        AddInArray(fields, "isShowTasks")
        AddInArray(fields, "TasksSaveLevel")
        AddInArray(fields, "MaxTasksCount")
        AddInArray(fields, "isShowChart")
        AddInArray(fields, "ChartSaveLevel")
        AddInArray(fields, "MaxChartCount")
        AddInArray(fields, "isShowCalculatedResponse")
        AddInArray(fields, "isShowProfileColumns")
        AddInArray(fields, "isShowProfileEdges")
        DropFields("AV_Rights", fields)
        DropTable("AV_Right_Options")

        ' Nothing is returned here either, so the function always returns False. UpdateRights
        ' does not look at the result.
        Trace("Rights updated (5.1 to 5.2)!")

    End Function

    '-----------------------------------------------------------------------------------------------------------------
    Private Function UpdatePortfolio() As Boolean

        ' Replaces the Exports column of AV_Folders with an XML Settings value. For each folder, a
        ' fresh settings object from PortfolioFactory gets export options parsed from Exports by
        ' GetExportOptions, is serialized with ToXml and is written together with Version 210. The
        ' method returns False only when that transaction fails. When the reader is Nothing, the
        ' loop is skipped and the version update and column drop still run.
        Trace("Updating portfolio...")

        Dim strQuery As String = "SELECT FolderId, Exports FROM AV_Folders"
        Dim dr As IDataReader = MyQuery.GetReader(strQuery)

        If Not IsNothing(dr) Then

            Dim settings As Analysis.UserData.IPortfolioSettings
            Dim qt As New SyvonixDAL.QueryTransaction
            With dr
                While .Read()

                    'Create the settings
                    settings = Analysis.UserData.PortfolioFactory.GetPortfolioSettings()

                    'set the right settings
                    settings.ExportOptions = GetExportOptions(CStr(.Item("Exports")))

                    'store the settings
                    Dim sUpdateQuery As String = "UPDATE AV_Folders " & _
                                    " SET Settings='" & SyvonixDAL.Query.FormatString(settings.ToXml) & "'" & _
                                    ",Version=210" & _
                                    " WHERE FolderId=" & CInt(.Item("FolderId"))
                    ' Each folder adds one UPDATE keyed by its FolderId, and the XML passes
                    ' through FormatString before it is placed between single quotes.
                    qt.Add(sUpdateQuery)

                End While
                .Close()
            End With
            ' The queued updates run as one transaction, and only after the reader has been
            ' closed. Exports is kept when they fail.
            If Not MyQuery.Execute(qt) Then
                Trace(PREFIX_ERROR_MESSAGE & "Cannot save the portfolio settings")
                Return False
            End If

        End If

        ' Folders still at Version 53 after the loop are also set to 210, and the result of this
        ' update is not used.
        Dim updateVersion As String = "UPDATE AV_Folders " & _
                        " SET Version=210 " & _
                        "WHERE Version=53"
        MyQuery.Execute(updateVersion)

        'drop the outdated fields
        Dim fields As String() = Nothing
        ' Exports is dropped only after the settings transaction has succeeded, or directly when
        ' there was no reader.
        AddInArray(fields, "Exports")
        DropFields("AV_Folders", fields)

        Trace("Portfolios updated!")

        Return True
    End Function

    '-----------------------------------------------------------------------------------------------------------------

    Private Function UpdatePortfolioItem() As Boolean
        'PORTFOLIO & PORTFOLIO ITEM UPDATE START

        Trace("Updating portfolio items...")
        ' Fills in the survey and owner of portfolio items from their folder, then rebuilds each
        ' item according to its Version. Rows at 52 or 53 each yield one query from their builder,
        ' and all of these are queued in a single transaction that runs after the reader closes.
        ' Rows at any other version yield an empty string and are left out. The method always
        ' returns True, and neither the first update's result nor the transaction's result is
        ' checked.
        Trace("Please wait, this process can take several minutes...")

        'Get the schema table
        Dim qDr As IDataReader
        Dim schTable As DataTable

        Dim sSQL As String

        'generic update to start with
        sSQL = "UPDATE AV_FolderContent " & _
                "INNER JOIN AV_Folders ON AV_FolderContent.FolderId = AV_Folders.FolderId " & _
                "SET AV_FolderContent.SurveyId = [AV_Folders]![SurveyId], " & _
                "AV_FolderContent.UserId = [AV_Folders]![UserId] " & _
                "WHERE AV_FolderContent.SurveyId=0"

        'generic update to start with
        If MyQuery.Provider = SyvonixDAL.Query.eProvider.SqlServer Then
            ' The default text uses the [AV_Folders]![SurveyId] bracket-and-bang form, and for SQL
            ' Server it is replaced by the UPDATE ... FROM form. Both copy SurveyId and UserId
            ' from the owning folder into items whose SurveyId is 0.
            sSQL = "UPDATE AV_FolderContent " & _
                    "SET AV_FolderContent.SurveyId = AV_Folders.SurveyId, " & _
                    "AV_FolderContent.UserId = AV_Folders.UserId " & _
                    "FROM AV_FolderContent INNER JOIN AV_Folders ON AV_FolderContent.FolderId = AV_Folders.FolderId " & _
                     "WHERE(AV_FolderContent.SurveyID=0)"
        End If
        'run it

        MyQuery.Execute(sSQL)
        'get the schematable for folder items '
        schTable = MyQuery.GetSchemaTable("AV_FolderContent")

        ' The inner joins return only items whose survey and user exist. The fill above runs first
        ' so that items that had SurveyId 0 can match their folder's survey here.
        sSQL = "SELECT AV_FolderContent.*, AV_Surveys.Name as SurveyName, AV_Users.UserName " & _
                "FROM (AV_FolderContent INNER JOIN AV_Surveys ON AV_FolderContent.SurveyId = AV_Surveys.SurveyId) INNER JOIN AV_Users ON AV_FolderContent.UserId = AV_Users.UserId;"
        qDr = MyQuery.GetReader(sSQL)

        'for each portfolio open the survey and...'
        Dim qTrans As New SyvonixDAL.QueryTransaction()
        ' Each row opens its survey in AppContext before its query is built, so the builds happen
        ' one survey at a time, in reader order.
        While qDr.Read()

            'open the survey '
            SyvonixCommon.AppContext.OpenSurvey(CInt(qDr("SurveyId")))

            Dim sQuery As String = String.Empty

            ' qDr("Version") is an Object compared with an Integer. Each builder receives the live
            ' reader row, and the 53 builder also gets the schema table fetched before the loop.
            If qDr("Version") = 52 Then sQuery = GetPortfolioItemFrom52SQLQuery(qDr)
            If qDr("Version") = 53 Then sQuery = GetPortfolioItemFrom53SQLQuery(schTable, qDr)
            If sQuery <> String.Empty Then qTrans.Add(sQuery)

        End While
        qDr.Close()

        'Run the querytransaction '
        If qTrans.Count > 0 Then MyQuery.Execute(qTrans)

        Trace("Portfolio items updated!")

        'PORTFOLIO & PORTFOLIO ITEM UPDATE END
        Return True

    End Function

#End Region


End Class
