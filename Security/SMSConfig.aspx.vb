' Manages an admin page that keeps site-wide SMTP settings and a list of SMS recipients in the
' WGRData SQL Server database. Page_Load lets only the admin and master users in. On the first
' request it fills the form through GetSiteDetail and sets the SMTP checkbox from whether a server
' name came back. Update_Button_Click writes the form back to SiteSettings. AddButton_Click
' inserts a recipient after a duplicate check and rebinds GridView2, whose edit and delete events
' only log values. The database methods report failure through ErrorDisplay_Label and the event
' log rather than rethrowing.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft
Imports Microsoft.Win32

Partial Public Class SMSConfig
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Used by every handler for trace logging (Log) and error reporting (WriteToEventLog).
    ''' </summary>
    Dim globalObject As New CGlobal
    ''' <summary>
    ''' Read once when the page object is created; each database call opens its own connection with
    ''' it.
    ''' </summary>
    Dim ConnectionString As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
    Dim ModuleName As String = "SiteSettings.aspx"

    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click
        globalObject.Log("Enter AddButton_Click()", "WGRWebApp", ModuleName)
        'Adds phone# to list of receipients for SMS notifications

        Dim RecipientName As String = ""
        Dim PhoneNumber As String = ""
        Dim PhoneNumberExisting As Boolean = False

        ' Empty input ends the handler with no message and no exit log entry.
        If AddTextBox.Text = "" Then
            Return
        End If

        ' Without a name, the placeholder text is stored as the Description.
        If Name_TextBox.Text = "" Then
            RecipientName = "Receipient Name"
        Else
            RecipientName = Name_TextBox.Text
        End If

        ' The duplicate check reads every stored number and compares them in code.
        Dim SqlSelectStatement As String = "SELECT [Phonenum] FROM [WGRData].[dbo].[SMSRecipients]"

        Try
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                'Fetch phone # from the grid
                Dim cmd As SqlCommand = New SqlCommand(SqlSelectStatement, cn)
                Dim drSL As SqlDataReader = cmd.ExecuteReader()
                PhoneNumberExisting = False

                While drSL.Read()
                    ' NULL numbers read as empty strings and cannot match, since empty input was
                    ' already rejected.
                    If drSL.Item(0) Is DBNull.Value Then
                        PhoneNumber = ""
                    Else
                        PhoneNumber = drSL.Item(0)
                    End If
                    ' Exact string match, so "12 34" and "1234" count as different numbers.
                    If PhoneNumber = AddTextBox.Text Then
                        PhoneNumberExisting = True
                        Exit While
                    End If
                End While
                cn.Close()
                ' Returning inside Using still disposes the connection; the user gets no message
                ' about the duplicate.
                If PhoneNumberExisting = True Then
                    Return
                End If
            End Using

            Dim SqlInsertStatement As String = String.Empty
            SqlInsertStatement = "INSERT INTO [WGRData].[dbo].[SMSRecipients]([Phonenum],[Description], [Email])" +
               "VALUES(@Phonenum,@Description,@Email)"

            ' The insert uses a second connection, so the check and the insert are separate round
            ' trips with no transaction between them.
            Using cn1 As New SqlConnection(ConnectionString)
                cn1.Open()

                'Insert a new record in SMSReceipients table
                Dim cmd1 As SqlCommand = New SqlCommand(SqlInsertStatement, cn1)
                cmd1.Parameters.AddWithValue("@Phonenum", AddTextBox.Text)
                cmd1.Parameters.AddWithValue("@Description", RecipientName)
                cmd1.Parameters.AddWithValue("@Email", Email_TextBox.Text)
                cmd1.ExecuteScalar()
                cn1.Close()

            End Using


            ' Rebinding makes the grid query its data source again, so the new row shows in this
            ' response.
            GridView2.DataBind()
            globalObject.Log("Phone# " & AddTextBox.Text & " added successfully.", "SiteSettings_Trace", "")

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ' The exit log below still runs, because the Catch does not return.
            ErrorDisplay_Label.Text = "Please Verify the input and try again."
        End Try

        globalObject.Log("Exit AddButton_Click()", "WGRWebApp", ModuleName)
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Stops the browser and proxies from caching the page, so each visit reloads it from the
        ' server.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        If User.Identity.IsAuthenticated Then
            ' Anyone not named admin or master, signed in or not, is sent to login with this page
            ' as the return URL. Redirect with one argument ends the response, so the rest of Load
            ' does not run.
            If User.Identity.Name = "admin" Or User.Identity.Name = "master" Then
            Else
                Response.Redirect("login.aspx?ReturnUrl=%2fSMSConfig.aspx")
            End If

        Else
            Response.Redirect("login.aspx?ReturnUrl=%2fSMSConfig.aspx")
        End If


        ' Load runs before the button handlers, so a message set by a handler in the same postback
        ' is not wiped, and this runs before GetSiteDetail, so its failure message stays.
        ErrorDisplay_Label.Text = ""
        ' Settings load only on the first request, so edits posted back are not overwritten.
        If Not IsPostBack Then
            GetSiteDetail()

        End If

        If Not IsPostBack Then
            ' The checkbox state is derived rather than stored. For example, a stored SMTPserver
            ' of "" leaves the box unchecked, and the five SMTP fields are disabled and cleared.
            If Not SMTPServer_TextBox.Text = "" Then
                chLocalSMTPServer.Checked = True
            Else
                chLocalSMTPServer.Checked = False
            End If

            If chLocalSMTPServer.Checked = False Then
                SMTPPort_TextBox.Enabled = False
                SMTPPort_TextBox.Text = ""
                SMTPServer_TextBox.Enabled = False
                SMTPServer_TextBox.Text = ""
                Domain_TextBox.Enabled = False
                Domain_TextBox.Text = ""
                Password_TextBox.Enabled = False
                ' Password and user ID are set to a single space here, while the checkbox handler
                ' sets them to an empty string.
                Password_TextBox.Text = " "
                UserID_TextBox.Enabled = False
                UserID_TextBox.Text = " "
            Else
                SMTPPort_TextBox.Enabled = True
                SMTPServer_TextBox.Enabled = True
                Domain_TextBox.Enabled = True
                Password_TextBox.Enabled = True
                UserID_TextBox.Enabled = True
            End If

        End If
    End Sub


    'Logging customer initiated deletion event
    Protected Sub GridView2_RowDeleted(sender As Object, e As GridViewDeletedEventArgs) Handles GridView2.RowDeleted
        Dim strLog As String
        ' Logs the first two values of the deleted row joined by a comma, in the grid's field
        ' order, and skips this when the first value is Nothing.
        If Not (e.Values(0) Is Nothing) Then
            strLog = e.Values(0).ToString + "," + e.Values(1).ToString
            globalObject.Log("SMS Phone# deleted: " + strLog, "SiteSettings_Trace", "")
        End If

    End Sub

    'Logging customer initiated update event
    Protected Sub GridView2_RowUpdated(sender As Object, e As GridViewUpdatedEventArgs) Handles GridView2.RowUpdated
        Dim strLog As String
        ' Logs after the update is applied, giving the "after" half of the pair whose "before"
        ' half RowUpdating writes.
        If Not (e.NewValues(0) Is Nothing) Then
            strLog = e.NewValues(0).ToString + "," + e.NewValues(1).ToString
            globalObject.Log("SMS Phone# after update: " + strLog, "SiteSettings_Trace", "")
        End If

    End Sub

    Protected Sub GridView2_RowUpdating(sender As Object, e As GridViewUpdateEventArgs) Handles GridView2.RowUpdating
        Dim strLog As String
        ' Runs before the update is sent, so these values still describe the stored row.
        If Not (e.OldValues(0) Is Nothing) Then
            strLog = e.OldValues(0).ToString + "," + e.OldValues(1).ToString
            globalObject.Log("SMS Phone# before update: " + strLog, "SiteSettings_Trace", "")
        End If

    End Sub


    Private Sub GetSiteDetail()
        'Retrieves SiteName and SMTP settings from database - will be used if there are more than one site.
        Dim SqlSelectStatement As String = "SELECT SiteName, SMTPserver, SMTPPort, SMTPUserID, SMTPUserPwd, SMTPDomain, Modem_Phonenum FROM [WGRData].[dbo].[SiteSettings]"

        Try
            Dim modemnum As String = ""

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim cmd As SqlCommand = New SqlCommand(SqlSelectStatement, cn)

                Dim drSL As SqlDataReader = cmd.ExecuteReader()

                ' Each row overwrites the boxes, so with several rows the last one wins; with none
                ' the boxes keep their text.
                While drSL.Read()
                    ' A NULL column cannot be converted to a string; the exception lands in the
                    ' Catch and leaves later boxes unfilled.
                    SiteName_TextBox.Text = drSL.Item(0)

                    SMTPServer_TextBox.Text = drSL.Item(1)
                    SMTPPort_TextBox.Text = drSL.Item(2)
                    UserID_TextBox.Text = drSL.Item(3)
                    Password_TextBox.Text = drSL.Item(4)
                    Domain_TextBox.Text = drSL.Item(5)
                    modemnum = drSL.Item(6)
                End While
                cn.Close()
            End Using

            ' Opens the key read-only. If the key is absent, OpenSubKey returns Nothing and the
            ' next line throws into the Catch.
            Dim RegWgr As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Cypress", False)
            ' A missing SiteID compares equal to "", so the label is written only when the value
            ' has text.
            If RegWgr.GetValue("SiteID") <> "" Then
                SiteID_Label.Text = "Site ID - " & RegWgr.GetValue("SiteID")
            End If
            RegWgr.Close()

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."

        End Try
        globalObject.Log("Exit GetSiteDetail()", "WGRWebApp", ModuleName)
    End Sub

    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Update_Button.Click
        Dim SqlUpdateStatement As String = ""

        Try
            Dim SiteName As String = SiteName_TextBox.Text

            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                'Update site name and SMTP settings
                SqlUpdateStatement = "Update [WGRData].[dbo].[SiteSettings] Set SiteName=@SiteName, " +
                "SMTPServer=@SMTPServer, SMTPPort=@SMTPPort, " +
                "SMTPUserID=@SMTPUserID, SMTPUserPwd=@SMTPUserPwd, " +
                "SMTPDomain=@SMTPDomain"

                ' The UPDATE has no WHERE clause, so every SiteSettings row gets these values;
                ' Modem_Phonenum is not in the SET list and keeps its value.
                Dim cmd1 As SqlCommand = New SqlCommand(SqlUpdateStatement, cn)
                cmd1.Parameters.AddWithValue("@SiteName", SiteName)
                ' After the checkbox is cleared these boxes hold empty text, so saving blanks the
                ' stored SMTP settings.
                cmd1.Parameters.AddWithValue("@SMTPServer", SMTPServer_TextBox.Text)
                cmd1.Parameters.AddWithValue("@SMTPPort", SMTPPort_TextBox.Text)
                cmd1.Parameters.AddWithValue("@SMTPUserID", UserID_TextBox.Text)
                cmd1.Parameters.AddWithValue("@SMTPUserPwd", Password_TextBox.Text)
                cmd1.Parameters.AddWithValue("@SMTPDomain", Domain_TextBox.Text)
                cmd1.ExecuteScalar()
                cn.Close()

            End Using

            ' Reached only when the update threw no exception.
            globalObject.Log("SiteName " & SiteName_TextBox.Text & " added successfully.", "SiteSettings_Trace", "")

        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            globalObject.Log(ex.Message, "WGRWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Please Verify the input and try again."

        End Try

        globalObject.Log("Exit Update_Button_Click()", "WGRWebApp", ModuleName)
    End Sub


    ''' <summary>
    ''' Unchecking clears and disables the five SMTP fields. Checking only enables them, so any
    ''' cleared values must be typed again.
    ''' </summary>
    Protected Sub chLocalSMTPServer_CheckedChanged(sender As Object, e As EventArgs) Handles chLocalSMTPServer.CheckedChanged
        If chLocalSMTPServer.Checked = False Then
            SMTPPort_TextBox.Enabled = False
            SMTPServer_TextBox.Text = ""
            SMTPServer_TextBox.Enabled = False
            SMTPPort_TextBox.Text = ""
            Domain_TextBox.Enabled = False
            Domain_TextBox.Text = ""
            Password_TextBox.Enabled = False
            Password_TextBox.Text = ""
            UserID_TextBox.Enabled = False
            UserID_TextBox.Text = ""
        Else
            SMTPPort_TextBox.Enabled = True
            SMTPServer_TextBox.Enabled = True
            Domain_TextBox.Enabled = True
            Password_TextBox.Enabled = True
            UserID_TextBox.Enabled = True
        End If
    End Sub

End Class
