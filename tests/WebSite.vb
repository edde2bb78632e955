Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

''' <summary>
''' Reaches the running site over HTTP and makes the tests' own rows in its database; the rows go
''' again on Dispose.
''' </summary>
Public Class WebSite
    Implements IDisposable

    ''' <summary>
    ''' The base address comes from an environment variable, with a local default when it is unset.
    ''' </summary>
    Private Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("WEBLOG_URL"), "http://127.0.0.1:8080/")
    Private Const Connection As String = "Host=127.0.0.1;Database=weblog;Username=weblog;Password=weblog"
    ''' <summary>
    ''' With redirects off, Get returns a 302 itself for the tests to inspect.
    ''' </summary>
    Private ReadOnly objClient As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Url)}
    ''' <summary>
    ''' Every SiteID added, for Dispose to delete.
    ''' </summary>
    Private ReadOnly lstSites As New List(Of Guid)

    Public Function [Get](ByVal path As String) As HttpResponseMessage
        Return objClient.GetAsync(path).Result
    End Function

    Public Function Page(ByVal path As String) As String
        Return ReadPage([Get](path))
    End Function

    Private Shared Function ReadPage(ByVal response As HttpResponseMessage) As String
        Dim strHtml = response.Content.ReadAsStringAsync().Result
        ' Fails the test with the page body as its message unless the status is a success.
        Assert.True(response.IsSuccessStatusCode, strHtml)
        Return strHtml
    End Function

    ''' <summary>
    ''' Posts the form of the page as a browser does: its hidden and text fields and ticked boxes,
    ''' with the given fields changed, such as the button clicked. A value of Nothing leaves a field out.
    ''' </summary>
    Public Function PostBack(ByVal path As String, ByVal html As String, ByVal ParamArray fields() As String) As String
        Dim dicForm As New Dictionary(Of String, String)
        ' Later inputs with the same name overwrite earlier ones.
        For Each objInput As Match In Regex.Matches(html, "<input[^>]*>")
            Dim dicAttributes As New Dictionary(Of String, String)
            ' Only double-quoted attributes are read, and their values are HTML-decoded as a
            ' browser would.
            For Each objAttribute As Match In Regex.Matches(objInput.Value, "(\w+)=""([^""]*)""")
                dicAttributes(objAttribute.Groups(1).Value) = Net.WebUtility.HtmlDecode(objAttribute.Groups(2).Value)
            Next
            ' Every input must carry a type, or the lookup throws. Submit buttons are skipped, so
            ' a button is posted only when listed in fields.
            Select Case dicAttributes("type")
                Case "hidden", "text"
                    dicForm(dicAttributes("name")) = If(dicAttributes.ContainsKey("value"), dicAttributes("value"), "")
                Case "checkbox"
                    ' Only ticked boxes are sent, as a browser does.
                    If dicAttributes.ContainsKey("checked") Then dicForm(dicAttributes("name")) = "on"
            End Select
        Next
        ' Fields come as name and value pairs, so the array needs an even length.
        For i = 0 To fields.Length - 1 Step 2
            ' Nothing drops a field, which is how a test unticks a box.
            If fields(i + 1) Is Nothing Then dicForm.Remove(fields(i)) Else dicForm(fields(i)) = fields(i + 1)
        Next
        Return ReadPage(objClient.PostAsync(path, New FormUrlEncodedContent(dicForm)).Result)
    End Function

    Public Function AddSite(ByVal machineName As String, ByVal siteIndex As Short, ByVal siteName As String, ByVal registered As Boolean, Optional ByVal tableName As String = "none") As Guid
        Dim objSiteID = Guid.NewGuid()
        lstSites.Add(objSiteID)
        ' Values bind in Sites column order: ID, machine, index, name, table, registered.
        Execute("INSERT INTO Sites VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", objSiteID, machineName, siteIndex, siteName, tableName, registered)
        Return objSiteID
    End Function

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using objConnection As New NpgsqlConnection(Connection)
            objConnection.Open()
            Dim objCommand As New NpgsqlCommand(sql, objConnection)
            For i = 0 To values.Length - 1
                ' Parameters are named p0, p1 and so on, matching @p0 and onward in the SQL.
                objCommand.Parameters.AddWithValue("p" & i, values(i))
            Next
            ' Returns the first column of the first row, or Nothing when the statement returns no
            ' rows.
            Return objCommand.ExecuteScalar()
        End Using
    End Function

    Public Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Scalar(sql, values)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each objSiteID In lstSites
            ' A site's log sources are deleted before its Sites row.
            Execute("DELETE FROM LogSources WHERE SiteID = @p0", objSiteID)
            Execute("DELETE FROM Sites WHERE SiteID = @p0", objSiteID)
        Next
        objClient.Dispose()
    End Sub

End Class
