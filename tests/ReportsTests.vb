Imports Xunit

''' <summary>
''' Checks reports.aspx against a private log table made for each test instance, with a Sites row
''' pointing at it. The table holds four March rows and one February row, so a run over 3/1/2026 to
''' 3/10/2026 must show March data and leave the February client out. RunReport loads the page,
''' confirms it names the table, then posts both date boxes with the chosen report button.
''' AssertInOrder checks that the returned texts appear in sequence. Dispose removes the site rows
''' before dropping the table.
''' </summary>
Public Class ReportsTests
    Implements IDisposable

    Private ReadOnly objSite As New WebSite
    ''' <summary>
    ''' A unique name per instance, so tests never share log rows.
    ''' </summary>
    Private ReadOnly strTable As String = "log_" & Guid.NewGuid().ToString("N")
    Private ReadOnly strPath As String

    ''' <summary>
    ''' A log table with four rows from 3/1/2026 to 3/9/2026 and one, from 127.0.0.3, in February.
    ''' </summary>
    Public Sub New()
        objSite.Execute("CREATE TABLE " & strTable & " (LogTime timestamp, ClientIP text, UserAgent text, UriStem text)")
        objSite.Execute("INSERT INTO " & strTable & " VALUES " &
            "('2026-03-01 09:00', '127.0.0.1', 'Mozilla', '/index.htm'), ('2026-03-05 10:00', '127.0.0.1', 'Mozilla', '/index.htm'), " &
            "('2026-03-05 11:00', '127.0.0.2', 'curl', '/setup.EXE'), ('2026-03-09 12:00', '127.0.0.1', 'Mozilla', '/bin/tool.dll'), " &
            "('2026-02-01 08:00', '127.0.0.3', 'Outsider', '/old.exe')")
        ' The table name is stored on the site row, which is how the page finds this table.
        strPath = "reports.aspx?ID=" & objSite.AddSite("test-reports", 1, "Reports Site", True, strTable).ToString()
    End Sub

    Private Function RunReport(ByVal button As String, ByVal startDate As String, ByVal endDate As String) As String
        Dim strHtml = objSite.Page(strPath)
        ' The page names the site's table before any report runs.
        Assert.Contains(">" & strTable & "<", strHtml)
        ' Each report button is posted with the value Run.
        Return objSite.PostBack(strPath, strHtml, "StartDateField", startDate, "EndDateField", endDate, button, "Run")
    End Function

    ''' <summary>
    ''' Each text is on the page, in the order given.
    ''' </summary>
    Private Shared Sub AssertInOrder(ByVal html As String, ByVal ParamArray texts() As String)
        ' Starting at -1 lets the first text sit at index 0.
        Dim intLast = -1
        For Each strText In texts
            ' Uses each text's first occurrence; a missing text gives -1, which is never above
            ' intLast. For example, texts found at 10 and then 5 fail on the second.
            Dim intAt = html.IndexOf(strText)
            Assert.True(intAt > intLast, strText & " is missing or out of order")
            intLast = intAt
        Next
    End Sub

    <Fact>
    Public Sub HitsByClientCountsEachClientWithItsDomain()
        Dim strHtml = RunReport("HitsByClient", "3/1/2026", "3/10/2026")

        ' The busier client comes first, and its domain shows as localhost.
        AssertInOrder(strHtml, ">Hits By Client from 3/1/2026 to 3/10/2026<", "<td>127.0.0.1</td><td>localhost</td><td>3</td>", "<td>127.0.0.2</td>")
        Assert.DoesNotContain("127.0.0.3", strHtml)
    End Sub

    ''' <summary>
    ''' Each case lists the texts that must appear, in order, then the texts that must be absent,
    ''' both split on the pipe. The executables case expects the .EXE and .dll paths but no .htm,
    ''' while /old.exe is left out by its February date.
    ''' </summary>
    <Theory>
    <InlineData("HitsByUserAgent", ">Hits By User Agent from 3/1/2026 to 3/10/2026<|<td>Mozilla</td><td>3</td>|<td>curl</td><td>1</td>", "Outsider")>
    <InlineData("RequestsForExecutables", ">Requests for Executables from 3/1/2026 to 3/10/2026<|<td>127.0.0.2</td><td>/setup.EXE</td>|<td>/bin/tool.dll</td>", "/index.htm|/old.exe")>
    <InlineData("PageHitsByFrequency", ">Most Frequently Requested Pages from 3/1/2026 to 3/10/2026<|<td>/index.htm</td><td>2</td>|<td>/bin/tool.dll</td><td>1</td>", "/old.exe")>
    Public Sub ReportShowsItsRowsInTheRangeOnly(ByVal button As String, ByVal shown As String, ByVal left As String)
        Dim strHtml = RunReport(button, "3/1/2026", "3/10/2026")

        AssertInOrder(strHtml, shown.Split("|"c))
        For Each strText In left.Split("|"c)
            Assert.DoesNotContain(strText, strHtml)
        Next
    End Sub

    <Fact>
    Public Sub BlankDatesMeanNoBoundAndAReversedRangeIsSwapped()
        ' Blank boxes give the widest range, which takes in the February row.
        Dim strHtml = RunReport("HitsByUserAgent", "", "")
        Assert.Contains(">Hits By User Agent from 1/1/1753 to 12/31/9999<", strHtml)
        Assert.Contains("<td>Outsider</td>", strHtml)

        ' The start is after the end; the title shows the dates swapped, and February stays out.
        strHtml = RunReport("HitsByUserAgent", "3/10/2026", "3/1/2026")
        Assert.Contains(">Hits By User Agent from 3/1/2026 to 3/10/2026<", strHtml)
        Assert.DoesNotContain("Outsider", strHtml)
    End Sub

    <Fact>
    Public Sub ReturnShowsTheSelectionWithAnUnreadableDateCleared()
        ' An unreadable start date is treated like a blank one, so the February row is back in.
        Dim strHtml = RunReport("HitsByUserAgent", "not a date", "3/10/2026")
        Assert.Contains(">Hits By User Agent from 1/1/1753 to 3/10/2026<", strHtml)
        Assert.Contains("<td>Outsider</td>", strHtml)

        ' The posted form keeps the date fields from the report page.
        strHtml = objSite.PostBack(strPath, strHtml, "ReturnHomeButton", "Return")

        Assert.Contains("name=""HitsByClient""", strHtml)
        Assert.DoesNotContain("ReportTitle", strHtml)
        Assert.Contains("type=""text"" name=""StartDateField""", strHtml)
        ' On the selection form the start box has no value, while the end date keeps its value.
        Assert.Contains("type=""text"" value=""3/10/2026"" name=""EndDateField""", strHtml)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objSite.Dispose()
        ' Dropped after the helper has deleted the site row that names this table.
        objSite.Execute("DROP TABLE " & strTable)
    End Sub

End Class
