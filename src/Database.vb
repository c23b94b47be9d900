Imports System.Configuration
Imports Npgsql

Namespace Passwordstate

    ' Runs the data classes' SQL on the database named in web.config; parameters come as name, value pairs.
    Friend Module Database
        ''' <summary>
        ''' Fill opens and closes the connection itself, while the Using disposes both the command
        ''' and the connection that CreateCommand made for it.
        ''' </summary>
        Friend Function Query(sql As String, ParamArray parameters() As Object) As DataTable
            Dim dt As New DataTable
            Using command = CreateCommand(sql, parameters), connection = command.Connection
                Call New NpgsqlDataAdapter(command).Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns the first column of the first row, or Nothing when there is none; callers
        ''' compare COUNT results with &gt; 0 and ignore the result for UPDATE, DELETE and upserts.
        ''' </summary>
        Friend Function Execute(sql As String, ParamArray parameters() As Object) As Object
            Using command = CreateCommand(sql, parameters), connection = command.Connection
                connection.Open()
                Return command.ExecuteScalar()
            End Using
        End Function

        Private Function CreateCommand(sql As String, parameters() As Object) As NpgsqlCommand
            Dim command As New NpgsqlCommand(sql, New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Database").ConnectionString))
            For i = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            Return command
        End Function
    End Module

    Public Class SiteLocation
        Public Shared Function QuerySiteLocations(searchType As String()) As DataTable
            Return Query("SELECT SiteID, SiteLocation FROM SiteLocations ORDER BY SiteLocation")
        End Function
    End Class

    Public Class HostType
        Public Shared Function QueryHostTypes(hostTypes As String()) As DataTable
            Return Query("SELECT HostTypeID, HostType FROM HostTypes ORDER BY HostType")
        End Function
    End Class

    Public Class OperatingSystem
        ' All host types when hostTypeID is "". Sorted by name, so that a system of several host types stands together.
        Public Shared Function QueryOperatingSystems(hostTypeID As String, searchType As String) As DataTable
            ' The filter is passed as text and compared with the ID cast to text, so "" takes the
            ' first branch and returns every row, while "3" matches HostTypeID 3 only.
            Return Query("SELECT OperatingSystem FROM OperatingSystems WHERE @HostTypeID = '' OR HostTypeID::text = @HostTypeID ORDER BY OperatingSystem", "HostTypeID", hostTypeID)
        End Function
    End Class

    Public Class FeaturePermission
        Public Shared Function QueryFeaturesAccess(feature As String, userID As String) As Boolean
            ' COUNT(*) comes back as a Long, so a single matching row for this feature and user is
            ' enough to grant access.
            Return Execute("SELECT COUNT(*) FROM FeaturePermissions WHERE Feature = @Feature AND UserID = @UserID", "Feature", feature, "UserID", userID) > 0
        End Function
    End Class

    ' A grid's paging and page size, kept per signed-in user and screen resolution.
    Public Class GridSetting
        Public Shared Sub LoadGridSettings(gridName As String, screenResolution As String, grid As Telerik.Web.UI.RadGrid)
            Dim dt = Query("SELECT AllowPaging, PageSize FROM GridSettings WHERE UserID = @UserID AND GridName = @GridName AND ScreenResolution = @ScreenResolution",
                           "UserID", HttpContext.Current.Session("UserID"), "GridName", gridName, "ScreenResolution", screenResolution)
            ' With no saved row the grid keeps the paging it already has; the upsert's conflict
            ' key on user, grid and resolution lets at most one row match.
            For Each row As DataRow In dt.Rows
                grid.AllowPaging = row("AllowPaging")
                grid.PageSize = row("PageSize")
            Next
        End Sub

        Public Shared Sub SaveGridSettings(gridName As String, screenResolution As String, grid As Telerik.Web.UI.RadGrid, action As String)
            ' Inserts the row the first time, and afterwards overwrites AllowPaging and PageSize
            ' of the same user, grid and resolution.
            Execute("INSERT INTO GridSettings (UserID, GridName, ScreenResolution, AllowPaging, PageSize) VALUES (@UserID, @GridName, @ScreenResolution, @AllowPaging, @PageSize) " &
                    "ON CONFLICT (UserID, GridName, ScreenResolution) DO UPDATE SET AllowPaging = EXCLUDED.AllowPaging, PageSize = EXCLUDED.PageSize",
                    "UserID", HttpContext.Current.Session("UserID"), "GridName", gridName, "ScreenResolution", screenResolution, "AllowPaging", grid.AllowPaging, "PageSize", grid.PageSize)
        End Sub
    End Class

End Namespace
