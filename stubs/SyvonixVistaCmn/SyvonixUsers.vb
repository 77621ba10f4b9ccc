' Stand-in for the SyvonixUsers part of SyvonixVistaCmn.dll: the users and the rights of the
' default database. User details are stored encrypted with the database key and the cipher of
' BelneZa.Updater.csEncryptData, so that each side reads what the other wrote. A right's
' structure is stored as XML in AV_Rights.Definition:
'   <Right><Analyse Visible="True" Level="0" MaxUnits="0"><Item Name="Settings" ...>...</Item>
'   </Analyse><Authentication .../><Administration .../></Right>
Imports System.Security.Cryptography

Namespace SyvonixUsers

    Public Class User
        Private Const DATABASE_ENCRYPT_KEY As String = "<DATABASE_ENCRYPT_KEY>"
        Private ReadOnly m_Id As Integer
        Private m_LastException As Exception

        Public Sub New(ByVal Composite As SyvonixDAL.DbObjectComposite)
            m_Id = CInt(Composite("UserId").Value)
            Name = Decrypt(Composite("UserName").ValueAsString)
            Login = Decrypt(Composite("UserLogin").ValueAsString)
            Password = Decrypt(Composite("UserPassword").ValueAsString)
            Email = Decrypt(Composite("UserEmail").ValueAsString)
        End Sub

        Public ReadOnly Property Id() As Integer
            Get
                Return m_Id
            End Get
        End Property

        Public Property Name() As String
        Public Property Login() As String
        Public Property Password() As String
        Public Property Email() As String

        Public ReadOnly Property LastException() As Exception
            Get
                Return m_LastException
            End Get
        End Property

        ''' <summary>Writes the four details back, encrypted, to the user's row.</summary>
        Public Function Save() As Boolean
            Dim MyQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()
            Dim Result As Boolean = MyQuery.Execute("UPDATE AV_Users SET UserName=@p0, UserLogin=@p1, UserPassword=@p2, UserEmail=@p3 WHERE UserId=@p4",
                                                    Encrypt(Name), Encrypt(Login), Encrypt(Password), Encrypt(Email), m_Id)
            m_LastException = MyQuery.LastException
            Return Result
        End Function

        Private Shared Function CreateCipher() As DESCryptoServiceProvider
            Dim Hash() As Byte
            Using Sha As New SHA1CryptoServiceProvider()
                Hash = Sha.ComputeHash(Text.Encoding.ASCII.GetBytes(DATABASE_ENCRYPT_KEY))
            End Using
            Dim Cipher As New DESCryptoServiceProvider()
            Cipher.Key = Hash.Take(8).ToArray()
            Cipher.IV = Hash.Skip(8).Take(8).ToArray()
            Return Cipher
        End Function

        ''' <summary>The value after its length in five digits, encrypted, in Base64 with "+" as "#~#".</summary>
        Private Shared Function Encrypt(ByVal Value As String) As String
            Dim Clear() As Byte = Text.Encoding.UTF8.GetBytes(Value.Length.ToString("00000") & Value)
            Using Cipher As DESCryptoServiceProvider = CreateCipher()
                Return Convert.ToBase64String(Cipher.CreateEncryptor().TransformFinalBlock(Clear, 0, Clear.Length)).Replace("+", "#~#")
            End Using
        End Function

        ''' <summary>The decrypted value, or "" when the value does not decrypt.</summary>
        Private Shared Function Decrypt(ByVal Value As String) As String
            Try
                Dim Data() As Byte = Convert.FromBase64String(Value.Replace("#~#", "+"))
                Using Cipher As DESCryptoServiceProvider = CreateCipher()
                    Dim Clear As String = Text.Encoding.UTF8.GetString(Cipher.CreateDecryptor().TransformFinalBlock(Data, 0, Data.Length))
                    Return Clear.Substring(5, CInt(Clear.Substring(0, 5)))
                End Using
            Catch
                Return String.Empty
            End Try
        End Function
    End Class

    ''' <summary>An item of a right: whether it is shown, its level, its maximum and its sub-items.</summary>
    Public Class RightItem
        Private ReadOnly m_Name As String
        Private ReadOnly m_Items As New Specialized.OrderedDictionary()

        Public Sub New(ByVal Name As String)
            m_Name = Name
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public Property Visible() As Boolean
        Public Property Level() As Right.eLevel
        Public Property MaxUnits() As Integer

        ''' <summary>The sub-item of that name, added when it is not there yet.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As RightItem
            Get
                If Not Contains(Name) Then Add(New RightItem(Name))
                Return CType(m_Items(Name), RightItem)
            End Get
        End Property

        Public Function Contains(ByVal Name As String) As Boolean
            Return m_Items.Contains(Name)
        End Function

        Public Sub Add(ByVal Item As RightItem)
            m_Items(Item.Name) = Item
        End Sub

        Friend Function ToXml(ByVal Doc As XmlDocument, ByVal TagName As String) As XmlElement
            Dim Node As XmlElement = Doc.CreateElement(TagName)
            If TagName = "Item" Then Node.SetAttribute("Name", m_Name)
            Node.SetAttribute("Visible", Visible.ToString())
            Node.SetAttribute("Level", CInt(Level).ToString())
            Node.SetAttribute("MaxUnits", MaxUnits.ToString())
            For Each Child As RightItem In m_Items.Values
                Node.AppendChild(Child.ToXml(Doc, "Item"))
            Next
            Return Node
        End Function

        Friend Shared Function FromXml(ByVal Node As XmlElement, ByVal Name As String) As RightItem
            Dim Result As New RightItem(Name)
            If Node Is Nothing Then Return Result
            Result.Visible = CBool(Node.GetAttribute("Visible"))
            Result.Level = CType(CInt(Node.GetAttribute("Level")), Right.eLevel)
            Result.MaxUnits = CInt(Node.GetAttribute("MaxUnits"))
            For Each Child As XmlElement In Node.SelectNodes("Item")
                Result.Add(FromXml(Child, Child.GetAttribute("Name")))
            Next
            Return Result
        End Function
    End Class

    Public Class Right
        Public Enum eLevel
            CHARACTER = 1
        End Enum

        Private m_Id As Integer
        Private m_Name As String
        Private m_Analyse, m_Authentication, m_Administration As RightItem
        Private m_LastException As Exception

        Public Sub New(ByVal Composite As SyvonixDAL.DbObjectComposite)
            Load(CInt(Composite("RightId").Value), Composite("RightName").ValueAsString, Composite("Definition").ValueAsString)
        End Sub

        ''' <summary>The right of that id in the default database.</summary>
        Public Sub New(ByVal RightId As Integer)
            Dim Reader As IDataReader = SyvonixDAL.QueryFactory.GetQuery().GetReader("SELECT RightName, Definition FROM AV_Rights WHERE RightId=@p0", RightId)
            If Reader IsNot Nothing AndAlso Reader.Read() Then
                Load(RightId, Reader("RightName") & "", Reader("Definition") & "")
            Else
                Load(RightId, String.Empty, String.Empty)
            End If
            If Reader IsNot Nothing Then Reader.Close()
        End Sub

        Private Sub Load(ByVal Id As Integer, ByVal Name As String, ByVal Definition As String)
            m_Id = Id
            m_Name = Name
            Dim Doc As New XmlDocument
            If Definition <> String.Empty Then Doc.LoadXml(Definition) Else Doc.AppendChild(Doc.CreateElement("Right"))
            m_Analyse = RightItem.FromXml(CType(Doc.DocumentElement.SelectSingleNode("Analyse"), XmlElement), "Analyse")
            m_Authentication = RightItem.FromXml(CType(Doc.DocumentElement.SelectSingleNode("Authentication"), XmlElement), "Authentication")
            m_Administration = RightItem.FromXml(CType(Doc.DocumentElement.SelectSingleNode("Administration"), XmlElement), "Administration")
        End Sub

        Public ReadOnly Property Id() As Integer
            Get
                Return m_Id
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Analyse() As RightItem
            Get
                Return m_Analyse
            End Get
        End Property

        Public ReadOnly Property Authentication() As RightItem
            Get
                Return m_Authentication
            End Get
        End Property

        Public ReadOnly Property Administration() As RightItem
            Get
                Return m_Administration
            End Get
        End Property

        Public ReadOnly Property LastException() As Exception
            Get
                Return m_LastException
            End Get
        End Property

        ''' <summary>Writes the structure as XML into the right's Definition.</summary>
        Public Function Save() As Boolean
            Dim Doc As New XmlDocument
            Doc.AppendChild(Doc.CreateElement("Right"))
            Doc.DocumentElement.AppendChild(m_Analyse.ToXml(Doc, "Analyse"))
            Doc.DocumentElement.AppendChild(m_Authentication.ToXml(Doc, "Authentication"))
            Doc.DocumentElement.AppendChild(m_Administration.ToXml(Doc, "Administration"))
            Dim MyQuery As SyvonixDAL.Query = SyvonixDAL.QueryFactory.GetQuery()
            Dim Result As Boolean = MyQuery.Execute("UPDATE AV_Rights SET Definition=@p0 WHERE RightId=@p1", Doc.OuterXml, m_Id)
            m_LastException = MyQuery.LastException
            Return Result
        End Function
    End Class

End Namespace
