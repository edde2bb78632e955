Imports System.Web.UI.WebControls

''' <summary>
''' Page that lists the hosted sites for one machine name and lets the user register or unregister
''' each site for that machine.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created anew in Page_Load on every request, so no database object is carried between
    ''' postbacks.
    ''' </summary>
    Private objDatabase As WebLogDataAccess.Database

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents SiteID As System.Web.UI.WebControls.Label
    Protected WithEvents SiteIndex As System.Web.UI.WebControls.Label
    Protected WithEvents MachineNameField As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the machine name the grid was last bound to; it survives postbacks and is the name
    ''' used for registrations, not the text box.
    ''' </summary>
    Protected WithEvents OldMachineNameField As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents UpdateMachine As System.Web.UI.WebControls.Button
    Protected WithEvents AvailableSitesGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents UpdateRegistrations As System.Web.UI.WebControls.Button
    Protected WithEvents Registered As System.Web.UI.WebControls.CheckBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Application("Connection") is filled in Application_Start; if it is Nothing, ToString
        ' throws before anything is bound.
        objDatabase = New WebLogDataAccess.Database(Application("Connection").ToString)

        ' Only the first request seeds the fields and binds the grid; on postback the click
        ' handlers read the grid rows posted back.
        If Not Page.IsPostBack Then
            'Retrieve current machine name
            OldMachineNameField.Value = Environment.MachineName
            'Rebind the list of available sites to this machine
            ReBind()
            'Initialize the machine name field
            MachineNameField.Text = OldMachineNameField.Value
        End If

    End Sub
    ''' <summary>
    ''' Each row is written with its own call, so rows handled before a failing row stay changed.
    ''' </summary>
    Private Sub UpdateRegistrations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateRegistrations.Click

        Trace.Write("UpdateRegistrations_Click", "Called")

        Dim objRow As DataGridItem
        Dim blnRegistered As Boolean
        Dim strSiteID As String, strMachine As String, strSiteIndex As String
        Dim shtSiteIndex As Short, objSiteID As Guid

        For Each objRow In AvailableSitesGrid.Items
            'Get the row data
            blnRegistered = CType(objRow.Cells(2).FindControl("Registered"), CheckBox).Checked
            ' The label text must be a GUID, or New Guid throws and the loop stops.
            strSiteID = CType(objRow.Cells(0).FindControl("SiteID"), Label).Text.Trim()
            ' Short.Parse throws unless the text is a whole number from -32768 to 32767.
            strSiteIndex = CType(objRow.Cells(0).FindControl("SiteIndex"), Label).Text.Trim()
            objSiteID = New Guid(strSiteID)
            ' Uses the name the grid was bound for, so an unapplied edit in the text box has no
            ' effect here.
            strMachine = OldMachineNameField.Value
            shtSiteIndex = Short.Parse(strSiteIndex)

            'Register or unregister this site as needed
            If blnRegistered Then
                objDatabase.RegisterSite(objSiteID, strMachine, shtSiteIndex)
            Else
                objDatabase.UnregisterSite(objSiteID)
            End If
        Next

        'Rebind the list of available sites to this machine
        ReBind()

    End Sub

    ''' <summary>
    ''' Switches to the typed machine name; if binding fails, it returns to the previous name and
    ''' shows the text in red.
    ''' </summary>
    Private Sub UpdateMachine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpdateMachine.Click

        ' Saved before the hidden field is overwritten, so the Catch can restore it.
        Dim strPreviousName As String = OldMachineNameField.Value

        'Change to the machine name in the text box field
        OldMachineNameField.Value = MachineNameField.Text

        'Rebind to retrieve the list of sites associated with this new machine name
        Try
            'Rebind the list of available sites to this machine
            ReBind()
            'Everything went correctly the text should be displayed in black
            MachineNameField.ForeColor = System.Drawing.Color.Black
        Catch
            'Problem changing the machine name, reset the variables back
            OldMachineNameField.Value = strPreviousName
            'Rebind acording to the old machine name
            ReBind()
            'Text should be displayed in red
            MachineNameField.ForeColor = System.Drawing.Color.Red
        End Try

    End Sub

    ''' <summary>
    ''' Binds for the hidden field's value, so callers set that field first.
    ''' </summary>
    Private Sub ReBind()
        AvailableSitesGrid.DataSource = objDatabase.GetAvailableSites(OldMachineNameField.Value)
        AvailableSitesGrid.DataBind()
    End Sub

End Class
