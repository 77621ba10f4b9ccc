' Stand-in for the SyvonixCommon part of SyvonixVistaCmn.dll: settings, paths, registry, files,
' archives, languages and the licence. Only the members that BelneZa calls are here.
Namespace SyvonixCommon

    ''' <summary>
    ''' The application settings, kept in AppSettings.xml beside the exe as
    ''' &lt;AppSettings&gt;&lt;add key="Name" value="Value" /&gt;...&lt;/AppSettings&gt;.
    ''' </summary>
    Public Class AppSettings
        Public Enum eKey
            SyvonixVistaDatabaseConnection
            SyvonixVistaReportDatabaseConnection
            UpdSyvonixVistaDatabaseConnection
            SyvonixNewVistaDBConnectionString
            iCodeConnectionString
            SyvonixPath
            SyvonixInstallPath
            SyvonixVistaRoot
            AppRootSurveyPath
            AppRootServerResourcesPath
            GlobalDir
            eResourcesPath
            WebSiteLocked
            WebSiteParameters
            XSSAllowedElements
            SessionEncryptionKey
            SessionsPort
            DefaultRemoteIP
            MailPickupDirectory
        End Enum

        Private Shared m_Instance As AppSettings
        Private ReadOnly m_Values As New Generic.Dictionary(Of eKey, String)

        Public Shared Function GetInstance() As AppSettings
            If m_Instance Is Nothing Then
                m_Instance = New AppSettings()
                m_Instance.Reload()
            End If
            Return m_Instance
        End Function

        Private Shared ReadOnly Property FilePath() As String
            Get
                Return Path.Combine(AppContext.ApplicationPath, "AppSettings.xml")
            End Get
        End Property

        Default Public Property Item(ByVal Name As eKey) As String
            Get
                If m_Values.ContainsKey(Name) Then Return m_Values(Name)
                Return String.Empty
            End Get
            Set(ByVal value As String)
                m_Values(Name) = value
            End Set
        End Property

        Public ReadOnly Property Key(ByVal Name As eKey) As String
            Get
                Return Item(Name)
            End Get
        End Property

        Public Sub Save()
            Dim Doc As New XmlDocument
            Doc.AppendChild(Doc.CreateElement("AppSettings"))
            For Each Name As eKey In [Enum].GetValues(GetType(eKey))
                Dim Node As XmlElement = Doc.CreateElement("add")
                Node.SetAttribute("key", Name.ToString())
                Node.SetAttribute("value", Item(Name))
                Doc.DocumentElement.AppendChild(Node)
            Next
            Doc.Save(FilePath)
        End Sub

        Public Sub Reload()
            m_Values.Clear()
            If Not File.Exists(FilePath) Then Return
            Dim Doc As New XmlDocument
            Doc.Load(FilePath)
            For Each Node As XmlElement In Doc.DocumentElement.SelectNodes("add")
                Dim Name As eKey
                If [Enum].TryParse(Node.GetAttribute("key"), Name) Then m_Values(Name) = Node.GetAttribute("value")
            Next
        End Sub
    End Class

    Public NotInheritable Class AppContext
        Private Sub New()
        End Sub

        ''' <summary>The folder of the exe, without a trailing separator.</summary>
        Public Shared ReadOnly Property ApplicationPath() As String
            Get
                Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
            End Get
        End Property

        Public Shared ReadOnly Property ApplicationVersion() As Version
            Get
                Return GetType(AppContext).Assembly.GetName().Version
            End Get
        End Property

        ''' <summary>Makes the survey the current one for SyvonixSurvey.</summary>
        Public Shared Sub OpenSurvey(ByVal SurveyId As Integer)
            SyvonixSurvey.Survey.Open(SurveyId)
        End Sub
    End Class

    Public NotInheritable Class Converter
        Private Sub New()
        End Sub

        Public Shared Function ToBoolean(ByVal Value As String) As Boolean
            Dim Number As Double
            If Double.TryParse(Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then Return Number <> 0
            Return String.Equals(Value, "True", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function GetXmlValue(ByVal DefaultValue As String, ByVal Attribute As XmlAttribute) As String
            If Attribute Is Nothing Then Return DefaultValue
            Return Attribute.Value
        End Function
    End Class

    ''' <summary>A list of values kept in the order they were added, each reached by key or index.</summary>
    Public Class HashList
        Private ReadOnly m_Items As New Specialized.OrderedDictionary()

        Public Sub Add(ByVal Key As String, ByVal Value As Object)
            m_Items.Add(Key, Value)
        End Sub

        Public Function ContainsKey(ByVal Key As String) As Boolean
            Return m_Items.Contains(Key)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function GetKey(ByVal Index As Integer) As String
            Dim Keys(m_Items.Count - 1) As Object
            m_Items.Keys.CopyTo(Keys, 0)
            Return CStr(Keys(Index))
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return m_Items(Index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Key As String) As Object
            Get
                Return m_Items(CObj(Key))
            End Get
        End Property

        ''' <summary>
        ''' Adds each ItemName child of the RootName element, keyed by its KeyAttribute, with its
        ''' ValueAttribute as the value. An empty text or another root adds nothing.
        ''' </summary>
        Public Sub FromXml(ByVal Xml As String, ByVal RootName As String, ByVal ItemName As String, ByVal KeyAttribute As String, ByVal ValueAttribute As String)
            If Xml = String.Empty Then Return
            Dim Doc As New XmlDocument
            Doc.LoadXml(Xml)
            If Doc.DocumentElement.Name <> RootName Then Return
            For Each Node As XmlElement In Doc.DocumentElement.SelectNodes(ItemName)
                If Not ContainsKey(Node.GetAttribute(KeyAttribute)) Then Add(Node.GetAttribute(KeyAttribute), Node.GetAttribute(ValueAttribute))
            Next
        End Sub
    End Class

    ''' <summary>Keys under HKEY_LOCAL_MACHINE.</summary>
    Public NotInheritable Class DbRegistry
        Private Sub New()
        End Sub

        Public Shared Function ReadKey(ByVal KeyPath As String, ByVal Name As String) As String
            Using RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyPath.TrimEnd("\"c))
                If RegKey Is Nothing Then Return String.Empty
                Return CStr(RegKey.GetValue(Name, String.Empty))
            End Using
        End Function

        Public Shared Sub RemoveKey(ByVal KeyPath As String)
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(KeyPath.TrimEnd("\"c), False)
        End Sub
    End Class

    Public NotInheritable Class FileIO
        Private Sub New()
        End Sub

        Public Shared Function EncodeFile(ByVal FilePath As String) As String
            Return Convert.ToBase64String(File.ReadAllBytes(FilePath))
        End Function

        Public Shared Sub DeleteDirectory(ByVal FolderPath As String)
            If Directory.Exists(FolderPath) Then Directory.Delete(FolderPath, True)
        End Sub
    End Class

    Public Class Zipper
        Public Property ZipPath() As String

        ''' <summary>Extracts every file of ZipPath into Folder, over the files already there.</summary>
        Public Sub UnZip(ByVal Folder As String)
            Using Archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(ZipPath)
                For Each Entry As Compression.ZipArchiveEntry In Archive.Entries
                    If Entry.Name = String.Empty Then Continue For
                    Dim Target As String = Path.Combine(Folder, Entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(Target))
                    Compression.ZipFileExtensions.ExtractToFile(Entry, Target, True)
                Next
            End Using
        End Sub
    End Class

    Public Enum eChartSource
        eVBora = 0
    End Enum

    Public Interface ILanguage
        ReadOnly Property Id() As Integer
    End Interface

    Public NotInheritable Class LanguageFactory
        Private Sub New()
        End Sub

        ''' <summary>The AV_Language row of the default database, or Nothing when it has none.</summary>
        Public Shared Function GetLanguage(ByVal LanguageId As Integer) As ILanguage
            Return SyvonixDAL.TableRow.Read("AV_Language", "LanguageId", "LanguageId", LanguageId)
        End Function
    End Class

    Public Enum eLicenceState
        STATE_UNKNOWN
        STATE_EXPIRED
        STATE_EXCEED
    End Enum

    Public Interface ILicense
        ReadOnly Property GetState() As eLicenceState
    End Interface

    ''' <summary>
    ''' There is no licence server here: the licence stand-in always refuses, with an unknown state.
    ''' </summary>
    Public NotInheritable Class LicenseFactory
        Private Sub New()
        End Sub

        Public Shared Function GetLicense() As ILicense
            Return New NoLicense()
        End Function

        Private Class NoLicense
            Implements ILicense

            Public ReadOnly Property GetState() As eLicenceState Implements ILicense.GetState
                Get
                    Return eLicenceState.STATE_UNKNOWN
                End Get
            End Property
        End Class
    End Class

    Public NotInheritable Class MachineInfo
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property GetName() As String
            Get
                Return Environment.MachineName
            End Get
        End Property
    End Class

    Public NotInheritable Class MathUsefull
        Private Sub New()
        End Sub

        Public Shared Function IsNumber(ByVal Value As String) As Boolean
            Dim Number As Double
            Return Double.TryParse(Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number)
        End Function
    End Class

End Namespace
