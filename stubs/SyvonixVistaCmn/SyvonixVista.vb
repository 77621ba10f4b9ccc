' Stand-in for the SyvonixVista part of SyvonixVistaCmn.dll: the trace log of the web
' application and a folder helper.
'
' The trace log of a day is <AppRootServerResourcesPath>Logs\<yyyyMMdd>_TraceLog.xml:
'   <TraceLog><Entry Date="..." Type="sys_Info" Title="..." Source="...">message</Entry>...</TraceLog>
' An older trace log holds the same entries as attributes:
'   <Log><Trace date="..." type="..." title="..." source="..." message="..." />...</Log>
Namespace SyvonixVista

    Public NotInheritable Class csLog
        Private Sub New()
        End Sub

        Public Enum eType
            sys_Info
        End Enum

        Private Const ROOT As String = "TraceLog"

        ''' <summary>Appends an entry to the trace log of the day.</summary>
        Public Shared Sub Trace(ByVal Type As eType, ByVal Title As String, ByVal Message As String, ByVal Source As String)
            Dim Folder As String = SyvonixCommon.AppSettings.GetInstance()(SyvonixCommon.AppSettings.eKey.AppRootServerResourcesPath) & "Logs\"
            mdUsefull.CreateFolder(Folder)
            Dim FilePath As String = Folder & Date.Now.ToString("yyyyMMdd") & "_TraceLog.xml"
            Dim Doc As New XmlDocument
            If File.Exists(FilePath) Then Doc.Load(FilePath) Else Doc.AppendChild(Doc.CreateElement(ROOT))
            AddEntry(Doc, Date.Now.ToString("s"), Type.ToString(), Title, Source, Message)
            Doc.Save(FilePath)
        End Sub

        ''' <summary>Rewrites an older trace log in the layout that Trace writes.</summary>
        Public Shared Sub UpdateFile(ByVal FilePath As String)
            Dim OldDoc As New XmlDocument
            OldDoc.Load(FilePath)
            If OldDoc.DocumentElement.Name = ROOT Then Return
            Dim Doc As New XmlDocument
            Doc.AppendChild(Doc.CreateElement(ROOT))
            For Each Node As XmlElement In OldDoc.DocumentElement.SelectNodes("Trace")
                AddEntry(Doc, Node.GetAttribute("date"), Node.GetAttribute("type"), Node.GetAttribute("title"), Node.GetAttribute("source"), Node.GetAttribute("message"))
            Next
            Doc.Save(FilePath)
        End Sub

        Private Shared Sub AddEntry(ByVal Doc As XmlDocument, ByVal EntryDate As String, ByVal Type As String, ByVal Title As String, ByVal Source As String, ByVal Message As String)
            Dim Entry As XmlElement = Doc.CreateElement("Entry")
            Entry.SetAttribute("Date", EntryDate)
            Entry.SetAttribute("Type", Type)
            Entry.SetAttribute("Title", Title)
            Entry.SetAttribute("Source", Source)
            Entry.InnerText = Message
            Doc.DocumentElement.AppendChild(Entry)
        End Sub
    End Class

    Public NotInheritable Class mdUsefull
        Private Sub New()
        End Sub

        Public Shared Sub CreateFolder(ByVal FolderPath As String)
            Directory.CreateDirectory(FolderPath)
        End Sub
    End Class

End Namespace
