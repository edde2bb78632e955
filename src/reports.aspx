<%@ Page AutoEventWireup="false" Inherits="Project04.Reports" %>
<html>
<head><title>Reports</title></head>
<body>
<form runat="server">
  <asp:Panel id="ReportSelection" runat="server">
    <h2>Reports</h2>
    <p>Log table: <asp:Label id="TableNameField" runat="server" /></p>
    <p>Start date: <asp:TextBox id="StartDateField" runat="server" />
      End date: <asp:TextBox id="EndDateField" runat="server" /></p>
    <p><asp:Button id="HitsByClient" runat="server" Text="Hits By Client" />
      <asp:Button id="HitsByUserAgent" runat="server" Text="Hits By User Agent" />
      <asp:Button id="RequestsForExecutables" runat="server" Text="Requests for Executables" />
      <asp:Button id="PageHitsByFrequency" runat="server" Text="Most Frequently Requested Pages" /></p>
  </asp:Panel>
  <asp:Panel id="ReportView" runat="server" Visible="false">
    <h2 id="ReportTitle" runat="server"></h2>
    <asp:DataGrid id="ReportViewGrid" runat="server" />
    <p><asp:Button id="ReturnHomeButton" runat="server" Text="Return" /></p>
  </asp:Panel>
</form>
</body>
</html>
