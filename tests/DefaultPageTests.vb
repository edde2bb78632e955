Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Drives default.aspx over HTTP through the shared WebSite helper, adding Sites rows first and
''' then reading the returned HTML. The private helpers find a site's grid row by its link to
''' sources.aspx and pull out that row's check box. That lets a test ask whether the box is ticked,
''' or get the form name to post for it. ShowMachine posts the machine box with its button, which
''' the two postback tests use to bring another machine's sites onto the page. Dispose hands cleanup
''' to the helper, which deletes the rows each test added.
''' </summary>
Public Class DefaultPageTests
    Implements IDisposable

    Private ReadOnly objSite As New WebSite

    ''' <summary>
    ''' The check box of the grid row whose name links to the site's sources page.
    ''' </summary>
    Private Shared Function RowCheckBox(ByVal html As String, ByVal siteID As Guid) As String
        ' Singleline lets .*? cross line breaks, and the lazy match takes the first input tag
        ' after this site's link, so the row's check box must follow its link.
        Dim objRow = Regex.Match(html, "sources\.aspx\?ID=" & siteID.ToString() & """>.*?(<input[^>]*>)", RegexOptions.Singleline)
        ' A missing row fails here with the ID in the message, rather than later as an
        ' empty-string comparison.
        Assert.True(objRow.Success, "no row links to sources.aspx?ID=" & siteID.ToString())
        Return objRow.Groups(1).Value
    End Function

    Private Shared Function Ticked(ByVal html As String, ByVal siteID As Guid) As Boolean
        ' Any tag with a checked attribute counts as ticked, whatever its value.
        Return RowCheckBox(html, siteID).Contains("checked=")
    End Function

    Private Shared Function CheckBoxName(ByVal html As String, ByVal siteID As Guid) As String
        ' PostBack keys ticked boxes by field name, so the tests need this to tick or untick a
        ' row; it is empty if the tag has no name.
        Return Regex.Match(RowCheckBox(html, siteID), "name=""([^""]+)""").Groups(1).Value
    End Function

    Private Function ShowMachine(ByVal machineName As String) As String
        ' Loads a fresh page so the post carries its hidden state, then sets the machine box and
        ' clicks Update Machine.
        Return objSite.PostBack("default.aspx", objSite.Page("default.aspx"), "MachineNameField", machineName, "UpdateMachine", "Update Machine")
    End Function

    <Fact>
    Public Sub FirstLoadListsThisMachinesSitesWithTicksAndLinks()
        ' Both rows use this host's own name, which the first load shows without any post.
        Dim objRegistered = objSite.AddSite(Environment.MachineName, 1, "First Test Site", True)
        Dim objUnregistered = objSite.AddSite(Environment.MachineName, 2, "Second Test Site", False)

        Dim strHtml = objSite.Page("default.aspx")

        Assert.Contains("sources.aspx?ID=" & objRegistered.ToString() & """>First Test Site</a>", strHtml)
        Assert.True(Ticked(strHtml, objRegistered))
        Assert.False(Ticked(strHtml, objUnregistered))
    End Sub

    <Fact>
    Public Sub UpdateMachineListsThatMachinesSitesOrGoesBackInRed()
        ' A unique machine name keeps this test's rows apart from other runs and from real sites.
        Dim strMachine = "test-" & Guid.NewGuid().ToString("N")
        Dim objSiteID = objSite.AddSite(strMachine, 1, "Other Machine Site", False)

        Dim strHtml = ShowMachine(strMachine)
        Assert.False(Ticked(strHtml, objSiteID))
        ' A black label marks a lookup that succeeded.
        Assert.Contains("color:Black", strHtml)

        ' PostgreSQL text holds no NUL, so binding for this name fails.
        strHtml = objSite.PostBack("default.aspx", strHtml, "MachineNameField", "bad" & ChrW(0), "UpdateMachine", "Update Machine")
        ' After the failed lookup the label turns red, the previous machine stays in a hidden
        ' field, and that machine's rows are still listed.
        Assert.Contains("color:Red", strHtml)
        Assert.Contains("type=""hidden"" value=""" & strMachine & """", strHtml)
        Assert.False(Ticked(strHtml, objSiteID))
    End Sub

    <Fact>
    Public Sub UpdateRegistrationsUsesTheTicksAndTheBoundMachine()
        Dim strMachine = "test-" & Guid.NewGuid().ToString("N")
        Dim objWasRegistered = objSite.AddSite(strMachine, 1, "Was Registered", True)
        ' Index 7 is checked later to show that registering writes the row's own SiteIndex.
        Dim objToRegister = objSite.AddSite(strMachine, 7, "To Register", False)
        Dim strHtml = ShowMachine(strMachine)

        ' Untick the first row, tick the second, and edit the machine box without applying it.
        strHtml = objSite.PostBack("default.aspx", strHtml, CheckBoxName(strHtml, objWasRegistered), Nothing,
            CheckBoxName(strHtml, objToRegister), "on", "MachineNameField", "elsewhere", "UpdateRegistrations", "Update Registrations")

        ' Unticking the box clears Registered for the row that had it.
        Assert.Equal(False, objSite.Scalar("SELECT Registered FROM Sites WHERE SiteID = @p0", objWasRegistered))
        ' The query returns a value only for a registered row with index 7, and it must be the
        ' machine shown before, not "elsewhere", since the edited box was never applied.
        Assert.Equal(strMachine, objSite.Scalar("SELECT MachineName FROM Sites WHERE SiteID = @p0 AND Registered AND SiteIndex = 7", objToRegister))
        Assert.False(Ticked(strHtml, objWasRegistered))
        Assert.True(Ticked(strHtml, objToRegister))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the Sites rows this test added.
        objSite.Dispose()
    End Sub

End Class
