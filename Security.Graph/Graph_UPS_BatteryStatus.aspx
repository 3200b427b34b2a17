<%@ Page AutoEventWireup="false" Inherits="Graph_UPS_BatteryStatus" %>
<%@ Register Assembly="Syncfusion.StandIn" Namespace="Syncfusion.Web.UI.WebControls.Shared" TagPrefix="syncfusion" %>
<%@ Register Assembly="Syncfusion.StandIn" Namespace="Syncfusion.Web.UI.WebControls.Chart" TagPrefix="syncfusion" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>UPS Battery Status</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel11" runat="server">
            <ContentTemplate>
                <asp:Panel ID="Panel1" runat="server">
                    <asp:Label ID="Label8" runat="server" Text="UPS" AssociatedControlID="UPS_DropDownList" />
                    <asp:DropDownList ID="UPS_DropDownList" runat="server">
                        <asp:ListItem>ALL</asp:ListItem>
                        <asp:ListItem>UPS1</asp:ListItem>
                        <asp:ListItem>UPS2</asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="Label9" runat="server" Text="Bank" AssociatedControlID="Bank_DropDownList" />
                    <asp:DropDownList ID="Bank_DropDownList" runat="server">
                        <asp:ListItem>ALL</asp:ListItem>
                        <asp:ListItem>Bank1</asp:ListItem>
                        <asp:ListItem>Bank2</asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="Label10" runat="server" Text="Battery" AssociatedControlID="Battery_ListBox" />
                    <asp:ListBox ID="Battery_ListBox" runat="server" SelectionMode="Multiple" Rows="5">
                        <asp:ListItem Selected="True">ALL</asp:ListItem>
                        <asp:ListItem>Battery1</asp:ListItem>
                        <asp:ListItem>Battery2</asp:ListItem>
                        <asp:ListItem>Battery3</asp:ListItem>
                        <asp:ListItem>Battery4</asp:ListItem>
                    </asp:ListBox>
                    <asp:CheckBox ID="Voltage_CheckBox" runat="server" Text="Voltage" Checked="True" />
                    <asp:CheckBox ID="Temperature_CheckBox" runat="server" Text="Temperature" />
                    <asp:CheckBox ID="Resistance_CheckBox" runat="server" Text="Resistance" />
                    <asp:CheckBox ID="Legend_CheckBox" runat="server" Text="Legend" Checked="True" />
                    <asp:Button ID="Add_Button" runat="server" Text="Show" />
                    <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" ReadOnly="True" />
                </asp:Panel>
                <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
                <syncfusion:ChartWebControl ID="Chart1" runat="server" Width="800" Height="450" />
            </ContentTemplate>
        </asp:UpdatePanel>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
            SelectCommand="SELECT NS.NodeID, NS.description FROM Nodesettings NS JOIN WTRUPSLastReadings NR ON NR.NodeID = NS.NodeID" />
    </form>
</body>
</html>
