' Holds the Updater migration steps that convert stored survey data and refresh server, settings
' and site files. Most database steps read rows through MyQuery, open each row's survey with
' AppContext.OpenSurvey when its objects need it, convert the stored definition, and queue UPDATE
' statements in a SyvonixDAL.QueryTransaction that runs once the reader is closed. The two
' portfolio helpers instead return the UPDATE text for their caller to run, and return an empty
' string when a row cannot be converted. Other steps stamp server ids, GUIDs and the database
' version, back up the OLE DB database files, and rewrite settings, log, splash page and XSS
' element files. Progress and errors are reported through Me.Trace, with PREFIX_ITEM_MESSAGE and
' PREFIX_ERROR_MESSAGE marking item and error lines.
Imports System.IO
Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Xml

Imports SyvonixIO = SyvonixWebSql.Io
Imports SyvonixVista.Portfolio

Imports Analysis.Computation

Imports FileServer = SyvonixExchange.Server.FileServer
Imports FileSender = SyvonixExchange.Origin.FileSender
Imports FrontOffice = SyvonixExchange.Server.FrontOffice
Imports Server = SyvonixExchange.Server
Imports SynchroServer = SyvonixExchange.Server.SynchroServer

Partial Public Class Updater

#Region "Update portfolio"

    ''' <summary>Get the update portfolio item query from the 5.2 update query</summary>
    ''' <param name="MyReader">Datareader</param>
    Private Function GetPortfolioItemFrom52SQLQuery(ByVal MyReader As IDataReader) As String
        ' Load the data object
        Me.Trace(PREFIX_ITEM_MESSAGE & String.Format("Updating portfolio item '{0}' of survey '{1}' of '{2}' user ", MyReader("FolderContentTitle") & "[" & MyReader("FolderContentId") & "]", MyReader("SurveyName"), MyReader("UserName")))

        ' Rebuilds an XTab from the stored RESULT XML of one AV_FolderContent row, wraps it in a
        ' portfolio item and returns an UPDATE statement with the regenerated XML. Every handled
        ' failure returns an empty string, so the caller can skip the row without a partial write.
        Dim FolderContentDefinition As String
        Dim i As Integer
        Dim PortfolioElementAttributes As XmlAttributeCollection
        Dim XTab As Analysis.XTab.IXTabDefinition
        Dim PortfolioItem As Analysis.UserData.IPortfolioItem
        Dim xmlTransform As XmlDocument
        Dim ResultNode As XmlNode

        ' Set the portfolio item object 
        FolderContentDefinition = CType(MyReader("FolderContentDefinition"), String)
        xmlTransform = New XmlDocument
        ' Sometimes, the function 'xmlTransform.LoadXml' make some errors 
        xmlTransform.LoadXml(FolderContentDefinition)
        ' Only a RESULT root is converted; any other root element returns an empty string and the
        ' row keeps its old definition.
        ResultNode = xmlTransform.DocumentElement
        If ResultNode.Name <> "RESULT" Then
            Return String.Empty
        End If
        PortfolioElementAttributes = ResultNode.Attributes

        ' Load the survey object
        SyvonixCommon.AppContext.OpenSurvey(CType(MyReader("SurveyId"), Integer))

        ' Set the definition object
        XTab = Analysis.XTab.XTabFactory.GetDefinition()
        ' Each attribute is optional, and a missing one leaves the default from GetDefinition. The
        ' st and setId values go through CInt, so a non-numeric value throws out of this function
        ' instead of returning empty.
        If Not IsNothing(PortfolioElementAttributes("st")) Then XTab.TabStyle = SyvonixStyleSheet.TabStyleFactory.GetTabStyle(CInt(PortfolioElementAttributes("st").Value))
        If Not IsNothing(PortfolioElementAttributes("title")) Then
            XTab.Title = PortfolioElementAttributes("title").Value
        End If
        If Not IsNothing(PortfolioElementAttributes("lswu")) Then
            XTab.Properties.FromKey(PortfolioElementAttributes("lswu").Value)
        End If
        If Not IsNothing(PortfolioElementAttributes("setId")) Then
            XTab.Settings = Analysis.XTab.XTabSettingsFactory.GetSettings(CInt(PortfolioElementAttributes("setId").Value))
        End If
        If Not IsNothing(PortfolioElementAttributes("chartId")) Then
            Dim ChartId As Integer
            ChartId = CInt(PortfolioElementAttributes("chartId").Value)
            ' A chartId of 0 or less leaves the XTab without a chart template.
            If ChartId > 0 Then
                XTab.ChartTemplate = SyvonixChart.ChartTemplateFactory.GetChartTemplate(ChartId)
            End If
        End If

        ' Loop on the QnX, QnY and the QnZ
        ' Child nodes other than QnX, QnY and QnZ are ignored, and only the first child of each
        ' axis node is transformed.
        For i = 0 To ResultNode.ChildNodes.Count - 1
            Dim qnNode As XmlNode
            Dim TransformerQN As SyvonixSurvey.IQuestionTransformer

            qnNode = ResultNode.ChildNodes(i)
            ' A transformer is requested for every child node, including the ones that are
            ' ignored.
            TransformerQN = SyvonixSurvey.QuestionTransformerFactory.GetTransformer(SyvonixSurvey.QuestionTransformerFactory.eQuestionTransformerVersion.QUES_TRANS_52)
            If qnNode.Name = "QnX" Then
                Try
                    XTab.QuestionsInRow = TransformerQN.GetCollection(qnNode.ChildNodes(0))
                Catch ex As Exception
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in row" & vbCrLf & ex.Message)
                    Return String.Empty
                End Try
                ' A Nothing collection counts as a failure only when the transformer recorded an
                ' exception; Nothing with no exception is accepted and the row axis is left as
                ' Nothing.
                If IsNothing(XTab.QuestionsInRow) And Not IsNothing(TransformerQN.LastException) Then
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in row" & vbCrLf & TransformerQN.LastException.Message)
                    Return String.Empty
                End If
            ElseIf qnNode.Name = "QnY" Then
                Try
                    XTab.QuestionsInColumn = TransformerQN.GetCollection(qnNode.ChildNodes(0))
                Catch ex As Exception
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in columns" & vbCrLf & ex.Message)
                    Return String.Empty
                End Try
                If IsNothing(XTab.QuestionsInColumn) And Not IsNothing(TransformerQN.LastException) Then
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in columns" & vbCrLf & TransformerQN.LastException.Message)
                    Return String.Empty
                End If
            ElseIf qnNode.Name = "QnZ" Then
                Try
                    XTab.QuestionsInEdge = TransformerQN.GetCollection(qnNode.ChildNodes(0))
                Catch ex As Exception
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in edges" & vbCrLf & ex.Message)
                    Return String.Empty
                End Try
                If IsNothing(XTab.QuestionsInEdge) And Not IsNothing(TransformerQN.LastException) Then
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions in edges" & vbCrLf & TransformerQN.LastException.Message)
                    Return String.Empty
                End If
            End If
        Next

        ' The item takes the row's id and title together with the XTab built above.
        PortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(CType(MyReader("FolderContentId"), Integer), CType(MyReader("FolderContentTitle"), String), XTab)

        ' Generate the resulting xml
        Dim xmlResult As String
        xmlResult = PortfolioItem.ToXml()
        ' ToXml signals failure with an empty string; the item's LastException is traced when
        ' there is one, otherwise a generic message.
        If xmlResult = String.Empty Then
            If Not IsNothing(PortfolioItem.LastException) Then
                Me.Trace(PREFIX_ERROR_MESSAGE & PortfolioItem.LastException.Message)
            Else
                Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot transform the definition of portfolio to xml format")
            End If
            Return String.Empty
        End If

        ' Build the SQL update query 
        Dim UpdateQuery As String
        ' The XML is escaped with Query.FormatString because it sits inside a quoted SQL literal.
        ' FolderContentId is appended as read. The row is stamped Version=210, the same value the
        ' 5.3 path writes.
        UpdateQuery = "UPDATE AV_FolderContent SET FolderContentDefinition='" & SyvonixDAL.Query.FormatString(xmlResult) & "',Version=210 WHERE FolderContentId=" & MyReader("FolderContentId")

        Return UpdateQuery
    End Function

    ''' <summary>Get the update portfolio item query from the 5.3 update query</summary>
    ''' <param name="MyReader">Datareader</param>
    Private Function GetPortfolioItemFrom53SQLQuery(ByVal MyTableSchema As DataTable, ByVal MyReader As IDataReader) As String

        ' Load the data object
        Me.Trace(PREFIX_ITEM_MESSAGE & String.Format("Updating portfolio item '{0}' of survey '{1}' of '{2}' user ", MyReader("FolderContentTitle") & "[" & MyReader("FolderContentId") & "]", MyReader("SurveyName"), MyReader("UserName")))
        ' Wraps the current reader row for the portfolio factory, passing the table name, the id
        ' and title column names and the table schema.
        Dim DbObjectComposite As New SyvonixDAL.DbObjectComposite("AV_FolderContent", "FolderContentId", "FolderContentTitle", MyTableSchema, MyReader)

        ' Set the portfolio item object 
        Dim PortfolioItem As Analysis.UserData.IPortfolioItem
        PortfolioItem = Analysis.UserData.PortfolioFactory.GetPortfolioItem(DbObjectComposite)
        Dim xmlResult As String = String.Empty
        ' The factory can return Nothing; that case and an empty ToXml both lead to the
        ' empty-string result below.
        If Not IsNothing(PortfolioItem) Then xmlResult = PortfolioItem.ToXml()
        ' An item that cannot be converted keeps its definition and its version.
        If xmlResult = String.Empty Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot transform the definition of portfolio to xml format")
            Return String.Empty
        End If

        ' Build the SQL update query 
        Dim UpdateQuery As String
        UpdateQuery = "UPDATE AV_FolderContent SET FolderContentDefinition='" & SyvonixDAL.Query.FormatString(xmlResult) & "',Version=210 WHERE FolderContentId=" & MyReader("FolderContentId")

        Return UpdateQuery
    End Function

#End Region

#Region "Update profiles reader"

    ''' <summary>
    ''' Converts each AV_Survey_Profiles row whose Version equals the QUES_TRANS_52 enum value; rows
    ''' at any other version are left alone. A profile that fails is traced and skipped, and the
    ''' others still go into the single transaction run after the loop.
    ''' </summary>
    Private Function UpdateProfileQuestions() As Boolean
        Me.Trace("Update the profile of questions...")
        Me.Trace("Please wait, this process can take several minutes...")

        Dim sSQL As String
        sSQL = "SELECT AV_Survey_Profiles.*, AV_Surveys.Name as SurveyName, AV_Users.UserName FROM (AV_Survey_Profiles INNER JOIN AV_Surveys ON AV_Survey_Profiles.SurveyId = AV_Surveys.SurveyId) INNER JOIN AV_Users ON AV_Survey_Profiles.UserId = AV_Users.UserId;"

        ' Scan each profile
        Dim Reader As IDataReader
        ' Updates are queued here and executed only after the reader is closed, so the reader is
        ' never open while rows are written.
        Dim QnT As New SyvonixDAL.QueryTransaction
        Reader = MyQuery.GetReader(sSQL)
        While Reader.Read()
            ' Version is compared with the enum value itself, so the column must hold that enum's
            ' numeric value to be selected.
            If Reader("Version") = SyvonixSurvey.QuestionTransformerFactory.eQuestionTransformerVersion.QUES_TRANS_52 Then

                Me.Trace(PREFIX_ITEM_MESSAGE & String.Format("Updating profile '{0}' of survey '{1}' of '{2}' user ", Reader("SurveyProfileName") & "[" & Reader("SurveyProfileId") & "]", Reader("SurveyName"), Reader("UserName")))
                SyvonixCommon.AppContext.OpenSurvey(CType(Reader("SurveyId"), Integer))

                ' Update the profile definition
                Dim QuestionCollection As SyvonixSurvey.IQuestionCollection
                Dim ProfileXmlDocument As New Xml.XmlDocument
                Dim xmlResult As String
                Dim TransformerQn As SyvonixSurvey.IQuestionTransformer
                TransformerQn = SyvonixSurvey.QuestionTransformerFactory.GetTransformer(SyvonixSurvey.QuestionTransformerFactory.eQuestionTransformerVersion.QUES_TRANS_52)
                ' Reset before the Try so that a failed row cannot reuse the previous profile's
                ' collection. Any exception in loading or transforming skips the row through
                ' Continue While.
                QuestionCollection = Nothing
                Try
                    ProfileXmlDocument.LoadXml(Reader("SurveyProfileDefinition"))
                    QuestionCollection = TransformerQn.GetCollection(ProfileXmlDocument.DocumentElement)
                Catch ex As Exception
                    Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions" & vbCrLf & ex.Message)
                    Continue While
                End Try
                ' Nothing is treated as a failure here even when no exception was recorded
                ' ("Unknown error"), and the row gets no update.
                If IsNothing(QuestionCollection) Then
                    If Not IsNothing(TransformerQn.LastException) Then
                        Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions" & vbCrLf & TransformerQn.LastException.Message)
                    Else
                        Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the questions" & vbCrLf & "Unknown error")
                    End If

                Else
                    xmlResult = QuestionCollection.ToXml
                    ' Build the SQL update query 
                    Dim UpdateQuery As String
                    ' The row is rewritten with the QUES_TRANS_53 enum value as its Version, so a
                    ' later run no longer selects this profile.
                    UpdateQuery = "UPDATE AV_Survey_Profiles SET SurveyProfileDefinition='" & SyvonixDAL.Query.FormatString(xmlResult) & "',Version=" & SyvonixSurvey.QuestionTransformerFactory.eQuestionTransformerVersion.QUES_TRANS_53 & " WHERE SurveyProfileId=" & Reader("SurveyProfileId")

                    QnT.Add(UpdateQuery)

                End If
            End If
        End While
        Reader.Close()
        ' The result of Execute is not checked, and the method returns True in every case.
        MyQuery.Execute(QnT)
        Me.Trace("Profile of questions updated!")
        Return True
    End Function

#End Region

#Region "Update sub-population reader"

    ''' <summary>
    ''' Stamps every non-user sub-population as version 53 in one statement. User sub-populations
    ''' are then converted slot by slot: each non-empty QuestionId1 to QuestionId4 names a question,
    ''' and its arrSel list of response indices is rewritten as entry codes.
    ''' </summary>
    Private Function UpdateSubPopulations() As Boolean
        Me.Trace("Update the profile of questions...")
        Me.Trace("Please wait, this process can take several minutes...")

        ' Ignore the user generated sub-populations
        Dim sSQL As String
        ' Only the SubPopulationType changes which rows are touched; these rows keep their arrSel
        ' values unchanged.
        sSQL = "UPDATE AV_Survey_SubPopulations SET Version=53 WHERE SubPopulationType<>" & SyvonixAnalysis.ePopulationType.UserSubpopulation
        MyQuery.Execute(sSQL)

        ' The user sub-population
        sSQL = "SELECT * FROM AV_Survey_SubPopulations WHERE Version<>53 and SubPopulationType=" & SyvonixAnalysis.ePopulationType.UserSubpopulation

        ' Scan each sub-population
        Dim Reader As IDataReader
        Reader = MyQuery.GetReader(sSQL)
        ' If the return parameter is nothing then exit
        If IsNothing(Reader) Then Return True
        ' All slot updates are collected here and run in one transaction after the reader is
        ' closed.
        Dim QnT As New SyvonixDAL.QueryTransaction

        While Reader.Read()
            Me.Trace(PREFIX_ITEM_MESSAGE & String.Format("Updating the sub-population {0}({1})...", Reader("Caption"), Reader("SubPopulationId")))
            SyvonixCommon.AppContext.OpenSurvey(CType(Reader("SurveyId"), Integer))

            Dim i As Integer
            ' Slots whose QuestionId column is DBNull or empty are skipped.
            For i = 1 To 4
                If IsDBNull(Reader("QuestionId" & i)) Then Continue For
                Dim QuestionKey As String
                QuestionKey = Reader("QuestionId" & i)
                If QuestionKey = String.Empty Then Continue For
                ' Load the question 
                Dim Question As SyvonixSurvey.IQuestion
                Question = SyvonixSurvey.QuestionFactory.GetQuestion()
                Question.Key = QuestionKey
                ' If a question cannot be refreshed, the remaining slots of this row are skipped.
                ' Updates already queued for earlier slots of the same row still run.
                If Not Question.Refresh Then
                    If Not IsNothing(Question.LastException) Then
                        Me.Trace(PREFIX_ERROR_MESSAGE & Question.LastException.Message)
                    Else
                        Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the question")
                    End If

                    Exit For
                End If

                ' If the question is closed then update the value of selected responses
                If Question.IsClosed Then
                    Dim ArrSelValueList As String()
                    ' The arrSel value is a semicolon list of zero-based response indices.
                    ' Example: "0;2" on a question whose responses have entry codes A, B and C
                    ' becomes "A;C".
                    ArrSelValueList = Reader("arrSel" & i).ToString().Split(";"c)
                    ' Load the entry code from the response list order
                    Dim EntryCode As String
                    EntryCode = String.Empty
                    Dim j As Integer
                    For j = 0 To ArrSelValueList.Length - 1
                        ' Empty pieces, such as the one after a trailing semicolon, are skipped.
                        If ArrSelValueList(j) = String.Empty Then Continue For
                        If Not SyvonixCommon.MathUsefull.IsNumber(ArrSelValueList(j)) Then
                            Me.Trace(PREFIX_ERROR_MESSAGE & "The value of field [arrSel" & i & "] is not a valid number!")
                            ' A bad number abandons the whole row, including slots not yet
                            ' processed. Updates queued for earlier slots of that row remain in
                            ' the transaction.
                            Continue While
                        End If
                        Dim ResponseIndex As Integer = -1
                        Try
                            ResponseIndex = CInt(ArrSelValueList(j))
                        Catch ex As Exception
                            Me.Trace(PREFIX_ERROR_MESSAGE & "The value of field [arrSel" & i & "] is not a valid number!")
                            Continue While
                        End Try

                        ' Retreive the entry code
                        If ResponseIndex >= 0 AndAlso ResponseIndex < Question.Responses.Count Then
                            ' Indices outside 0 to Count-1 are dropped without a trace; "5" on a
                            ' three-response question adds nothing, and an all-invalid list is
                            ' written as an empty string.
                            If EntryCode <> String.Empty Then EntryCode += ";"
                            EntryCode += Question.Responses(ResponseIndex).EntryCode
                        End If
                    Next

                    ' Build the SQL update query 
                    Dim UpdateQuery As String
                    ' Each converted slot gets its own UPDATE that also sets Version=53. A row
                    ' whose questions are all open gets no update and is selected again on later
                    ' runs.
                    UpdateQuery = "UPDATE AV_Survey_SubPopulations SET arrSel" & i & "='" & SyvonixDAL.Query.FormatString(EntryCode) & "',Version=53 WHERE SubPopulationId=" & Reader("SubPopulationId")

                    QnT.Add(UpdateQuery)
                End If
            Next
        End While

        Reader.Close()

        ' Execute the transaction
        If QnT.Count > 0 Then
            ' A failed transaction is traced with its stack trace, but the method still returns
            ' True.
            If Not MyQuery.Execute(QnT) Then
                If Not IsNothing(MyQuery.LastException) Then Me.Trace(PREFIX_ERROR_MESSAGE & MyQuery.LastException.Message & vbCrLf & MyQuery.LastException.StackTrace)
            End If
        End If

        Me.Trace("Sub-populations updated!")
        Return True
    End Function


#End Region

#Region "Update surveys"

    ''' <summary>
    ''' Moves surveys with ServerId 0 onto the current server. Returns False only when the current
    ''' server object cannot be obtained.
    ''' </summary>
    Private Function UpdateSurveys() As Boolean
        Me.Trace("Update the surveys informations...")
        ' Get the current server
        Dim CurrentServer As SyvonixExchange.IServer
        CurrentServer = SyvonixExchange.ServerFactory.GetCurrentServer()
        If IsNothing(CurrentServer) Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot obtain the current server object")
            Return False
        End If

        ' Update the server id column
        Dim UpdateQuery As String
        ' Example: with a current server Id of 3, every survey with ServerId 0 becomes 3, and
        ' surveys already assigned keep their value.
        UpdateQuery = "UPDATE AV_Surveys SET ServerId=" & CurrentServer.Id & " WHERE ServerId=0"
        MyQuery.Execute(UpdateQuery)

        Me.Trace("The surveys informations was successfully updated!")

        Return True
    End Function

#End Region

#Region "Update servers"

    ''' <summary>
    ''' Runs only while no AV_Servers row has a non-empty GUID; once any row has one, the step just
    ''' reports that it is up to date. When it does run, every server gets a new GUID, and the row
    ''' named after this machine gets the application version, all in one transaction.
    ''' </summary>
    Private Function UpdateServers() As Boolean
        Me.Trace("Updating servers information...")


        ' Get the number of server with guid 
        Dim sSQL As String
        sSQL = "SELECT Count(ServerId) AS ServerCount FROM AV_Servers WHERE [GUID]<>''"
        Dim Reader As IDataReader
        Dim ServerCount As Integer
        Reader = MyQuery.GetReader(sSQL)
        ServerCount = 0
        ' A missing count row leaves ServerCount at 0, which lets the update go ahead.
        If Reader.Read Then
            ServerCount = CInt(Reader("ServerCount"))
        End If
        Reader.Close()
        If ServerCount > 0 Then
            Me.Trace("The servers information was up to date!")
            Return True
        End If

        ' Get the list of server
        sSQL = "SELECT * FROM AV_Servers"

        ' Read each server
        Dim ReaderServer As IDataReader
        ReaderServer = MyQuery.GetReader(sSQL)

        Dim QnT As New SyvonixDAL.QueryTransaction
        Dim IsFirst As Boolean
        IsFirst = True
        While ReaderServer.Read()
            ' Generate a new GuId
            Dim myGuIdString As String
            ' Guid.ToString gives the 36-character hyphenated form.
            myGuIdString = Guid.NewGuid.ToString

            ' Add "bm8ae12n" to GUID of the first server
            If IsFirst Then
                ' The first row returned gets the fixed prefix in place of its first eight
                ' characters, so the value stays 36 characters long. The SELECT has no ORDER BY,
                ' so "first" is whichever row the database returns first.
                myGuIdString = myGuIdString.Remove(0, "bm8ae12n".Length)
                myGuIdString = "bm8ae12n" & myGuIdString
                IsFirst = False
            Else
                ' Generate a new GuId, if the previous one has "bm8ae12n"
                While myGuIdString.Substring(0, "bm8ae12n".Length) = "bm8ae12n"
                    ' Other servers draw a new GUID until it no longer begins with the prefix, so
                    ' only one server ends up carrying it.
                    myGuIdString = Guid.NewGuid.ToString
                End While
            End If

            ' Update the Guid of the server
            Dim UpdateQuery As String
            UpdateQuery = "UPDATE AV_Servers SET [GUID]='" & SyvonixDAL.Query.FormatString(myGuIdString) & "' WHERE ServerId=" & ReaderServer("ServerId")
            QnT.Add(UpdateQuery)
        End While
        ReaderServer.Close()

        ' Queued last, so it runs in the same transaction as the GUID updates. Only the row whose
        ' ServerName matches this machine's name gets the application version.
        QnT.Add("UPDATE AV_Servers SET [Version]='" & SyvonixDAL.Query.FormatString(SyvonixCommon.AppContext.ApplicationVersion.ToString) & "' WHERE ServerName='" & SyvonixDAL.Query.FormatString(SyvonixCommon.MachineInfo.GetName) & "'")

        ' End the transaction
        MyQuery.Execute(QnT)

        Me.Trace("The servers information was successfully updated!")

        Return True
    End Function

#End Region

#Region "Update database version"

    ''' <summary>Update the version of database</summary>
    Private Function UpdateDatabaseVersion() As Boolean
        ' The license state is only traced; a license that is exceeded, expired or unknown does
        ' not stop the version update.
        Me.Trace("Update the database version...")
        Dim License As SyvonixCommon.ILicense
        License = SyvonixCommon.LicenseFactory.GetLicense()
        Dim LicenseState As SyvonixCommon.eLicenceState
        LicenseState = License.GetState
        If LicenseState = SyvonixCommon.eLicenceState.STATE_EXCEED Then
            Me.Trace("Incorrect license information (Exceed state)")
        ElseIf LicenseState = SyvonixCommon.eLicenceState.STATE_EXPIRED Then
            Me.Trace("The license was expired")
        ElseIf LicenseState = SyvonixCommon.eLicenceState.STATE_UNKNOWN Then
            Me.Trace("Unknown license state")
        End If

        ' Get the last modification date of 'SyvonixVistaCmn.dll' 
        Dim FilePath As String
        ' The version and modification time written to the database come from this DLL in the
        ' application folder.
        FilePath = SyvonixCommon.AppContext.ApplicationPath + "\SyvonixVistaCmn.dll"
        Dim FileObj As New IO.FileInfo(FilePath)

        Dim DateLastModifiedOADate As Double
        ' The OLE Automation date is a Double, which lets it be written as a plain numeric literal
        ' in the query.
        DateLastModifiedOADate = FileObj.LastWriteTime.ToOADate()

        ' Get the version of dll 
        Dim VersionInfo As FileVersionInfo
        VersionInfo = FileVersionInfo.GetVersionInfo(FilePath)
        Dim Lastversion As String
        Lastversion = VersionInfo.FileVersion.Replace(",", ".").Replace(" ", "")

        ' Update the version
        Dim UpdateQuery As String
        ' Double.ToString follows the current culture, so a comma decimal separator is replaced by
        ' a dot to keep the SQL literal valid, for example 12345,25 becomes 12345.25. The
        ' statement has no WHERE clause, so every AV_DatabaseVersion row is updated.
        UpdateQuery = "UPDATE AV_DatabaseVersion SET Version='" & Lastversion & "',DateLastModified=" & DateLastModifiedOADate.ToString.Replace(",", ".") & ",DateOfUpdate=" & Date.Now.ToOADate.ToString.Replace(",", ".")
        MyQuery.Execute(UpdateQuery)

        Me.Trace("The database version was successfully updated!")

        Return True
    End Function

    ''' <summary>
    ''' Only runs for the OLE_DB provider. It copies SyvonixVista.mdb and SyvonixVistaReport.mdb
    ''' from the survey root into ServerResources\DbBackup, creating that folder first.
    ''' </summary>
    Private Sub DoBackup()
        If Not MyQuery.Provider = SyvonixDAL.Query.eProvider.OLE_DB Then Return
        Me.Trace("Create a backup of database")
        ' Do a copy of database before the updating
        Dim SyvonixVistaFilePath As String
        SyvonixVistaFilePath = AppSettings(SyvonixCommon.AppSettings.eKey.AppRootSurveyPath) + "SyvonixVista.mdb"
        Dim BackupFolder As String
        BackupFolder = AppSettings(SyvonixCommon.AppSettings.eKey.AppRootServerResourcesPath) + "ServerResources\DbBackup\"
        SyvonixVista.mdUsefull.CreateFolder(BackupFolder)
        SyvonixDAL.DbFile.DoBackup(SyvonixVistaFilePath, BackupFolder)
        SyvonixVistaFilePath = AppSettings(SyvonixCommon.AppSettings.eKey.AppRootSurveyPath) + "SyvonixVistaReport.mdb"
        SyvonixDAL.DbFile.DoBackup(SyvonixVistaFilePath, BackupFolder)
    End Sub

#End Region

#Region "Update the application settings file"

    ''' <summary>
    ''' Copies four registry values into AppSettings, then removes the whole REG_PATH key and saves
    ''' the settings.
    ''' </summary>
    Private Sub UpdateApplicationSettings()
        Me.Trace("Update the application settings")

        ' Read the values 
        Dim RegistryValue As String


        ' Get new key in registry
        RegistryValue = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "EncryptionKey")
        ' An empty registry value keeps the existing setting. The key is removed afterwards in
        ' either case, so a value that was empty is not read again.
        If RegistryValue.Length <> 0 Then AppSettings(SyvonixCommon.AppSettings.eKey.SessionEncryptionKey) = RegistryValue
        RegistryValue = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "XSSAllowedElements")
        If RegistryValue.Length <> 0 Then AppSettings(SyvonixCommon.AppSettings.eKey.XSSAllowedElements) = RegistryValue

        ' Get the Sessions Port
        RegistryValue = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "SessionPort")
        If RegistryValue.Length <> 0 Then AppSettings(SyvonixCommon.AppSettings.eKey.SessionsPort) = RegistryValue
        RegistryValue = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "DefaultRemoteIp")
        If RegistryValue.Length <> 0 Then AppSettings(SyvonixCommon.AppSettings.eKey.DefaultRemoteIP) = RegistryValue


        ' Remove the keys in registry 
        SyvonixCommon.DbRegistry.RemoveKey(REG_PATH)

        ' Save and close 
        AppSettings.Save()
    End Sub

#End Region

#Region "Update the log files"

    ''' <summary>
    ''' Passes every file in the Logs folder whose path contains "_TraceLog.xml" to
    ''' csLog.UpdateFile.
    ''' </summary>
    Private Sub UpdateLogsFile()
        Me.Trace("Update logs file")
        Dim Files() As String
        Dim i As Integer

        ' Scan each file in log folder
        Files = System.IO.Directory.GetFiles(AppSettings(SyvonixCommon.AppSettings.eKey.AppRootServerResourcesPath) + "Logs\")

        ' Any exception, including one thrown by UpdateFile, ends the loop silently, and the
        ' remaining files are not processed.
        Try
            i = UBound(Files)
            For i = 0 To UBound(Files)
                If InStr(Files(i), "_TraceLog.xml") > 0 Then
                    SyvonixVista.csLog.UpdateFile(Files(i))
                End If
            Next
        Catch ex As Exception
            ' Catch error if there is no file (UBOUND gets null reference error)
        End Try
    End Sub

#End Region

#Region "Update the splash page"

    ''' <summary>
    ''' Rewrites PageSplash.htm in place so that its stylesheet, form action and image paths use the
    ''' _REL_PATH_ and _REDIRECTION_LINK_ placeholders.
    ''' </summary>
    Private Sub UpdateSplashPage()
        Me.Trace("Update splash page")
        Dim FileName As String
        Dim FileContent As String
        FileContent = String.Empty

        FileName = AppSettings.Item(SyvonixCommon.AppSettings.eKey.AppRootServerResourcesPath) + "\PageSplash.htm"
        ' A missing or empty file is traced as an error and left untouched.
        If Not IO.File.Exists(FileName) Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "The splash page was not found")
            Return
        End If
        Dim fs As New IO.StreamReader(FileName)
        FileContent = fs.ReadToEnd()
        fs.Close()
        If FileContent = String.Empty Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "The splash page is empty")
            Return
        End If

        ' Replace the source of CSS
        FileContent = FileContent.Replace("<link rel=""stylesheet"" href=""styles/css/askiavista.css"">", "<link rel=""stylesheet"" href=""_REL_PATH_styles/css/askiavista.css"">")
        FileContent = FileContent.Replace("<form method=""post"" action=""Pages/MainMenu.aspx"">", "<form method=""post"" action=""_REDIRECTION_LINK_"">")
        FileContent = FileContent.Replace("<img src=""styles/images/splash.png"" style=""filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(enabled=true, sizingMethod=scale src='styles/images/splash.png');"">", "<img src=""_REL_PATH_styles/images/splash.png"" style=""filter:progid:DXImageTransform.Microsoft.AlphaImageLoader(enabled=true, sizingMethod=scale src='_REL_PATH_styles/images/splash.png');"">")

        ' Save and close
        Try
            Dim sw As StreamWriter
            ' Append is False, so the file is overwritten with the rewritten content.
            sw = New StreamWriter(FileName, False)
            sw.Write(FileContent)
            sw.Close()
        Catch ex As Exception
            Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot update the splash page" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Update the XSS elements"

    ''' <summary>
    ''' Adds the font, strike, sub and sup elements to the XSS allowed-elements file named in
    ''' AppSettings, keeping any entries already stored there. The file is loaded only when the
    ''' setting is non-empty and the file exists, and the result is saved back to the same path.
    ''' </summary>
    Private Sub UpdateXSSAllowedElements()
        Dim XSSFilePath As String
        Dim XSSAllowedElement As New SyvonixSecurity.XSS.AllowedElements


        XSSFilePath = AppSettings.Item(SyvonixCommon.AppSettings.eKey.XSSAllowedElements)
        If XSSFilePath <> String.Empty Then
            If System.IO.File.Exists(XSSFilePath) Then
                XSSAllowedElement.Load(XSSFilePath)
            End If
        End If

        ' Each key names an attribute allowed on font, and each is mapped to its own empty
        ' Hashtable.
        Dim Attributes As New Hashtable()
        Attributes.Add("align", New Hashtable())
        Attributes.Add("valign", New Hashtable())
        Attributes.Add("color", New Hashtable())
        Attributes.Add("autofit", New Hashtable())
        Attributes.Add("format", New Hashtable())
        Attributes.Add("hidden", New Hashtable())
        Attributes.Add("indent", New Hashtable())
        Attributes.Add("locked", New Hashtable())
        Attributes.Add("name", New Hashtable())
        Attributes.Add("orientation", New Hashtable())
        Attributes.Add("shrinktofit", New Hashtable())
        Attributes.Add("size", New Hashtable())
        Attributes.Add("style", New Hashtable())
        Attributes.Add("underline", New Hashtable())
        Attributes.Add("width", New Hashtable())
        Attributes.Add("height", New Hashtable())
        Attributes.Add("wrap", New Hashtable())
        XSSAllowedElement.AddHtml("font", Attributes)

        ' These three elements are added without an attribute table.
        XSSAllowedElement.AddHtml("strike")
        XSSAllowedElement.AddHtml("sub")
        XSSAllowedElement.AddHtml("sup")
        XSSAllowedElement.Save(XSSFilePath)
    End Sub

#End Region


End Class
