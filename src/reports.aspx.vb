Imports System.Data.SqlClient

''' <summary>
''' Runs one of four stored reports against a site's log table for a date range the user enters.
''' </summary>
Public Class Reports
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents HitsByUserAgent As System.Web.UI.WebControls.Button
    Protected WithEvents PageHitsByFrequency As System.Web.UI.WebControls.Button
    Protected WithEvents RequestsForExecutables As System.Web.UI.WebControls.Button
    Protected WithEvents ReportSelection As System.Web.UI.WebControls.Panel
    Protected WithEvents HitsByClient As System.Web.UI.WebControls.Button
    Protected WithEvents EndDateField As System.Web.UI.WebControls.TextBox
    Protected WithEvents StartDateField As System.Web.UI.WebControls.TextBox
    Protected WithEvents ReportTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ReturnHomeButton As System.Web.UI.WebControls.Button
    Protected WithEvents ReportViewGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ReportView As System.Web.UI.WebControls.Panel

    Protected WithEvents TableNameField As System.Web.UI.WebControls.Label
    Private objDatabase As WebLogDataAccess.Database
    ''' <summary>
    ''' These fields are not kept between requests; Page_Load rebuilds them from the text boxes
    ''' before any click handler runs.
    ''' </summary>
    Private dtmStartDate As Date
    Private dtmEndDate As Date
    Private htcCallbacks As Hashtable

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set the server timeout to be 5 minutes to allow for extra time to process queries
        Server.ScriptTimeout = 300

        'Create the instance of the database
        objDatabase = New WebLogDataAccess.Database(Application("Connection"))

        ' The table name is looked up only on first load and kept in the label's view state for
        ' the report handlers. A missing ID makes New Guid throw.
        If Not Page.IsPostBack Then

            'Bind the table name label to the passed site id
            TableNameField.Text = objDatabase.GetSiteTable(New Guid(Request.QueryString("ID")))
            'Initialize the date buttons
            dtmStartDate = Date.Parse("1/1/1753")
            ' 1/1/1753 and 12/31/9999 are the limits of the SQL Server datetime type, so the
            ' defaults cover every stored date and blank fields mean no date filter.
            dtmEndDate = Date.Parse("12/31/9999 11:59:59")
        Else

            'Try to parse the start date field
            Try
                ' An empty or unreadable field falls back to the open bound, and the box is
                ' cleared so the user sees that the entry was ignored.
                dtmStartDate = Date.Parse(StartDateField.Text)
            Catch
                StartDateField.Text = String.Empty
                dtmStartDate = Date.Parse("1/1/1753")
            End Try

            'Try to parse the end date field
            Try
                dtmEndDate = Date.Parse(EndDateField.Text)
            Catch
                EndDateField.Text = String.Empty
                dtmEndDate = Date.Parse("12/31/9999 11:59:59")
            End Try

            'If the end date is before the start date, then swap the two values
            If dtmEndDate < dtmStartDate Then
                ' For example, a start of 3/10 and an end of 3/1 runs the report from 3/1 to 3/10.
                Dim dtmTemp As Date = dtmEndDate
                dtmEndDate = dtmStartDate
                dtmStartDate = dtmTemp
            End If

        End If

    End Sub

    Private Sub HitsByClient_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HitsByClient.Click

        Dim objData As DataTable
        Dim objRow As DataRow
        Dim strIP As String
        Dim strDomain As String

        'Run the report
        objData = objDatabase.RunReport("HitsByClient", TableNameField.Text.Trim, dtmStartDate, dtmEndDate)

        'Do a reverse DNS lookup for each row and store the domain name in the row
        'The HitsByClient stored procedure returns a column labeled "Client IP"
        For Each objRow In objData.Rows
            ' The column name is set by the stored procedure. Each row needs one blocking DNS
            ' lookup, and a lookup that fails throws, so no report is shown.
            strIP = objRow("Client IP")

            'Get the domain name for this IP
            strDomain = Net.Dns.Resolve(strIP).HostName

            'Save the value to the row
            objRow.BeginEdit()
            ' The result must already have a "Client Domain" column, because DataRow throws for an
            ' unknown column name.
            objRow("Client Domain") = strDomain
            objRow.EndEdit()
            ' Marks the added name as the original value, so the table holds no pending changes.
            objRow.AcceptChanges()
        Next

        ' The title shows the dates after defaults and the swap, for example 1/1/1753 to
        ' 12/31/9999 when both fields are blank.
        ReportTitle.InnerText = "Hits By Client from " & dtmStartDate.ToShortDateString & " to " & dtmEndDate.ToShortDateString
        ReportSelection.Visible = False
        ReportView.Visible = True
        ReportViewGrid.DataSource = objData
        ReportViewGrid.DataBind()

    End Sub

    Private Sub HitsByUserAgent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HitsByUserAgent.Click

        Dim objData As DataTable

        'Run the report
        objData = objDatabase.RunReport("HitsByUserAgent", TableNameField.Text.Trim, dtmStartDate, dtmEndDate)

        ReportTitle.InnerText = "Hits By User Agent from " & dtmStartDate.ToShortDateString & " to " & dtmEndDate.ToShortDateString
        ReportSelection.Visible = False
        ReportView.Visible = True
        ReportViewGrid.DataSource = objData
        ReportViewGrid.DataBind()

    End Sub

    ''' <summary>
    ''' Only swaps the panels; the grid is not bound again.
    ''' </summary>
    Private Sub ReturnHomeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReturnHomeButton.Click
        ReportSelection.Visible = True
        ReportView.Visible = False
    End Sub

    Private Sub RequestsForExecutables_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RequestsForExecutables.Click

        Dim objData As DataTable

        'Run the report
        objData = objDatabase.RunReport("RequestsForExecutables", TableNameField.Text.Trim, dtmStartDate, dtmEndDate)

        ReportTitle.InnerText = "Requests for Executables from " & dtmStartDate.ToShortDateString & " to " & dtmEndDate.ToShortDateString
        ReportSelection.Visible = False
        ReportView.Visible = True
        ReportViewGrid.DataSource = objData
        ReportViewGrid.DataBind()

    End Sub

    Private Sub PageHitsByFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PageHitsByFrequency.Click

        Dim objData As DataTable

        'Run the report
        objData = objDatabase.RunReport("PageHitsByFrequency", TableNameField.Text.Trim, dtmStartDate, dtmEndDate)

        ReportTitle.InnerText = "Most Frequently Requested Pages from " & dtmStartDate.ToShortDateString & " to " & dtmEndDate.ToShortDateString
        ReportSelection.Visible = False
        ReportView.Visible = True
        ReportViewGrid.DataSource = objData
        ReportViewGrid.DataBind()

    End Sub

End Class
