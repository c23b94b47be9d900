Imports System.Net.Sockets

Namespace Passwordstate

    Public Class Host
        ' "All Host Types" and empty lists filter nothing; siteID "" is every site, "0" is Internal.
        Public Shared Function QueryHosts(searchType As String, hostName As String, hostType As String, operatingSystems As String, databaseServerTypes As String, showAllHosts As String, siteID As String) As DataTable
            ' Aliases are quoted so PostgreSQL keeps their case for callers reading the columns by
            ' name, and COALESCE shows Internal where SiteID matches no site, such as 0. strpos on
            ' lowered text makes the name a case-insensitive substring match, so "HOST" finds
            ' localhost and an empty name finds every host; the comma lists match whole names
            ' only.
            Return Query("SELECT h.HostID AS ""HostID"", h.HostName AS ""HostName"", h.HostType AS ""HostType"", h.OperatingSystem AS ""OperatingSystem"", " &
                         "h.DatabaseServerType AS ""DatabaseServerType"", h.SiteID AS ""SiteID"", COALESCE(s.SiteLocation, 'Internal') AS ""SiteLocation"", " &
                         "h.Unmanaged AS ""Unmanaged"", h.RemoteConnectionPortNumber AS ""RemoteConnectionPortNumber"", h.HeartbeatStatus AS ""HeartbeatStatus"", " &
                         "h.HeartbeatSuccess AS ""HeartbeatSuccess"", h.Notes AS ""Notes"", h.DailyPollSchedule AS ""DailyPollSchedule"" " &
                         "FROM Hosts h LEFT JOIN SiteLocations s ON s.SiteID = h.SiteID " &
                         "WHERE strpos(lower(h.HostName), lower(@HostName)) > 0 AND (@HostType = 'All Host Types' OR h.HostType = @HostType) " &
                         "AND (@OperatingSystems = '' OR h.OperatingSystem = ANY (string_to_array(@OperatingSystems, ','))) " &
                         "AND (@DatabaseServerTypes = '' OR h.DatabaseServerType = ANY (string_to_array(@DatabaseServerTypes, ','))) " &
                         "AND (@ShowAllHosts = 'True' OR NOT h.Unmanaged) AND (@SiteID = '' OR h.SiteID::text = @SiteID) ORDER BY h.HostName",
                         "HostName", hostName, "HostType", hostType, "OperatingSystems", operatingSystems, "DatabaseServerTypes", databaseServerTypes,
                         "ShowAllHosts", showAllHosts, "SiteID", siteID)
        End Function

        ' A TCP connect to the host's port, given up after three seconds.
        Public Shared Function HostOnline(hostName As String, portNumber As String) As Boolean
            Using client As New TcpClient()
                Try
                    ' Wait returns False if the connect is still pending after 3000 ms; a refused
                    ' or unresolved connect faults the task, and Wait rethrows that as an
                    ' AggregateException, which also counts as offline.
                    Return client.ConnectAsync(hostName, portNumber).Wait(3000)
                Catch ex As AggregateException
                    Return False
                End Try
            End Using
        End Function

        Public Shared Sub ReportSuccessfulHeartbeat(hostID As String)
            ' CInt throws on a non-numeric ID before any query runs; only success stamps
            ' HeartbeatSuccess with the database's now(), so a failure keeps the last successful
            ' time.
            Execute("UPDATE Hosts SET HeartbeatStatus = 'Success', HeartbeatSuccess = now() WHERE HostID = @HostID", "HostID", CInt(hostID))
        End Sub

        Public Shared Sub ReportFailedHeartbeat(hostID As String)
            Execute("UPDATE Hosts SET HeartbeatStatus = 'Failed' WHERE HostID = @HostID", "HostID", CInt(hostID))
        End Sub

        ' unmanaged is the status that the grid shows; the host gets the other one.
        Public Shared Sub ToggleManagedStatusForHost(hostID As String, hostName As String, unmanaged As String)
            ' Example: a host that the grid shows as managed passes "False", so the row gets
            ' Unmanaged = true whatever it held.
            Execute("UPDATE Hosts SET Unmanaged = NOT @Unmanaged WHERE HostID = @HostID", "Unmanaged", CBool(unmanaged), "HostID", CInt(hostID))
        End Sub

        ' In use while a password record names the host.
        Public Shared Function HostInUse(hostID As String) As Boolean
            ' The match is on HostName text rather than an ID, so a password record is counted
            ' only while its host name equals the host's.
            Return Execute("SELECT COUNT(*) FROM Passwords p JOIN Hosts h ON h.HostName = p.HostName WHERE h.HostID = @HostID", "HostID", CInt(hostID)) > 0
        End Function

        Public Shared Sub DeleteHost(hostID As String, hostName As String)
            ' Deletes the row by ID alone; whether the host is still in use is checked by
            ' HostInUse, not here.
            Execute("DELETE FROM Hosts WHERE HostID = @HostID", "HostID", CInt(hostID))
        End Sub
    End Class

End Namespace
