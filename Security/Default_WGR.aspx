<%@ Page AutoEventWireup="false" Inherits="Default_WGR" %>
<%@ Register Assembly="Syncfusion.StandIn" Namespace="Syncfusion.Web.UI.WebControls.Shared" TagPrefix="syncfusion" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>WGR Node Status</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h2>WGR Node Status</h2>
        <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
        <asp:Button ID="Export_Button" runat="server" Text="Export" />
        <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
        <asp:UpdatePanel ID="UpdatePanel10" runat="server">
            <ContentTemplate>
                <asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="False" DataSourceID="wgrdata"
                    DataKeyNames="NodeID" AllowPaging="True" PageSize="50" EnableViewState="False">
                    <Columns>
                        <asp:BoundField DataField="NodeID" HeaderText="Node" />
                        <asp:BoundField DataField="description" HeaderText="Description" />
                        <asp:BoundField DataField="TimeStamp" HeaderText="Last Reading" />
                        <asp:TemplateField HeaderText="Reading">
                            <ItemTemplate><asp:Label ID="lblReading" runat="server" Text='<%# Eval("Reading") %>' /></ItemTemplate>
                        </asp:TemplateField>
                        <asp:TemplateField HeaderText="Status">
                            <ItemTemplate><asp:Label ID="lblError" runat="server" Text="OK" /></ItemTemplate>
                        </asp:TemplateField>
                        <asp:BoundField DataField="BatteryStatus" HeaderText="Battery" />
                    </Columns>
                </asp:GridView>
                <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
                    SelectCommand="SELECT NS.NodeID, NS.description, LR.TimeStamp, LR.Reading, LR.BatteryStatus, LR.Errors, LR.Error_val, LR.Below_LCL, LR.Above_UCL FROM Nodesettings NS LEFT JOIN LastReadings LR ON LR.NodeID = NS.NodeID WHERE NS.DeviceDetail = 'WGR' ORDER BY NS.NodeID" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
