Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Tests sources.aspx for one registered site, created with the instance. ShowFiles inserts
''' LogSources rows for that site and then loads the page, so each test sees only the files it
''' added. The pager test reads the page-two link's postback target and posts it back. Pages without
''' a valid ID must redirect to default.aspx, which the raw Get can see because the helper does not
''' follow redirects.
''' </summary>
Public Class SourcesTests
    Implements IDisposable

    Private ReadOnly objSite As New WebSite
    Private ReadOnly objSiteID As Guid = objSite.AddSite("test-sources", 1, "Sources Site", True)

    Private Function ShowFiles(ByVal ParamArray paths() As String) As String
        For Each strPath In paths
            ' Columns in order: site ID, then file path.
            objSite.Execute("INSERT INTO LogSources VALUES (@p0, @p1)", objSiteID, strPath)
        Next
        Return objSite.Page("sources.aspx?ID=" & objSiteID.ToString())
    End Function

    <Fact>
    Public Sub ListsFileNamesOnlyAndLinksToTheReports()
        Dim strHtml = ShowFiles("C:\logs\site1.log")

        Assert.Contains("<td>site1.log</td>", strHtml)
        ' Only the name part of each path is shown.
        Assert.DoesNotContain("C:\logs", strHtml)
        Assert.Contains("href=""reports.aspx?ID=" & objSiteID.ToString() & """", strHtml)
    End Sub

    <Fact>
    Public Sub PagerShowsTheNextPageOfFiles()
        Dim strHtml = ShowFiles("C:\logs\file1.log", "C:\logs\file2.log", "C:\logs\file3.log", "C:\logs\file4.log",
            "C:\logs\file5.log", "C:\logs\file6.log", "C:\logs\file7.log")
        Assert.Contains("file5.log", strHtml)
        ' The first page shows file5 but not file6, so the grid holds five files a page.
        Assert.DoesNotContain("file6.log", strHtml)

        ' Takes the event target from the __doPostBack link whose text is 2; its quotes appear
        ' HTML-encoded as &#39;.
        Dim strPager = Regex.Match(strHtml, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">2<").Groups(1).Value
        ' Posting that target with the page's hidden state acts like clicking the link.
        strHtml = objSite.PostBack("sources.aspx?ID=" & objSiteID.ToString(), strHtml, "__EVENTTARGET", strPager)

        Assert.Contains("file6.log", strHtml)
        Assert.Contains("file7.log", strHtml)
        Assert.DoesNotContain("file1.log", strHtml)
    End Sub

    <Theory>
    <InlineData("sources.aspx")>
    <InlineData("sources.aspx?ID=not-a-guid")>
    Public Sub MissingOrMalformedIDGoesToDefault(ByVal path As String)
        Dim objResponse = objSite.Get(path)

        ' The 302 is returned as is, not followed.
        Assert.Equal(HttpStatusCode.Found, objResponse.StatusCode)
        Assert.EndsWith("default.aspx", objResponse.Headers.Location.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objSite.Dispose()
    End Sub

End Class
