Imports SyvonixDAL, SyvonixCommon
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class Updater

#Region "Declarations"
    ''' <summary>
    ''' One AV_Translation row held in memory. UpdateTranslation reads these from a reader, may
    ''' change LanguageId, and then calls ToInsertQuery or ToUpdateQuery to add SQL text to a
    ''' QueryTransaction.
    ''' </summary>
    Private Structure TranslationItem
        Public Key As String
        Public Value As String
        Public GroupId As Integer
        Public Version As Integer
        Public LanguageId As Integer
        ''' <summary>
        ''' The reader must already be on a row. Each of the five columns is read by name with
        ''' CType, so a DBNull in any of them throws here rather than giving a default value.
        ''' </summary>
        Public Sub New(ByVal Reader As IDataReader)
            Me.Key = CType(Reader("TranslationKey"), String)
            Me.Value = CType(Reader("TranslationCaption"), String)
            Me.GroupId = CType(Reader("TranslationGroupId"), Integer)
            Me.LanguageId = CType(Reader("LanguageId"), Integer)
            Me.Version = CType(Reader("TranslationVersion"), Integer)
        End Sub
        ''' <summary>
        ''' Rewrites caption, group and version for the row with the same key and language, but only
        ''' where IsCustomized is 0. Rows that were customized keep their text. The key goes through
        ''' Query.FormatString before it is quoted into the WHERE clause, and LanguageId is written
        ''' as plain number text.
        ''' </summary>
        Public Function ToUpdateQuery() As String
            Dim Fields As IDbFieldCollection
            Dim WhereClause As String
            ' New values
            Fields = DbObjectFactory.GetDbFieldCollection()
            Fields.Add(DbObjectFactory.GetDbField("TranslationCaption", DbObjectFactory.eFieldType.eText, Me.Value))
            Fields.Add(DbObjectFactory.GetDbField("TranslationGroupId", DbObjectFactory.eFieldType.eNumber, Me.GroupId))
            Fields.Add(DbObjectFactory.GetDbField("TranslationVersion", DbObjectFactory.eFieldType.eNumber, Me.Version))
            'Update condition
            WhereClause = " WHERE TranslationKey='" & Query.FormatString(Me.Key) & "'" & _
                    " AND LanguageId=" & CType(Me.LanguageId, String) & _
                    " AND IsCustomized=0"
            Return Query.GetUpdateQuery("AV_Translation", Fields, WhereClause)
        End Function

        ''' <summary>
        ''' IsCustomized and PlugInId are always written as 0. A row inserted here therefore still
        ''' matches the IsCustomized=0 condition of a later ToUpdateQuery for the same key and
        ''' language.
        ''' </summary>
        Public Function ToInsertQuery() As String
            Dim Fields As IDbFieldCollection
            Fields = DbObjectFactory.GetDbFieldCollection()
            Fields.Add(DbObjectFactory.GetDbField("TranslationKey", DbObjectFactory.eFieldType.eText, Me.Key))
            Fields.Add(DbObjectFactory.GetDbField("TranslationCaption", DbObjectFactory.eFieldType.eText, Me.Value))
            Fields.Add(DbObjectFactory.GetDbField("TranslationGroupId", DbObjectFactory.eFieldType.eNumber, Me.GroupId))
            Fields.Add(DbObjectFactory.GetDbField("LanguageId", DbObjectFactory.eFieldType.eNumber, Me.LanguageId))
            Fields.Add(DbObjectFactory.GetDbField("IsCustomized", DbObjectFactory.eFieldType.eNumber, 0))
            Fields.Add(DbObjectFactory.GetDbField("PlugInId", DbObjectFactory.eFieldType.eNumber, 0))
            Fields.Add(DbObjectFactory.GetDbField("TranslationVersion", DbObjectFactory.eFieldType.eNumber, Me.Version))
            Return Query.GetInsertQuery("AV_Translation", Fields)
        End Function
    End Structure

    ''' <summary>
    ''' A column type that does not depend on the provider. GetFieldsType turns it into the type
    ''' name for Access or SQL Server, and callers join that name to a column name to get a
    ''' definition for AddFields or AddTable.
    ''' </summary>
    Private Enum eFieldsType
        eLong
        eDouble
        eBoolean
        eText
        eMemo
        eAutoIncrement
    End Enum
#End Region

#Region "Helpers and log"


#Region "Table and file helpers"
    ''' <summary>
    ''' Removes leftovers in three passes. First it deletes fixed folders under the resources path,
    ''' then every subfolder of TemporaryFiles, then a fixed list of web files.
    ''' Directory.GetDirectories is not wrapped in a Try, so the TemporaryFiles folder must exist or
    ''' the exception leaves this method.
    ''' </summary>
    Private Sub CleanDirectories()
        Dim ArrayOfTemporaryFilesFolders() As String
        Dim strResourcesPath As String
        Dim strWebPath As String
        Dim ArrayOfObsoleteFiles As ArrayList
        Dim i, j As Integer

        'Delete the obsolete directories
        strResourcesPath = Me.AppSettings.Key(AppSettings.eKey.eResourcesPath) & "\\UserResources\\"
        strWebPath = Me.AppSettings.Key(AppSettings.eKey.eResourcesPath) & "\"
        SyvonixCommon.FileIO.DeleteDirectory(strResourcesPath & "Calculations")
        SyvonixCommon.FileIO.DeleteDirectory(strResourcesPath & "Folders")
        SyvonixCommon.FileIO.DeleteDirectory(strResourcesPath & "Profiles")
        SyvonixCommon.FileIO.DeleteDirectory(strResourcesPath & "UsersList")
        SyvonixCommon.FileIO.DeleteDirectory(strResourcesPath & "Variables")
        SyvonixCommon.FileIO.DeleteDirectory(strWebPath & "\Pages\Wizard")

        Trace("Remove the older directories")
        'Delete the obsolete temporary files folders
        ArrayOfTemporaryFilesFolders = Directory.GetDirectories(strResourcesPath & "\\TemporaryFiles\\")
        For i = 0 To ArrayOfTemporaryFilesFolders.Length - 1
            SyvonixCommon.FileIO.DeleteDirectory(ArrayOfTemporaryFilesFolders(i))
        Next
        Trace("Clean the temporary files")

        'Delete the obsolete web files
        ArrayOfObsoleteFiles = New ArrayList
        ArrayOfObsoleteFiles.Add(strWebPath & "\Scripts\DynTable.js")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Styles\xlst\DynTable.xslt")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Styles\css\DynTable.css")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Scripts\fxFrame.js")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Styles\css\Result.css")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Pages\Analyse\Profile\ProfileIndex.aspx")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Pages\Report\PortViewer\PortviewerResult.aspx")
        ArrayOfObsoleteFiles.Add(strWebPath & "\Pages\Report\PortViewer\PortviewerExportation.aspx")
        ' A file is deleted only when File.Exists finds it. A failed delete is traced with its
        ' message and stack, and the loop goes on to the next file, so one locked file does not
        ' stop the rest.
        For j = 0 To ArrayOfObsoleteFiles.Count - 1
            If File.Exists(CType(ArrayOfObsoleteFiles(j), String)) Then
                Try
                    File.Delete(CType(ArrayOfObsoleteFiles(j), String))
                Catch ex As Exception
                    Trace(ex.Message & vbCrLf & ex.StackTrace)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each key is a current path and its value is the new path. A failed File.Move is traced with
    ''' the error prefix, which also copies it to the error log, and the loop continues. Hashtable
    ''' enumeration order is not defined, so the order of the renames is not defined either.
    ''' </summary>
    Private Sub RenameFiles(ByVal RenamedFiles As Hashtable)
        Dim key As Object
        For Each key In RenamedFiles.Keys
            Try
                File.Move(key.ToString, RenamedFiles(key).ToString)
            Catch ex As Exception
                Trace(PREFIX_ERROR_MESSAGE & "Cannot rename the file " & key.ToString & " to " & RenamedFiles(key).ToString & vbCrLf & ex.Message)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Add fields in a table
    ''' </summary>
    ''' <param name="TableName">The table name</param>
    ''' <param name="ArrayOfFields">Array of fields to add</param>
    ''' <param name="ArrayOfValues">Array of corresponding values</param>
    ''' <remarks></remarks>
    Private Sub AddFields(ByVal TableName As String, ByVal ArrayOfFields() As String, Optional ByVal ArrayOfValues() As String = Nothing)
        AddFields(Me.MyQuery, TableName, ArrayOfFields, ArrayOfValues)
    End Sub

    ''' <summary>
    ''' Add fields in a table
    ''' </summary>
    ''' <param name="Database"></param>
    ''' <param name="TableName">The table name</param>
    ''' <param name="ArrayOfFields">Array of fields to add</param>
    ''' <param name="ArrayOfValues">Array of corresponding values</param>
    ''' <remarks></remarks>
    Private Sub AddFields(ByRef Database As SyvonixDAL.Query, ByVal TableName As String, ByVal ArrayOfFields() As String, Optional ByVal ArrayOfValues() As String = Nothing)
        ' One flag per field, so the second pass can skip the value update for any column whose
        ' ALTER failed. ArrayOfValues is matched to ArrayOfFields by index, so it must be no
        ' longer than ArrayOfFields.
        Dim AddFailed(ArrayOfFields.Length - 1) As Boolean
        Dim i As Integer
        Dim strQuery As String
        For i = 0 To ArrayOfFields.Length - 1
            strQuery = String.Empty
            ' The two providers need different ALTER syntax: Access takes ADD COLUMN, SQL Server
            ' takes a plain ADD. Each field entry is a full definition, for example "Score " &
            ' GetFieldsType(eLong), which gives "ALTER TABLE T ADD COLUMN Score LONG;" on Access.
            Select Case MyQuery.Provider
                Case Query.eProvider.ACCESS
                    strQuery = "ALTER TABLE " & TableName & " ADD COLUMN " & ArrayOfFields(i) & ";"
                Case Query.eProvider.SQLServer
                    strQuery = "ALTER TABLE " & TableName & " ADD " & ArrayOfFields(i)
            End Select
            ' Only columns that were added are traced. A failed ALTER is just recorded in
            ' AddFailed.
            If Not Database.Execute(strQuery) Then
                AddFailed(i) = True
            Else
                Trace("Add field '" & ArrayOfFields(i) & "' in " & TableName)
                AddFailed(i) = False
            End If
        Next

        If Not IsNothing(ArrayOfValues) Then
            Dim strUpdateQuery As String
            For i = 0 To ArrayOfValues.Length - 1
                ' Each value is the text of a SET clause. For example, "Visible=0" becomes "Update
                ' T set Visible=0" and fills the new column in every existing row. An empty entry
                ' skips the update for that column.
                If Not AddFailed(i) And ArrayOfValues(i) <> String.Empty Then
                    strUpdateQuery = "Update " & TableName & " set " & ArrayOfValues(i)
                    Database.Execute(strUpdateQuery)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Drop fields
    ''' </summary>
    ''' <param name="TableName">The table name</param>
    ''' <param name="ArrayOfFields">Array of fields to drop</param>
    ''' <remarks></remarks>
    Private Sub DropFields(ByVal TableName As String, ByVal ArrayOfFields() As String)
        ' Drops columns one at a time with the same syntax for both providers. A failed drop is
        ' silent, and only successful drops are traced.
        Dim strDropQuery As String
        Dim i As Integer
        For i = 0 To ArrayOfFields.Length - 1
            strDropQuery = "ALTER TABLE " & TableName & " DROP COLUMN " & ArrayOfFields(i)
            If MyQuery.Execute(strDropQuery) Then
                Trace("Remove field '" & ArrayOfFields(i) & "' from " & TableName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Grows the array by one with ReDim Preserve and stores Value in the new last slot, returning
    ''' that index. Nothing becomes a one-element array at index 0, and a three-element array gets
    ''' the value at index 3. ByRef lets the caller see the resized array.
    ''' </summary>
    Private Function AddInArray(ByRef Array() As String, ByVal Value As String) As Integer
        Dim i As Integer
        If Not IsNothing(Array) Then
            i = Array.Length
        Else
            i = 0
        End If
        ReDim Preserve Array(i)
        Array(i) = Value
        Return i
    End Function

    ''' <summary>
    ''' Get the database type of a field
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldsType(ByVal FieldsType As eFieldsType, Optional ByVal Size As Integer = -1) As String
        ' Size matters only for eText, where -1 means the default of 50. For example, eText with
        ' Size 255 gives "nvarchar(255)" on SQL Server and "TEXT(255)" on Access. A provider other
        ' than these two falls through to the empty string at the end.
        Select Case FieldsType
            Case eFieldsType.eLong
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        Return "LONG"
                    Case Query.eProvider.SQLServer
                        Return "int"
                End Select
            Case eFieldsType.eDouble
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        Return "DOUBLE"
                    Case Query.eProvider.SQLServer
                        Return "float" 'float -> Vista does not use double currently
                End Select
            Case eFieldsType.eBoolean
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        Return "YESNO"
                    Case Query.eProvider.SQLServer
                        Return "bit"
                End Select
            Case eFieldsType.eText
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        If Size = -1 Then
                            Return "TEXT(50)"
                        Else
                            ' The template holds a single "50", so Replace swaps in exactly the
                            ' requested size.
                            Return "TEXT(50)".Replace("50", CType(Size, String))
                        End If
                    Case Query.eProvider.SQLServer
                        If Size = -1 Then
                            Return "nvarchar(50)"
                        Else
                            Return "nvarchar(50)".Replace("50", CType(Size, String))
                        End If
                End Select
            Case eFieldsType.eMemo
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        Return "MEMO"
                    Case Query.eProvider.SQLServer
                        Return "ntext"
                End Select
            Case eFieldsType.eAutoIncrement
                Select Case MyQuery.Provider
                    Case Query.eProvider.ACCESS
                        Return "AUTOINCREMENT"
                    Case Query.eProvider.SQLServer
                        ' On SQL Server the identity text already includes the int type and NOT
                        ' NULL, and it numbers from 1 in steps of 1. It is used as the whole type
                        ' part of a column definition.
                        Return "INT NOT NULL IDENTITY (1,1)"
                End Select
            Case Else
                Return String.Empty
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Add a table
    ''' </summary>
    ''' <param name="TableName">The table name</param>
    ''' <param name="ArrayOfFields">Array of fields to add</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddTable(ByVal TableName As String, ByVal ArrayOfFields() As String) As Boolean
        Return AddTable(Me.MyQuery, TableName, ArrayOfFields)
    End Function

    ''' <summary>
    ''' Add a table
    ''' </summary>
    ''' <param name="Database"></param>
    ''' <param name="TableName">The table name</param>
    ''' <param name="ArrayOfFields">Array of fields to add</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddTable(ByRef Database As SyvonixDAL.Query, ByVal TableName As String, ByVal ArrayOfFields() As String) As Boolean
        ' Joins the column definitions with ", " and runs a single CREATE TABLE. For example, {"Id
        ' INT NOT NULL IDENTITY (1,1)", "Name nvarchar(50)"} gives "CREATE TABLE T (Id INT NOT
        ' NULL IDENTITY (1,1), Name nvarchar(50))". The result is whatever Execute returns, and
        ' only a success is traced.
        Dim strAllFields As String = "" 'String containing the fields and their type.
        Dim i As Integer 'Temp for the loop
        Dim strQuery As String 'String containing the query

        'Build the string containing the fields and their type
        For i = 0 To ArrayOfFields.Length - 1

            If strAllFields <> "" Then
                strAllFields = strAllFields & ", "
            End If
            strAllFields = strAllFields & ArrayOfFields(i)
        Next


        'Build the query
        strQuery = "CREATE TABLE " & TableName & " (" & strAllFields & ")"

        If Database.Execute(strQuery) Then
            Trace("Add table " & TableName)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Remove a table.
    ''' </summary>
    ''' <param name="TableName">The table name</param>
    ''' <remarks></remarks>
    Private Sub DropTable(ByVal TableName As String)
        ' The brackets around the table name let names with spaces or reserved words work on both
        ' Access and SQL Server. A failed drop is not traced.
        Dim strSQLRequest As String ' Used to hold the SQL request

        'Build the SQL request to DROP the table
        strSQLRequest = "DROP TABLE [" & TableName & "]"

        'Execute the request
        If MyQuery.Execute(strSQLRequest) Then
            Trace("Remove table " & TableName)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Every message goes to the console and the main log. A message that contains the error or
    ''' warning prefix is also written to the error log, preceded by the last item message when the
    ''' trace just before it was an item message. The error log therefore shows which item a failure
    ''' belongs to.
    ''' </summary>
    Public Sub Trace(ByVal Message As String)
        Console.WriteLine(Message)
        If Message.IndexOf(PREFIX_ERROR_MESSAGE) > -1 Or Message.IndexOf(PREFIX_WARNING_MESSAGE) > -1 Then
            If m_strLastTraceItem <> String.Empty Then
                Me.m_MyErrorLog.WriteLine(m_strLastTraceItem)
            End If
            Me.m_MyErrorLog.WriteLine(Message)
        End If
        ' Any message without the item prefix clears the remembered item. Only an item traced
        ' immediately before an error is copied into the error log.
        If Message.IndexOf(PREFIX_ITEM_MESSAGE) > -1 Then
            m_strLastTraceItem = Message
        Else
            m_strLastTraceItem = String.Empty
        End If
        Me.MyLogFile.WriteLine(Message)
    End Sub
    ''' <summary>
    ''' Closes both log writers. Trace writes to them, so no Trace call may follow; Main calls this
    ''' last, after Execute and its final error trace.
    ''' </summary>
    Public Sub ReleaseLogFile()
        Me.MyLogFile.Close()
        Me.m_MyErrorLog.Close()
    End Sub

#End Region

    ''' <summary>
    ''' The key and IV are shared fields filled by InitKey. EncryptData and DecryptData each call
    ''' InitKey first, so every operation uses the values from the InitKey call it made just before.
    ''' </summary>
    Private Class csEncryptData

        'Private vars
        Private Shared mbytKey(7) As Byte
        Private Shared mbytIV(7) As Byte

        'Constant
        Private Const MAX_DATALENGTH As Long = 92160
        ''' <summary>
        ''' The number of bytes read from the CryptoStream on each pass of the encrypt loop.
        ''' </summary>
        Private Const OUTPUTLENGTH As Long = 1024
        ''' <summary>
        ''' EncryptData puts this token in place of each '+' in the Base64 output, and DecryptData
        ''' puts the '+' back before decoding.
        ''' </summary>
        Private Const REPLACEPLUS As String = "#~#"

        ''' <summary>
        ''' Holds the last failure message. The public functions set it whenever they return an
        ''' empty string.
        ''' </summary>
        Private Shared m_strError As String = ""

        'Private functions
        Private Shared Function InitKey(ByVal Key As String) As Boolean
            ' Hashes the ASCII bytes of the key with SHA1, which gives 20 bytes. Bytes 0–7 become
            ' the DES key, bytes 8–15 the IV, and 16–19 are not used. Any exception, such as one
            ' from a Nothing key, makes it return False.
            Dim objSHA1 As SHA1CryptoServiceProvider
            Dim bytHashedKey() As Byte
            Dim intIndex As Integer
            Dim bytBuffer() As Byte
            Dim objEncoding As System.Text.ASCIIEncoding

            Try
                ' Get a SHA1 hash of the key
                ReDim bytBuffer(Key.Length() - 1)

                'create the encoding capability with ASCII
                objEncoding = New System.Text.ASCIIEncoding

                ' Load the key into the buffer
                objEncoding.GetBytes(Key, 0, Key.Length, bytBuffer, 0)

                ' Load the SHA1 hash provider
                objSHA1 = New SHA1CryptoServiceProvider

                ' Get the hash
                bytHashedKey = objSHA1.ComputeHash(bytBuffer)

                ' Put in the key
                For intIndex = 0 To 7
                    mbytKey(intIndex) = bytHashedKey(intIndex)
                Next

                ' Put in the initialization vector
                For intIndex = 8 To 15
                    mbytIV(intIndex - 8) = bytHashedKey(intIndex)
                Next

                Return True

            Catch objException As Exception

                Return False

            End Try

        End Function
        ''' <summary>
        ''' Prefixes the text with its length as five zero-padded digits, encodes it as UTF-8,
        ''' encrypts it with DES in the default CBC/PKCS7 mode, then Base64-encodes it and swaps out
        ''' '+'. For example, "abc" becomes "00003abc", which is 8 bytes; padding adds a full block,
        ''' giving 16 bytes and 24 Base64 characters.
        ''' </summary>
        Public Shared Function EncryptData(ByVal Key As String, ByVal Data As String) As String
            Dim objEncrypt As CryptoStream
            Dim objDES As DESCryptoServiceProvider
            Dim objDESTransform As ICryptoTransform
            Dim objCryptStream As MemoryStream
            Dim objBaseStream As MemoryStream
            Dim bytBuffer() As Byte
            Dim bytClear() As Byte
            Dim lngReadBytes As Integer

            If Data.Length() > MAX_DATALENGTH Then
                m_strError = "ERROR: Data over. Should be less than 90Ko."
                Return ""
            End If

            If InitKey(Key) = False Then
                m_strError = "ERROR: Cannot generate the crypted key."
                Return ""
            End If

            'add Datas length in string
            Data = String.Format("{0,5:00000}", Data.Length) & Data

            'reserve space for encoded members
            ReDim bytClear(System.Text.Encoding.UTF8.GetByteCount(Data) - 1)

            Dim objEncoding As System.Text.UTF8Encoding

            'create the encoding capability with UTF-8, which gives ASCII text the same bytes
            objEncoding = New System.Text.UTF8Encoding

            ' Load the data into the buffer
            objEncoding.GetBytes(Data, 0, Data.Length, bytClear, 0)

            ' Setup the objects
            objDES = New DESCryptoServiceProvider

            objDESTransform = objDES.CreateEncryptor(mbytKey, mbytIV)

            ' Encrypt the data
            objBaseStream = New MemoryStream(bytClear)

            ' In read mode the CryptoStream pulls plaintext from objBaseStream and hands back
            ' ciphertext. The loop ends when Read returns 0, after the padded final block has been
            ' produced.
            objEncrypt = New CryptoStream(objBaseStream, objDESTransform, CryptoStreamMode.Read)

            objCryptStream = New MemoryStream

            ReDim bytBuffer(OUTPUTLENGTH - 1)

            Do
                lngReadBytes = objEncrypt.Read(bytBuffer, 0, OUTPUTLENGTH)

                If lngReadBytes Then objCryptStream.Write(bytBuffer, 0, lngReadBytes)

            Loop While lngReadBytes > 0

            ' Empty output returns an empty string, the same value as a failure.
            If objCryptStream.Length = 0 Then Return ""


            ' GetBuffer returns the stream's whole internal array, which can be longer than the
            ' data written, so Length limits the Base64 conversion to the real ciphertext.
            Data = System.Convert.ToBase64String(objCryptStream.GetBuffer(), 0, CType(objCryptStream.Length, Integer))


            'transform "+" sign
            Data = Data.Replace("+", REPLACEPLUS)

            Return Data

        End Function


        ''' <summary>
        ''' Reverses EncryptData: restores '+', derives the same key and IV, decodes the Base64, and
        ''' writes the bytes through a write-mode CryptoStream into objCryptStream. Bad Base64, a
        ''' wrong key or corrupted data each return an empty string and set m_strError.
        ''' </summary>
        Public Shared Function DecryptData(ByVal Key As String, ByVal Data As String) As String
            Dim objDecrypt As CryptoStream
            Dim objDES As DESCryptoServiceProvider
            Dim objDESTransform As ICryptoTransform
            Dim objCryptStream As MemoryStream
            Dim bytDecrypted() As Byte
            Dim lngBytesProcessed As Long
            Dim lngInputLength As Long
            Dim lngBytesToProcess As Long
            Dim lngLen As Integer
            Dim strTemp As String

            'transform "+" sign
            Data = Data.Replace(REPLACEPLUS, "+")

            If InitKey(Key) = False Then
                m_strError = "ERROR: Cannot generate the crypted key."
                Return ""
            End If

            ' Setup the encryption objects
            objDES = New DESCryptoServiceProvider

            objDESTransform = objDES.CreateDecryptor(mbytKey, mbytIV)

            objCryptStream = New MemoryStream

            objDecrypt = New CryptoStream(objCryptStream, objDESTransform, CryptoStreamMode.Write)

            Try
                bytDecrypted = System.Convert.FromBase64CharArray(Data.ToCharArray, 0, Data.Length)
            Catch objException As Exception
                m_strError = "ERROR: The input datas are not in base 64."
                Return ""
            End Try

            lngBytesProcessed = 0

            lngBytesToProcess = 0

            lngInputLength = Data.Length()

            'retrive datas
            Try
                While lngInputLength > lngBytesProcessed

                    objDecrypt.Write(bytDecrypted, 0, bytDecrypted.Length)

                    lngBytesToProcess = bytDecrypted.Length / objDES.BlockSize * objDES.BlockSize

                    lngBytesProcessed = lngBytesToProcess + lngBytesProcessed

                End While
                Dim objEncoding As System.Text.UTF8Encoding

                'create the encoding capability with UTF-8
                objEncoding = New System.Text.UTF8Encoding
                ' Only the first five characters are read as the length, and exactly that many
                ' characters after them are returned. Any bytes after the original text are
                ' dropped. For example, "00003abc..." yields "abc".
                strTemp = objEncoding.GetString(objCryptStream.GetBuffer(), 0, CInt(objCryptStream.Length))

                ' A prefix that is not numeric makes CInt throw, and the Catch below reports it as
                ' a wrong key or corrupted data.
                lngLen = CInt(strTemp.Substring(0, 5))

                strTemp = strTemp.Substring(5, lngLen)

            Catch objException As Exception
                m_strError = "ERROR: Cannot uncrypt. Non-conform key or corrupted data."
                Return ""
            End Try

            Return strTemp

        End Function

    End Class

End Class
