Imports Npgsql

Namespace WebLogDataAccess

    ''' <summary>
    ''' Data access for the pages: the Sites and LogSources tables and the stored reports of
    ''' WebLog.sql. Every call opens its own connection and closes it before returning.
    ''' </summary>
    Public Class Database

        Private strConnection As String

        Public Sub New(ByVal connection As String)
            strConnection = connection
        End Sub

        ''' <summary>
        ''' The hosted sites of one machine: SiteID, SiteIndex, SiteName and Registered.
        ''' </summary>
        Public Function GetAvailableSites(ByVal machineName As String) As DataTable
            Return Fill(CommandType.Text, "SELECT SiteID, SiteIndex, SiteName, Registered FROM Sites " & _
                "WHERE MachineName = @MachineName ORDER BY SiteIndex", _
                New NpgsqlParameter("MachineName", machineName))
        End Function

        Public Sub RegisterSite(ByVal siteID As Guid, ByVal machineName As String, ByVal siteIndex As Short)
            Execute("UPDATE Sites SET MachineName = @MachineName, SiteIndex = @SiteIndex, Registered = TRUE " & _
                "WHERE SiteID = @SiteID", New NpgsqlParameter("SiteID", siteID), _
                New NpgsqlParameter("MachineName", machineName), New NpgsqlParameter("SiteIndex", siteIndex))
        End Sub

        Public Sub UnregisterSite(ByVal siteID As Guid)
            Execute("UPDATE Sites SET Registered = FALSE WHERE SiteID = @SiteID", New NpgsqlParameter("SiteID", siteID))
        End Sub

        ''' <summary>
        ''' The name of the log table that the reports read for this site.
        ''' </summary>
        Public Function GetSiteTable(ByVal siteID As Guid) As String
            Return Fill(CommandType.Text, "SELECT TableName FROM Sites WHERE SiteID = @SiteID", _
                New NpgsqlParameter("SiteID", siteID)).Rows(0)("TableName")
        End Function

        ''' <summary>
        ''' The site's log files, in the column FilePath.
        ''' </summary>
        Public Function GetLogSources(ByVal siteID As Guid) As DataTable
            Return Fill(CommandType.Text, "SELECT FilePath FROM LogSources WHERE SiteID = @SiteID ORDER BY FilePath", _
                New NpgsqlParameter("SiteID", siteID))
        End Function

        ''' <summary>
        ''' Runs the stored report of that name over the log table for the range and returns its rows.
        ''' </summary>
        Public Function RunReport(ByVal reportName As String, ByVal tableName As String, ByVal startDate As Date, ByVal endDate As Date) As DataTable
            Return Fill(CommandType.StoredProcedure, reportName, New NpgsqlParameter("TableName", tableName), _
                New NpgsqlParameter("StartDate", startDate), New NpgsqlParameter("EndDate", endDate))
        End Function

        Private Function Fill(ByVal objType As CommandType, ByVal strCommand As String, ByVal ParamArray objParameters() As NpgsqlParameter) As DataTable
            Dim objData As New DataTable
            Using objConnection As New NpgsqlConnection(strConnection)
                Dim objCommand As New NpgsqlCommand(strCommand, objConnection)
                objCommand.CommandType = objType
                objCommand.Parameters.AddRange(objParameters)
                Dim objAdapter As New NpgsqlDataAdapter(objCommand)
                objAdapter.Fill(objData)
            End Using
            Return objData
        End Function

        Private Sub Execute(ByVal strCommand As String, ByVal ParamArray objParameters() As NpgsqlParameter)
            Using objConnection As New NpgsqlConnection(strConnection)
                objConnection.Open()
                Dim objCommand As New NpgsqlCommand(strCommand, objConnection)
                objCommand.Parameters.AddRange(objParameters)
                objCommand.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
