Imports System.Web.Security

''' <summary>
''' Stand-in for the program's sign-in: checks the user name and password against the Forms
''' credentials in Web.config and returns to the page that sent the visitor here.
''' </summary>
Partial Public Class login
    Inherits System.Web.UI.Page

    Protected Sub Login_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Login_Button.Click
        If FormsAuthentication.Authenticate(UserName_TextBox.Text, Password_TextBox.Text) Then
            FormsAuthentication.RedirectFromLoginPage(UserName_TextBox.Text, False)
        Else
            Message_Label.Text = "Invalid user name or password."
        End If
    End Sub

End Class
