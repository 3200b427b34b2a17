<%@ Page AutoEventWireup="false" Inherits="login" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="UserName_Label" runat="server" Text="User name" AssociatedControlID="UserName_TextBox" />
        <asp:TextBox ID="UserName_TextBox" runat="server" /><br />
        <asp:Label ID="Password_Label" runat="server" Text="Password" AssociatedControlID="Password_TextBox" />
        <asp:TextBox ID="Password_TextBox" runat="server" TextMode="Password" /><br />
        <asp:Button ID="Login_Button" runat="server" Text="Sign in" />
        <asp:Label ID="Message_Label" runat="server" ForeColor="Red" />
    </form>
</body>
</html>
