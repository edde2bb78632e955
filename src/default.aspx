<%@ Page AutoEventWireup="false" Inherits="Project04.DefaultPage" %>
<html>
<head><title>Site Registrations</title></head>
<body>
<form runat="server">
  <h2>Site Registrations</h2>
  <p>Machine: <asp:TextBox id="MachineNameField" runat="server" />
    <asp:Button id="UpdateMachine" runat="server" Text="Update Machine" />
    <input type="hidden" id="OldMachineNameField" runat="server" /></p>
  <asp:DataGrid id="AvailableSitesGrid" runat="server" AutoGenerateColumns="false">
    <Columns>
      <asp:TemplateColumn HeaderText="Index">
        <ItemTemplate>
          <asp:Label id="SiteID" runat="server" Visible="false" Text='<%# DataBinder.Eval(Container.DataItem, "SiteID") %>' />
          <asp:Label id="SiteIndex" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "SiteIndex") %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:HyperLinkColumn HeaderText="Site" DataTextField="SiteName" DataNavigateUrlField="SiteID" DataNavigateUrlFormatString="sources.aspx?ID={0}" />
      <asp:TemplateColumn HeaderText="Registered">
        <ItemTemplate>
          <asp:CheckBox id="Registered" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "Registered") %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Button id="UpdateRegistrations" runat="server" Text="Update Registrations" />
</form>
</body>
</html>
