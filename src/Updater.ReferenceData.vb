' Brings the local database's reference data into line with a newly shipped database, and re-saves
' user records. Most methods read from the new database through a query built from the
' new-database connection setting and write to the local one through MyQuery. The keyword,
' calculation and menu tables are replaced wholesale. Translations are merged key by key, per
' language. Placeholder language ids -1 and -2 are remapped in tables and files. On failure, a
' method sets m_strErrorMessage, traces it and returns False; the caller decides whether to go on.
Imports System.Xml

Partial Public Class Updater

	''' <summary>
	''' Makes every survey in AV_Surveys appear for group 1 with UserId 0. The first pass collects
	''' survey ids that already have such a row, and the second pass adds the rest. For example,
	''' with surveys 3, 5 and 7 and group rows for 3 and 7, only AddSurvey(5, 1) is called. Returns
	''' False with m_strErrorMessage set if either reader cannot be opened.
	''' </summary>
	Private Function UpdateAdminGroup() As Boolean
		Me.Trace("Update admin group")
		Dim rsReader As IDataReader
		Dim sql As String

		sql = "SELECT AV_Surveys.SurveyId, AV_GroupSurveyPackages.GroupId" & _
				" FROM AV_Surveys LEFT JOIN AV_GroupSurveyPackages" & _
				" ON AV_Surveys.SurveyId = AV_GroupSurveyPackages.SurveyId " & _
				" WHERE (((AV_GroupSurveyPackages.GroupId)=1 and AV_GroupSurveyPackages.UserId=0));"

		rsReader = MyQuery.GetReader(sql)
		If IsNothing(rsReader) = True Then
			m_strErrorMessage = "Cannot obtain the set of records. Try to obtain the surveys list"
			Return False
		End If

		' Used as a set keyed by the SurveyId value as the reader returns it. The ContainsKey test
		' keeps repeated join rows from raising a duplicate-key error.
		Dim groupSurveys As New Hashtable
		While rsReader.Read()
			If groupSurveys.ContainsKey(rsReader("SurveyId")) = False Then
				groupSurveys.Add(rsReader("SurveyId"), rsReader("SurveyId"))
			End If
		End While
		rsReader.Close()

		sql = "SELECT SurveyId FROM AV_Surveys"
		rsReader = MyQuery.GetReader(sql)
		If IsNothing(rsReader) = True Then
			m_strErrorMessage = "Cannot obtain the set of records. Try to obtain the surveys list"
			Return False
		End If

		While rsReader.Read()
			If groupSurveys.ContainsKey(rsReader("SurveyId")) = False Then
				' Only surveys missing from the first pass reach here; the 1 matches the GroupId
				' filter of the first query.
				SyvonixSurvey.SurveySettingsFactory.AddSurvey(CInt(rsReader("SurveyId")), 1)
			End If
		End While
		rsReader.Close()

		Return True
	End Function

	''' <summary>
	''' Loads every AV_Users row, then rewrites through User.Save() only those users whose Email
	''' property comes back empty. If decrypting the stored UserEmail column yields an empty string,
	''' the raw column values are copied unchanged. Otherwise all four columns are decrypted first.
	''' Returns nothing and sets no error message, so a failed read ends the sub silently.
	''' </summary>
	Private Sub EncryptUserInformations()
		Me.Trace("Encrypt the user informations")

		Dim userRows As New ArrayList()

		Dim MyQueryUpdate As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()

		Dim sql As String
		Dim rsSource As IDataReader
		' The schema comes from a separate Query instance and is passed to each DbObjectComposite
		' together with the key column UserId and the name column UserName.
		Dim dt As DataTable = MyQueryUpdate.GetSchemaTable("AV_Users")

		sql = "Select * from AV_Users"
		rsSource = MyQuery.GetReader(sql)
		If IsNothing(rsSource) = True Then
			Exit Sub
		End If

		' Rows are buffered in userRows, so the reader is closed before any user is saved.
		While rsSource.Read()
			userRows.Add(New SyvonixDAL.DbObjectComposite("AV_Users", "UserId", "UserName", dt, rsSource))
		End While
		rsSource.Close()

		Dim i As Integer = 0
		Dim userRow As SyvonixDAL.DbObjectComposite
		Dim u As SyvonixUsers.User
		Dim decryptedValue As String
		For i = 0 To userRows.Count - 1
			userRow = CType(userRows(i), SyvonixDAL.DbObjectComposite)
			u = New SyvonixUsers.User(userRow)
			' Users whose Email is already non-empty are skipped entirely.
			If u.Email = String.Empty Then
				decryptedValue = userRow("UserEmail").ValueAsString
				decryptedValue = DecryptUserInfo(decryptedValue)
				' An empty result selects the branch that copies the four raw column values as
				' they are stored; any other result selects the branch that decrypts all four
				' columns.
				If decryptedValue = String.Empty Then
					u.Name = userRow("UserName").ValueAsString
					u.Login = userRow("UserLogin").ValueAsString
					u.Password = userRow("UserPassword").ValueAsString
					u.Email = userRow("UserEmail").ValueAsString
				Else
					u.Name = DecryptUserInfo(userRow("UserName").ValueAsString)
					u.Login = DecryptUserInfo(userRow("UserLogin").ValueAsString)
					u.Password = DecryptUserInfo(userRow("UserPassword").ValueAsString)
					u.Email = DecryptUserInfo(userRow("UserEmail").ValueAsString)
				End If
				' Either a False return or a recorded exception is traced. The loop then continues
				' with the next user, and the re-encrypt trace line is written even after a failed
				' save.
				If u.Save() = False Or IsNothing(u.LastException) = False Then
					Me.Trace("Cannot save the user '" & u.Name & " (" & CStr(u.Id) & ")'" & vbNewLine & u.LastException.Message)
				End If
				Me.Trace("Re-encrypt the information of user '" & u.Name & " (" & CStr(u.Id) & ")'")
			End If
		Next
	End Sub

	''' <summary>
	''' Decrypts with DATABASE_ENCRYPT_KEY; the caller treats an empty return as the signal to keep
	''' the raw values.
	''' </summary>
	Private Function DecryptUserInfo(ByVal Value As String) As String
		Return csEncryptData.DecryptData(DATABASE_ENCRYPT_KEY, Value)
	End Function

	''' <summary>
	''' Merges translations language by language. Language ids are read from both databases, and the
	''' rows for language 2057 from the new database serve as the template. For each local language,
	''' the keys the local table already holds are collected. A language absent from the new
	''' database only gets template rows inserted for the keys it lacks. A language present there
	''' gets the new database's own rows, inserted or updated by key. Each language runs as its own
	''' transaction, so a failure stops the loop after earlier languages are committed.
	''' </summary>
	Private Function UpdateTranslation() As Boolean
		Me.Trace("Start to update translation")
		Dim ListOfNewTranslation As SyvonixCommon.HashList

		ListOfNewTranslation = Me.GetLanguages(SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixNewVistaDBConnectionString)))
		If IsNothing(ListOfNewTranslation) = True Then
			Return False
		End If

		' Keys are CStr(LanguageId) and values are True, as built by GetLanguages.
		Dim ListOfLanguages As SyvonixCommon.HashList = Me.GetLanguages(Me.MyQuery)

		Dim ListOfTranslation As SyvonixCommon.HashList

		ListOfTranslation = Me.GetTranslations(2057)
		If IsNothing(ListOfTranslation) = True Then
			Return False
		End If

		Dim i As Integer = 0
		For i = 0 To ListOfLanguages.Count - 1
			Dim Lg As SyvonixCommon.ILanguage = SyvonixCommon.LanguageFactory.GetLanguage(CInt(ListOfLanguages.GetKey(i)))
			Dim bUpdate As Boolean
			' heldKeys comes from the local database through MyQuery. If that reader is Nothing,
			' the set stays empty and every item is treated as new.
			Dim heldKeys As Hashtable = New Hashtable()
			Dim rsReader As IDataReader = Me.MyQuery.GetReader(String.Format(SQL_QUERY_GET_TRANSLATION, Lg.Id))
			If IsNothing(rsReader) = False Then
				While rsReader.Read()
					If heldKeys.ContainsKey(rsReader("TranslationKey")) = False Then
						heldKeys.Add(rsReader("TranslationKey"), True)
					End If
				End While
				rsReader.Close()
			End If

			'Case it's a new language! So, we insert the translation
			Dim QueryTransaction As New SyvonixDAL.QueryTransaction()
			' The id is converted with CStr because GetLanguages stores string keys. Example:
			' local language 5, unknown to the new database, receives a copy of each 2057 row
			' whose key it lacks, relabelled with LanguageId 5.
			If ListOfNewTranslation.ContainsKey(CStr(Lg.Id)) = False Then
				Dim j As Integer = 0
				Dim tiTranslationItem As TranslationItem
				For j = 0 To ListOfTranslation.Count - 1
					tiTranslationItem = CType(ListOfTranslation(j), TranslationItem)
					If (Not heldKeys.ContainsKey(tiTranslationItem.Key)) Then
						' This sets LanguageId on the shared template object, so each later
						' language overwrites it before building its own insert.
						tiTranslationItem.LanguageId = Lg.Id
						QueryTransaction.Add(tiTranslationItem.ToInsertQuery())
					End If
				Next
			Else
				Dim languageTranslations As SyvonixCommon.HashList = Me.GetTranslations(Lg.Id)
				If IsNothing(languageTranslations) = True Then
					' Returning here leaves the transactions of earlier languages already
					' executed.
					Return False
				End If
				Dim j As Integer = 0
				Dim tiTranslationItem As TranslationItem
				For j = 0 To languageTranslations.Count - 1
					tiTranslationItem = CType(languageTranslations(j), TranslationItem)
					If (Not heldKeys.ContainsKey(tiTranslationItem.Key)) Then
						QueryTransaction.Add(tiTranslationItem.ToInsertQuery())
					Else
						QueryTransaction.Add(tiTranslationItem.ToUpdateQuery())
					End If
				Next
			End If

			' Runs on the local database. When an exception is available, the error message
			' carries its stack trace.
			bUpdate = MyQuery.Execute(QueryTransaction)
			If (Not bUpdate) Then
                If IsNothing(MyQuery.LastException) = False Then
                    m_strErrorMessage = MyQuery.LastException.Message & vbNewLine & MyQuery.LastException.StackTrace
                Else
                    m_strErrorMessage = "Unknown error when try to execute the SQL transaction to update the translation"
                End If
                Me.Trace(m_strErrorMessage)
                Return False
            End If
        Next

		Return True
	End Function

	''' <summary>
	''' Works on whichever query engine is passed in, so the same code reads either database.
	''' Returns Nothing with m_strErrorMessage set when the reader fails. Otherwise it returns a
	''' HashList keyed by CStr(LanguageId), with repeated ids kept once.
	''' </summary>
	Private Function GetLanguages(ByVal QueryEngine As SyvonixDAL.Query) As SyvonixCommon.HashList
		Dim sql As String = "SELECT * FROM AV_Language"
		Dim rsReader As IDataReader = QueryEngine.GetReader(sql)
		If IsNothing(rsReader) = True Then
			m_strErrorMessage = "Cannot obtain the languages from database." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateTranslation()"
			Me.Trace(m_strErrorMessage)
			Return Nothing
		End If

		'Parse the language table
		Dim hl As New SyvonixCommon.HashList()
		While rsReader.Read()
			If hl.ContainsKey(CStr(rsReader("LanguageId"))) = False Then
				hl.Add(CStr(rsReader("LanguageId")), True)
			End If
		End While
		rsReader.Close()

		Return hl
	End Function

	''' <summary>
	''' Always reads from the new database, never from MyQuery. Items are keyed by
	''' TranslationItem.Key, and the first row seen for a key wins.
	''' </summary>
	Private Function GetTranslations(ByVal LanguageId As Integer) As SyvonixCommon.HashList
		Dim QueryEngine As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixNewVistaDBConnectionString))

		Dim sql As String = String.Format(SQL_QUERY_GET_TRANSLATION, LanguageId)
		Dim rsReader As IDataReader = QueryEngine.GetReader(sql)
		If IsNothing(rsReader) = True Then
			m_strErrorMessage = "Cannot obtain the translation from UpdSyvonixVista database." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateTranslation()"
			Me.Trace(m_strErrorMessage)
			Return Nothing
		End If

		'Parse the translation table
		Dim hl As SyvonixCommon.HashList = New SyvonixCommon.HashList()
		While rsReader.Read()
			Dim ti As New TranslationItem(rsReader)
			If hl.ContainsKey(ti.Key) = False Then
				hl.Add(ti.Key, ti)
			End If
		End While
		rsReader.Close()

		Return hl
	End Function

	''' <summary>
	''' Remaps placeholder ids -1 to 2057 and -2 to 1036 in six tables as one transaction, then does
	''' the same in file names and in LicenseAgreement.xml. The file steps run only after the
	''' transaction succeeds. Their failures are traced but never change the True result. Running
	''' the method again changes nothing once no -1 or -2 values remain.
	''' </summary>
	Private Function UpdateLanguages() As Boolean
		Dim qtLanguageId As New SyvonixDAL.QueryTransaction()

		'MAIN QUERY
		qtLanguageId.Add("UPDATE AV_Language set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_Language set LanguageId=1036 where LanguageId=-2")

		qtLanguageId.Add("UPDATE AV_EmailContent set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_EmailContent set LanguageId=1036 where LanguageId=-2")

		qtLanguageId.Add("UPDATE AV_ScriptKeyWords set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_ScriptKeyWords set LanguageId=1036 where LanguageId=-2")

		qtLanguageId.Add("UPDATE AV_Translation set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_Translation set LanguageId=1036 where LanguageId=-2")

		qtLanguageId.Add("UPDATE AV_PlugIn_Translation set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_PlugIn_Translation set LanguageId=1036 where LanguageId=-2")

		qtLanguageId.Add("UPDATE AV_Users set LanguageId=2057 where LanguageId=-1")
		qtLanguageId.Add("UPDATE AV_Users set LanguageId=1036 where LanguageId=-2")

		If (Not MyQuery.Execute(qtLanguageId)) Then
            If IsNothing(MyQuery.LastException) = False Then
                m_strErrorMessage = MyQuery.LastException.Message & vbNewLine & MyQuery.LastException.StackTrace
            Else
                m_strErrorMessage = "Unknown error during the LanguageId update"
            End If
            Me.Trace(m_strErrorMessage)
            Return False
        End If

		'Update filename of the example styles
		Dim strExampleStylePath As String = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixVistaRoot) & "Pages\Analyse\BuildTabStyle\ExampleStyle_{0}.xml"
		Dim strFilename As String

		If IO.File.Exists(String.Format(strExampleStylePath, "-1")) = True Then
			Dim strNewFilename As String
			Dim strOldFilename As String = String.Format(strExampleStylePath, "-1")
			strNewFilename = String.Format(strExampleStylePath, 2057)
			Try
				' File.Move throws if the target already exists; the catch then traces and leaves
				' the old file in place.
				IO.File.Move(strOldFilename, strNewFilename)
			Catch
				Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot rename the file " & strOldFilename)
			End Try
		End If
		If IO.File.Exists(String.Format(strExampleStylePath, "-2")) = True Then
			Dim strNewFilename As String
			Dim strOldFilename As String = String.Format(strExampleStylePath, "-2")
			strNewFilename = String.Format(strExampleStylePath, 1036)
			Try
				IO.File.Move(strOldFilename, strNewFilename)
			Catch
				Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot rename the file " & strOldFilename)
			End Try
		End If

		'Update Id of languages in the LicenseAgreement.xml
		strFilename = AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixVistaRoot) & "LicenseAgreement.xml"
		If IO.File.Exists(strFilename) = True Then
			Dim bChange As Boolean
			Dim i As Integer
			Dim xmld As New XmlDocument()
			xmld.Load(strFilename)

			bChange = False

			' Only direct children of the root element are examined, and nodes without an lg
			' attribute are skipped. The file is saved only if at least one value changed.
			For i = 0 To xmld.DocumentElement.ChildNodes.Count - 1
				Dim xmln As XmlNode = xmld.DocumentElement.ChildNodes(i)
				If IsNothing(xmln.Attributes("lg")) = False Then
					If xmln.Attributes("lg").Value = "-1" Then
						xmln.Attributes("lg").Value = "2057"
						bChange = True
					End If
					' This test runs after the first one, but a value just set to 2057 cannot
					' match -2, so each attribute changes at most once.
					If xmln.Attributes("lg").Value = "-2" Then
						xmln.Attributes("lg").Value = "1036"
						bChange = True
					End If
				End If
			Next

			If bChange = True Then
				xmld.Save(strFilename)
			End If
		End If

		Me.Trace("Id of languages updated!")
		Return True
	End Function

	''' <summary>
	''' Copies AV_ScriptKeyWords from the new database into the local one, reading rows in KeyWordId
	''' order. Each row becomes a literal INSERT statement. Text columns pass through FormatString
	''' and numeric columns are concatenated directly.
	''' </summary>
	Private Function UpdateScriptKeyWords() As Boolean
		Dim QueryUpdAV As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixNewVistaDBConnectionString))

		Dim strSqlQuery As String = "SELECT * FROM AV_ScriptKeyWords order by KeyWordId"
		Dim rsReader As IDataReader = QueryUpdAV.GetReader(strSqlQuery)
		If IsNothing(rsReader) = True Then
			Me.m_strErrorMessage = "Cannot obtain the set of records of AV_ScriptKeyWords." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateScriptKeyWords()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		' The reader over the new database is opened before this delete. If it cannot be read, the
		' local table is left untouched. The delete and the inserts run as one transaction.
		Dim Transaction As New SyvonixDAL.QueryTransaction()
		strSqlQuery = "DELETE FROM AV_ScriptKeyWords"
		Transaction.Add(strSqlQuery)

		Do While rsReader.Read()
			' Appending "" turns the field into a string before FormatString. Example: KeyWordId
			' 4, LanguageId 2057 and caption Sum build "... values (4,2057,'Sum',...".
			strSqlQuery = "Insert into AV_ScriptKeyWords (KeyWordId,LanguageId,KeyWordCaption,KeyWordInsertion,ToolTipTranslationKey,KeyWordType,KeyWordVersion) values (" & rsReader("KeyWordId") & "," & _
				rsReader("LanguageId") & ",'" & _
				SyvonixDAL.Query.FormatString(rsReader("KeyWordCaption") & "") & "'," & _
				"'" & SyvonixDAL.Query.FormatString(rsReader("KeyWordInsertion") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("ToolTipTranslationKey") & "") & "'," & _
				rsReader("KeyWordType") & "," & _
				rsReader("KeyWordVersion") & ")"
			Transaction.Add(strSqlQuery)
		Loop
		rsReader.Close()

		' A failed statement leaves the local keywords as they were.
		If Not Me.MyQuery.Execute(Transaction) Then
			Me.m_strErrorMessage = "Cannot update the records of AV_ScriptKeyWords." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateScriptKeyWords()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		Me.Trace("Keywords updated!")
		Return True
	End Function

	''' <summary>
	''' Copies AV_Calculations from the new database the same way. The Description, Type and Order
	''' names are bracketed in the column list, and the two flag columns go through FormatBoolean.
	''' </summary>
	Private Function UpdateCalculations() As Boolean
		Dim QueryUpdAV As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixNewVistaDBConnectionString))

		Dim strSqlQuery As String = "SELECT * FROM AV_Calculations"
		Dim rsReader As IDataReader = QueryUpdAV.GetReader(strSqlQuery)
		If IsNothing(rsReader) = True Then
			Me.m_strErrorMessage = "Cannot obtain the set of records of AV_Calculations." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateCalculations()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		' Every calculation row is replaced by the new database's rows, so local changes to
		' AV_Calculations are lost. The delete and the inserts run as one transaction.
		Dim Transaction As New SyvonixDAL.QueryTransaction()
		strSqlQuery = "DELETE FROM AV_Calculations"
		Transaction.Add(strSqlQuery)

		Do While rsReader.Read()
			' Description is converted with CStr, while TranslationKey uses the appended "" like
			' the other text columns in this file.
			strSqlQuery = "Insert into AV_Calculations (CalculationId,[Description],[Type],TotalInRow,TotalInCol,TranslationKey,[Order],isChecked,isNotMainCalc) values (" & rsReader("CalculationId") & _
				",'" & SyvonixDAL.Query.FormatString(CStr(rsReader("Description"))) & "'," & _
				rsReader("Type") & "," & _
				rsReader("TotalInRow") & "," & _
				rsReader("TotalInCol") & ",'" & _
				SyvonixDAL.Query.FormatString(rsReader("TranslationKey") & "") & "'," & _
				rsReader("Order") & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isChecked")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isNotMainCalc")) & ")"
			Transaction.Add(strSqlQuery)
		Loop
		rsReader.Close()

		If Not Me.MyQuery.Execute(Transaction) Then
			Me.m_strErrorMessage = "Cannot update the records of AV_Calculations." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateCalculations()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		Me.Trace("Calculations updated!")
		Return True
	End Function

	''' <summary>
	''' Replaces AV_Menus with the new database's rows, reading them in MenuOrder order. The delete
	''' and all inserts run as one transaction, so a failed statement leaves the local menus as they
	''' were. MenuOrder and ParentId are copied as stored, so parent references keep pointing at the
	''' same values.
	''' </summary>
	Private Function UpdateMenus() As Boolean
		Dim QueryUpdAV As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery(AppSettings(SyvonixCommon.AppSettings.eKey.SyvonixNewVistaDBConnectionString))

		Dim strSqlQuery As String = "SELECT * FROM AV_Menus order by MenuOrder"
		Dim rsReader As IDataReader = QueryUpdAV.GetReader(strSqlQuery)
		If IsNothing(rsReader) = True Then
			Me.m_strErrorMessage = "Cannot obtain the set of records of AV_Menus." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateMenus()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		Dim Transaction As New SyvonixDAL.QueryTransaction()
		strSqlQuery = "DELETE FROM AV_Menus"
		Transaction.Add(strSqlQuery)

		Do While rsReader.Read()
			' Seven columns go through FormatBoolean and the text columns through FormatString.
			' The numeric MenuOrder, ParentId and MenuType values are concatenated directly.
			strSqlQuery = "Insert into AV_Menus ([MenuOrder],[ParentId],[MenuType],[Name],TranslationKey,[Action],isChecked,isDisabled,Mnemonic,[ShortCut],[IconSrc],ToolTipTransKey,isInToolBar,isContainSubMenu,isAdminOnly,AsPlugIn,AddSeparatorAfter) values (" & rsReader("MenuOrder") & "," & _
				rsReader("ParentId") & "," & _
				rsReader("MenuType") & ",'" & _
				SyvonixDAL.Query.FormatString(rsReader("Name") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("TranslationKey") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("Action") & "") & "'," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isChecked")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isDisabled")) & ",'" & _
				SyvonixDAL.Query.FormatString(rsReader("Mnemonic") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("ShortCut") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("IconSrc") & "") & "','" & _
				SyvonixDAL.Query.FormatString(rsReader("ToolTipTransKey") & "") & "'," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isInToolBar")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isContainSubMenu")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("isAdminOnly")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("AsPlugIn")) & "," & _
				SyvonixDAL.Query.FormatBoolean(rsReader("AddSeparatorAfter")) & ")"
			Transaction.Add(strSqlQuery)
		Loop
		rsReader.Close()

		If Not Me.MyQuery.Execute(Transaction) Then
			Me.m_strErrorMessage = "Cannot update the records of AV_Menus." & vbNewLine & _
						"Source: SyvonixVista.csDatabase.UpdateMenus()"
			Me.Trace(m_strErrorMessage)
			Return False
		End If

		Me.Trace("Menus updated!")
		Return True
	End Function

End Class
