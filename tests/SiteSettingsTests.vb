Imports System.Text.RegularExpressions

''' <summary>
''' This class shares the started site through the "app" collection.
''' </summary>
<Collection("app")>
Public Class SiteSettingsTests

    Public Sub New()
        AppFixture.ClearTables()
        ' SiteSettings is not among the tables that ClearTables empties. Its row is reset here
        ' instead, and the UPDATE has no WHERE, so it changes every row.
        AppFixture.Sql("UPDATE SiteSettings SET SiteName = 'Plant A', SMTPserver = 'mail.local', SMTPPort = '25', SMTPUserID = 'ops', SMTPUserPwd = 'pw', SMTPDomain = 'plant'")
    End Sub

    ''' <summary>
    ''' SMSConfig redirects to the login page, so Click posts the login form. HttpClient follows
    ''' redirects by default, so a successful sign-in lands back on SMSConfig.
    ''' </summary>
    Private Shared Function SignIn(Optional ByVal password As String = "admin123") As Browser
        Dim b As New Browser()
        b.Get("SMSConfig.aspx")
        b.Click("Login_Button", "UserName_TextBox", "admin", "Password_TextBox", password)
        Return b
    End Function

    ''' <summary>
    ''' The grid is cut out first so other tables cannot match. Header cells are th, so
    ''' "&lt;tr&gt;\s*&lt;td&gt;" takes data rows only. Each row gives its second and third cells as
    ''' "phone|name", for example "5551234|Ann".
    ''' </summary>
    Private Shared Function Phones(ByVal b As Browser) As String()
        Dim grid As String = Regex.Match(b.Html, "<table[^>]*id=""GridView2"".*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(grid, "<tr>\s*<td>.*?</td><td>([^<]*)</td><td>([^<]*)</td>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub VisitorNotSignedInIsSentToLogin()
        Dim b As New Browser()
        b.Get("SMSConfig.aspx")
        ' The ReturnUrl parameter carries the requested page URL-encoded, so "/" appears as %2f.
        Assert.EndsWith("/login.aspx?ReturnUrl=%2fSMSConfig.aspx", b.Url.PathAndQuery)
    End Sub

    <Fact>
    Public Sub WrongPasswordStaysOnLogin()
        Dim b As Browser = SignIn("wrong")
        Assert.Contains("/login.aspx", b.Url.PathAndQuery)
        Assert.Equal("Invalid user name or password.", b.Text("Message_Label"))
    End Sub

    <Fact>
    Public Sub AdminSignsInAndSeesTheSettings()
        Dim b As Browser = SignIn()
        Assert.Equal("/SMSConfig.aspx", b.Url.AbsolutePath)
        Assert.Equal("Plant A", b.Value("SiteName_TextBox"))
        Assert.Equal("mail.local", b.Value("SMTPServer_TextBox"))
        Assert.Equal("Site ID - 1001", b.Text("SiteID_Label"))
        Assert.Contains("checked=""checked""", b.Input("chLocalSMTPServer"))
    End Sub

    <Fact>
    Public Sub UpdateSavesAndUncheckingClearsTheSmtpFields()
        ' The log persists across tests, so only the text appended after this length is checked.
        Dim before As Integer = AppFixture.LogText("SiteSettings_Trace").Length
        Dim b As Browser = SignIn()
        b.Click("Update_Button", "SiteName_TextBox", "Plant B", "SMTPPort_TextBox", "587")
        Assert.Equal("Plant B", AppFixture.Scalar("SELECT SiteName FROM SiteSettings"))
        Assert.Equal("587", AppFixture.Scalar("SELECT SMTPPort FROM SiteSettings"))
        Assert.Contains("SiteName Plant B added successfully.", AppFixture.LogText("SiteSettings_Trace").Substring(before))

        ' This imitates the checkbox's autopostback. Removing the field posts the checkbox as
        ' unchecked.
        b.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "chLocalSMTPServer"}, {"chLocalSMTPServer", Nothing}})
        Assert.Equal("", b.Value("SMTPServer_TextBox"))
        Assert.Contains("disabled", b.Input("SMTPServer_TextBox"))
        ' Browser.Post skips disabled inputs, so this update sends no SMTP server value at all.
        b.Click("Update_Button")
        Assert.Equal("", AppFixture.Scalar("SELECT SMTPserver FROM SiteSettings"))
    End Sub

    <Fact>
    Public Sub RecipientsAreAddedEditedAndDeleted()
        Dim before As Integer = AppFixture.LogText("SiteSettings_Trace").Length
        Dim b As Browser = SignIn()
        ' An empty name is expected to be stored as the default "Receipient Name", spelled exactly
        ' as the page writes it.
        b.Click("AddButton", "AddTextBox", "5551234", "Name_TextBox", "", "Email_TextBox", "a@b.c")
        Assert.Equal({"5551234|Receipient Name"}, Phones(b))

        ' A repeated phone number and an empty one are both expected to be rejected, leaving one
        ' row.
        b.Click("AddButton", "AddTextBox", "5551234", "Name_TextBox", "Again")
        b.Click("AddButton", "AddTextBox", "", "Name_TextBox", "Nobody")
        Assert.Equal(1, CInt(AppFixture.Scalar("SELECT COUNT(*) FROM SMSRecipients")))

        ' "Edit$0" is the GridView postback argument that puts row 0 into edit mode.
        b.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "GridView2"}, {"__EVENTARGUMENT", "Edit$0"}})
        ' The edit box's generated name is found through the value it shows.
        Dim editName As String = Browser.Attr(Regex.Match(b.Html, "<input[^>]*value=""Receipient Name""[^>]*>").Value, "name")
        ' The Update link's postback target is read from its HTML-encoded __doPostBack call, in
        ' which &#39; stands for an apostrophe.
        Dim update As String = Regex.Match(b.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">Update").Groups(1).Value
        b.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", update}, {editName, "Ann"}})
        Assert.Equal({"5551234|Ann"}, Phones(b))

        ' "Delete$0" deletes row 0, the only row.
        b.Post(New Dictionary(Of String, String) From {{"__EVENTTARGET", "GridView2"}, {"__EVENTARGUMENT", "Delete$0"}})
        Assert.Empty(Phones(b))
        Dim trace As String = AppFixture.LogText("SiteSettings_Trace").Substring(before)
        Assert.Contains("SMS Phone# before update: 5551234,Receipient Name", trace)
        Assert.Contains("SMS Phone# after update: 5551234,Ann", trace)
        Assert.Contains("SMS Phone# deleted: 5551234,Ann", trace)
    End Sub
End Class
