Imports System.Reflection

''' <summary>The encryption of the users' details and the migration of the rights.</summary>
Public Class UsersAndRightsTests

    ''' <summary>Encrypts or decrypts with the program's own key and cipher (Updater.csEncryptData).</summary>
    Private Shared Function Cipher(ByVal Method As String, ByVal Value As String) As String
        ' The key is read by reflection from a private shared field, so renaming that field breaks
        ' these tests only when they run, not when they compile.
        Dim Key As String = CStr(GetType(BelneZa.Updater).GetField("DATABASE_ENCRYPT_KEY", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
        ' The method is looked up by name on the private nested type and invoked with no target,
        ' so it must be Shared and take the key followed by the value.
        Return CStr(GetType(BelneZa.Updater).GetNestedType("csEncryptData", BindingFlags.NonPublic).GetMethod(Method).Invoke(Nothing, {Key, Value}))
    End Function

    Private Shared Function Decrypt(ByVal Value As String) As String
        ' Used with AddressOf to decrypt each '|'-separated field of a row.
        Return Cipher("DecryptData", Value)
    End Function

    <Fact>
    Public Sub PlainUsersAreEncryptedAndEncryptedOnesLeft()
        Using Site As New TestSite()
            ' Users 1, 2 and 4 are stored in plain text. Bob's password holds an escaped quote and
            ' an accented letter, and Dave has no email. Carol's fields are passed as @p0 to @p3,
            ' already encrypted with the program's own cipher, and include braces and a non-ASCII
            ' letter.
            Site.Execute("SyvonixVista.mdb", "INSERT INTO AV_Users (UserId, UserName, UserLogin, UserPassword, UserEmail, LanguageId, isDeleted) VALUES
                (1, 'Alice', 'alice', 'secret', 'alice@example.com', 2057, 0), (2, 'Bob', 'bob', 'p''wé', 'bob@example.com', 2057, 0), (4, 'Dave', 'dave', 'pw', NULL, 2057, 0),
                (3, @p0, @p1, @p2, @p3, -1, 0)", Cipher("EncryptData", "Carol {Zoë}"), Cipher("EncryptData", "carol"), Cipher("EncryptData", "c+3"), Cipher("EncryptData", "carol@example.com"))
            Dim Carol As List(Of String) = Site.Rows("SyvonixVista.mdb", "SELECT UserName, UserLogin, UserPassword, UserEmail FROM AV_Users WHERE UserId=3")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Dim Users As List(Of String) = Site.Rows("SyvonixVista.mdb", "SELECT UserName, UserLogin, UserPassword, UserEmail FROM AV_Users ORDER BY UserId")
            Assert.Equal({"Alice|alice|secret|alice@example.com", "Bob|bob|p'wé|bob@example.com", "Carol {Zoë}|carol|c+3|carol@example.com", "Dave|dave|pw|"},
                         Users.Select(Function(Row) String.Join("|", Row.Split("|"c).Select(AddressOf Decrypt))))
            ' Alice's email must no longer be stored as plain text.
            Assert.DoesNotContain("alice@example.com", Users(0))
            Assert.Equal(Carol, Site.Rows("SyvonixVista.mdb", "SELECT UserName, UserLogin, UserPassword, UserEmail FROM AV_Users WHERE UserId=3"))
            Assert.Contains("Re-encrypt the information of user 'Alice (1)'", TestSite.Log)
            Assert.Contains("Re-encrypt the information of user 'Bob (2)'", TestSite.Log)
            ' Only users that were in plain text are logged, each as 'Name (Id)'.
            Assert.DoesNotContain("Carol", TestSite.Log)
        End Using
    End Sub

    <Fact>
    Public Sub RightsAreMigratedToTheirStructureOnce()
        Using Site As New TestSite()
            ' Adds the old isShowProfileColumns column, two rights, and one AV_Right_Options row
            ' for each right.
            Site.Execute("SyvonixVista.mdb", "ALTER TABLE AV_Rights ADD COLUMN isShowProfileColumns YESNO; INSERT INTO AV_Rights (RightId, RightName) VALUES (1, 'Administrator'), (2, 'Analyst'); INSERT INTO AV_Right_Options (RightId) VALUES (1), (2)")
            Site.FillNulls("AV_Rights", -1)
            Site.FillNulls("AV_Right_Options", -1)
            ' The trigger aborts any update of Definition for right 2, so exactly that right's
            ' migration fails.
            Site.Execute("SyvonixVista.mdb", "UPDATE AV_Rights SET isShowProfileColumns=0, MaxFolderCount=7, FolderSaveLevel=2 WHERE RightId=2;
                CREATE TRIGGER ReadOnly BEFORE UPDATE OF Definition ON AV_Rights WHEN NEW.RightId=2 BEGIN SELECT RAISE(ABORT, 'read-only'); END")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Contains("ERROR: Cannot update the right 'Analyst'(2)", TestSite.ErrorLog)
            ' After the failure, the MaxFolderCount column and AV_Right_Options are still in
            ' place, so the old values survive for a later run to migrate.
            Assert.Equal({"-1", "7"}, Site.Rows("SyvonixVista.mdb", "SELECT MaxFolderCount FROM AV_Rights ORDER BY RightId"))
            Assert.Equal({"1", "2"}, Site.Rows("SyvonixVista.mdb", "SELECT RightId FROM AV_Right_Options"))

            Site.Execute("SyvonixVista.mdb", "DROP TRIGGER ReadOnly")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))

            Dim Definitions As List(Of String) = Site.Rows("SyvonixVista.mdb", "SELECT Definition FROM AV_Rights ORDER BY RightId")
            Dim Analyst As New Xml.XmlDocument
            Analyst.LoadXml(Definitions(1))
            Dim Item As Func(Of String, Xml.XmlElement) = Function(XPath) CType(Analyst.SelectSingleNode("/Right/" & XPath), Xml.XmlElement)
            ' isShowProfileColumns 0 becomes Visible False, MaxFolderCount 7 becomes MaxUnits 7,
            ' and FolderSaveLevel 2 becomes Level 2 on the Portfolio item.
            Assert.Equal("False", Item("Analyse/Item[@Name='ProfileColumns']").GetAttribute("Visible"))
            Assert.Equal("7", Item("Analyse/Item[@Name='Portfolio']").GetAttribute("MaxUnits"))
            Assert.Equal("2", Item("Analyse/Item[@Name='Portfolio']").GetAttribute("Level"))
            ' These items must exist in the migrated definition.
            For Each XPath As String In {"Analyse/Item[@Name='Settings']/Item[@Name='SettingsExport']", "Analyse/Item[@Name='Settings']/Item[@Name='SettingsChart']",
                                        "Analyse/Item[@Name='OpenResponses']", "Authentication/Item[@Name='DisableEulaOnActivation']",
                                        "Authentication/Item[@Name='AutoReconnectSession']", "Administration/Item[@Name='Servers']"}
                Assert.NotNull(Item(XPath))
            Next
            Assert.Contains("<Item Name=""Administration"" Visible=""True"" Level=""4""", Definitions(0))
            ' Only after every right has been migrated are the old column and table removed.
            Assert.DoesNotContain("MaxFolderCount", Site.Columns("SyvonixVista.mdb", "AV_Rights"))
            Assert.Empty(Site.Rows("SyvonixVista.mdb", "SELECT name FROM sqlite_master WHERE name='AV_Right_Options'"))

            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            ' A third run must leave both definitions unchanged and log no right as being updated.
            Assert.Equal(Definitions, Site.Rows("SyvonixVista.mdb", "SELECT Definition FROM AV_Rights ORDER BY RightId"))
            Assert.DoesNotContain("Updating the right '", TestSite.Log)
        End Using
    End Sub

End Class
