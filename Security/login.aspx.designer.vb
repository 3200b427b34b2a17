Partial Public Class login

    Protected WithEvents UserName_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UserName_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Password_Label As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Password_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Login_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Message_Label As Global.System.Web.UI.WebControls.Label

End Class
