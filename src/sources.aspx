<%@ Page AutoEventWireup="false" Inherits="Project04.Sources" %>
<html>
<head><title>Log Sources</title></head>
<body>
<form runat="server">
  <h2>Log Sources</h2>
  <asp:DataGrid id="LogSourcesGrid" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5">
    <PagerStyle Mode="NumericPages" />
    <Columns>
      <asp:TemplateColumn HeaderText="Log File">
        <ItemTemplate><%# GetFileName(Container.DataItem) %></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p><asp:HyperLink id="ViewReports" runat="server" Text="View Reports" /></p>
</form>
</body>
</html>
