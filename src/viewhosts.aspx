<%@ Page AutoEventWireup="false" CodeBehind="viewhosts.aspx.vb" Inherits="hosts_viewhosts" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <title>Hosts</title>
  <asp:Literal ID="litHead" runat="server" />
  <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
    <script type="text/javascript">
      function displayPopupMessage(message) { alert(message); }
      function HeartbeatFinished() { alert('The Heartbeat Request has finished.'); }
      function HostDeleted() { alert('The Host has been deleted.'); }
      function OpenHostPasswordRecordsScreen() { window.open('/hosts/hosts/passwordrecords.aspx'); }
      function RefreshGrid() { __doPostBack('<%= RadAjaxManager1.UniqueID %>', 'Rebind'); }
    </script>
  </telerik:RadCodeBlock>
</head>
<body>
  <form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <telerik:RadFilter ID="RadFilter1" runat="server" />
    <div id="outerPageContainer" runat="server">
      <telerik:RadAjaxPanel ID="MainPanel" runat="server">
        <h2>Hosts</h2>
        <p>
          Host Name <asp:TextBox ID="HostName" runat="server" />
          Host Type <telerik:RadComboBox ID="HostTypes" runat="server" AutoPostBack="true" />
          Operating Systems <telerik:RadComboBox ID="OperatingSystems" runat="server" CheckBoxes="true" />
        </p>
        <p>
          Site <telerik:RadComboBox ID="Sites" runat="server" />
          Database Server Types
          <telerik:RadComboBox ID="DatabaseServerType" runat="server" CheckBoxes="true">
            <Items>
              <telerik:RadComboBoxItem Text="Microsoft SQL Server" Value="Microsoft SQL Server" />
              <telerik:RadComboBoxItem Text="MySQL" Value="MySQL" />
              <telerik:RadComboBoxItem Text="Oracle" Value="Oracle" />
              <telerik:RadComboBoxItem Text="PostgreSQL" Value="PostgreSQL" />
            </Items>
          </telerik:RadComboBox>
        </p>
        <asp:RadioButtonList ID="ShowAllHosts" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem Text="All Hosts" Value="True" Selected="True" />
          <asp:ListItem Text="Managed Hosts Only" Value="False" />
        </asp:RadioButtonList>
        <asp:LinkButton ID="SearchButton" runat="server" Text="Search" />
        <div id="GridActions" runat="server">
          <telerik:RadComboBox ID="BulkActionsCombobox" runat="server" AutoPostBack="true">
            <Items>
              <telerik:RadComboBoxItem Text="Bulk Actions..." Value="" />
              <telerik:RadComboBoxItem Text="Toggle Managed Status" Value="Toggle Managed Status" />
              <telerik:RadComboBoxItem Text="Delete" Value="Delete" />
            </Items>
          </telerik:RadComboBox>
          <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="true">
            <Items>
              <telerik:RadComboBoxItem Text="Grid Layout Actions..." Value="Grid Layout Actions..." />
              <telerik:RadComboBoxItem Text="Save Grid Layout" Value="Save" />
              <telerik:RadComboBoxItem Text="Show All Rows" Value="0" />
              <telerik:RadComboBoxItem Text="10 Rows per Page" Value="10" />
              <telerik:RadComboBoxItem Text="20 Rows per Page" Value="20" />
              <telerik:RadComboBoxItem Text="50 Rows per Page" Value="50" />
            </Items>
          </telerik:RadComboBox>
        </div>
        <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="10">
          <MasterTableView DataKeyNames="HostID,HostName,Unmanaged,RemoteConnectionPortNumber,SiteID,Notes">
            <Columns>
              <telerik:GridClientSelectColumn />
              <telerik:GridTemplateColumn HeaderText="Host Name">
                <ItemTemplate>
                  <asp:LinkButton ID="EditHostLink" runat="server" CommandName="EditHost" Text='<%# Eval("HostName") %>'
                    CommandArgument='<%# String.Concat(Eval("HostID"), "¿", Eval("SiteID")) %>' />
                  <telerik:RadToolTip ID="RadToolTip1" runat="server" />
                </ItemTemplate>
              </telerik:GridTemplateColumn>
              <telerik:GridBoundColumn DataField="HostType" HeaderText="Host Type" />
              <telerik:GridBoundColumn DataField="OperatingSystem" HeaderText="Operating System" />
              <telerik:GridBoundColumn DataField="DatabaseServerType" HeaderText="Database Server Type" />
              <telerik:GridBoundColumn DataField="SiteLocation" HeaderText="Site Location" />
              <telerik:GridBoundColumn DataField="Unmanaged" HeaderText="Unmanaged" />
              <telerik:GridBoundColumn DataField="HeartbeatStatus" HeaderText="Heartbeat" />
              <telerik:GridBoundColumn DataField="HeartbeatSuccess" HeaderText="Last Successful Heartbeat" UniqueName="HeartbeatSuccess" />
              <telerik:GridTemplateColumn HeaderText="Actions">
                <ItemTemplate>
                  <telerik:RadMenu ID="RadMenu1" runat="server" OnItemClick="RadMenu1_ItemClick">
                    <Items>
                      <telerik:RadMenuItem Text="Send Heartbeat Request for Host" />
                      <telerik:RadMenuItem Text="Toggle Managed Status" />
                      <telerik:RadMenuItem Text="Delete" />
                    </Items>
                  </telerik:RadMenu>
                </ItemTemplate>
              </telerik:GridTemplateColumn>
            </Columns>
          </MasterTableView>
        </telerik:RadGrid>
        <p>
          <asp:LinkButton ID="AddButton" runat="server" Text="Add" />
          <asp:LinkButton ID="ImportButton" runat="server" Text="Import" />
          <asp:LinkButton ID="ExportButton" runat="server" Text="Export" />
          <asp:LinkButton ID="ReturnButton" runat="server" Text="Return" />
          <a href="javascript:RefreshGrid()">Refresh</a>
        </p>
      </telerik:RadAjaxPanel>
    </div>
  </form>
</body>
</html>
