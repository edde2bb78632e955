Imports System.Data.SqlClient

''' <summary>
''' Lists a site's log files and links to the reports for that site.
''' </summary>
Public Class Sources
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LogSourcesGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ViewReports As System.Web.UI.WebControls.HyperLink

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objDatabase As New WebLogDataAccess.Database(Application("Connection").ToString)
        Dim objSiteID As New Guid

        If Not Page.IsPostBack Then
            ' On first load, a missing or malformed ID sends the user back to default.aspx, and
            ' Redirect with True ends the request.
            If Request.QueryString("ID") <> Nothing Then
                Try
                    objSiteID = New Guid(Request.QueryString("ID"))
                Catch
                    Response.Redirect("default.aspx", True)
                End Try
            Else
                'No site (guid) Id was passed to this page.
                Response.Redirect("default.aspx", True)
            End If
        Else
            ' Not guarded here, because the first load already checked the ID.
            objSiteID = New Guid(Request.QueryString("ID"))
        End If

        ViewReports.NavigateUrl = "reports.aspx?ID=" & Server.UrlEncode(objSiteID.ToString)

        ' Binds on every request, so the paging handler's DataBind has a data source.
        LogSourcesGrid.DataSource = objDatabase.GetLogSources(objSiteID)
        LogSourcesGrid.DataBind()

    End Sub

    Private Sub LogSourcesGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles LogSourcesGrid.PageIndexChanged
        'Make sure that the index is in range
        If e.NewPageIndex < LogSourcesGrid.PageCount Then
            'The index is in range
            LogSourcesGrid.CurrentPageIndex = e.NewPageIndex
        End If
        'Rebind the data
        LogSourcesGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Called from the grid markup for each row; returns only the file name, for example
    ''' "C:\logs\site1.log" gives "site1.log".
    ''' </summary>
    Protected Function GetFileName(ByVal item As Object) As String
        Return System.IO.Path.GetFileName(CType(item, DataRowView).Row("FilePath"))
    End Function
End Class
