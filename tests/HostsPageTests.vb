Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

' Each test starts from the schema in src/ with three hosts, then drives the served page.
Public Class HostsPageTests
    ''' <summary>
    ''' xUnit makes a new instance per test, so every test starts here: DROP OWNED removes all the
    ''' test user's objects, the schema is rebuilt from the source tree four folders above the build
    ''' output, and localhost, winbox and remote1 are seeded.
    ''' </summary>
    Public Sub New()
        Sql("DROP OWNED BY CURRENT_USER")
        Sql(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "../../../../src/schema.sql")))
        Sql("INSERT INTO SiteLocations (SiteLocation) VALUES ('Sydney');
             INSERT INTO Hosts (HostName, HostType, OperatingSystem, DatabaseServerType, SiteID, Unmanaged, Notes, HeartbeatSuccess) VALUES
             ('localhost', 'Linux', 'Debian', 'PostgreSQL', 0, false, 'Runs <b>backups</b><script>alert(1)</script>', '2026-03-04 05:06:07'),
             ('winbox', 'Windows', 'Windows Server 2022', '', 0, true, '', NULL),
             ('remote1', 'Linux', 'Ubuntu', 'MySQL', 1, false, '', NULL);
             INSERT INTO Passwords (Title, HostName) VALUES ('Administrator', 'winbox');")
    End Sub

    <Fact>
    Public Sub OpeningThePageListsTheChoicesAndTheHosts()
        ' A saved layout for admin at 1920x1080 with paging on and two rows per page, which the
        ' two managed hosts still fit.
        Sql("INSERT INTO GridSettings VALUES ('admin', 'Hosts', '1920x1080', true, 2)")
        Dim page As New Browser()
        Assert.Contains(".stLink_Disabled", page.Html)
        Assert.Matches(">-- All Site Locations --<.*>Internal<.*>Sydney<", page.Html)
        Assert.Matches(">All Host Types<.*>Linux<.*>Virtual Host<.*>Windows<", page.Html)
        Assert.Single(Regex.Matches(page.Html, ">Debian</label>"))
        ' winbox is unmanaged, so it stays hidden until all hosts are shown.
        Assert.True(page.Shows("localhost") AndAlso page.Shows("remote1") AndAlso Not page.Shows("winbox"))
        ' The heartbeat time is shown day first, as day/month/year with a 24-hour time.
        Assert.Contains("04/03/2026 05:06:07", page.Html)
        ' The notes tooltip keeps the bold tags escaped and leaves the script element out
        ' entirely.
        Assert.Contains("title=""Runs &lt;b>backups&lt;/b>""", page.Html)
        Assert.Contains("title=""You cannot do live Host Heartbeats for Remote Site Locations - these can only be scheduled."" class=""disabled"">Send Heartbeat", page.Html)
        Assert.Single(Regex.Matches(page.Html, "class=""disabled"""))
    End Sub

    <Fact>
    Public Sub WithoutHostPermissionsTheActionsAreDisabled()
        Sql("DELETE FROM FeaturePermissions")
        Dim page As New Browser()
        ' ASP.NET adds aspNetDisabled to disabled web controls; stLink_Disabled is the class the
        ' common CSS greys out.
        Assert.Contains("title=""You can not been given access to this feature."" class=""aspNetDisabled stLink_Disabled"">Export", page.Html)
        Assert.Contains("<select disabled=""disabled"" id=""BulkActionsCombobox""", page.Html)
        Assert.Equal(9, Regex.Matches(page.Html, "title=""You have not been given access to this feature."" class=""disabled""").Count)
    End Sub

    <Fact>
    Public Sub WithoutHostTypesOrOperatingSystemsThePageGoesToRecordNotFound()
        ' Operating systems are deleted first, so the second check runs with neither operating
        ' systems nor host types.
        Sql("DELETE FROM OperatingSystems")
        Assert.Equal("/error/recordnotfound.aspx", New Browser().Location)
        Sql("DELETE FROM HostTypes")
        Assert.Equal("/error/recordnotfound.aspx", New Browser().Location)
    End Sub

    <Fact>
    Public Sub SearchFiltersTheGridAndTheFilterIsRestored()
        Dim page As New Browser()
        ' The host type posts back first so the operating-system list is rebuilt for Windows; the
        ' tick must be read from that new list, because ticks post as indexes into the list last
        ' rendered.
        page.Choose("HostTypes", "Windows")
        page.PostBack("HostTypes")
        page.Tick("OperatingSystems", "Windows Server 2022")
        Assert.True(page.PostBack("SearchButton").Shows("winbox") AndAlso Not page.Shows("localhost"))
        ' A plain GET in the same session shows the filter and the filtered grid again, so the
        ' search survives a reload.
        page.Open()
        Assert.True(page.Shows("winbox") AndAlso Not page.Shows("localhost"))
        Assert.Matches("selected>Windows<", page.Html)
        Assert.Matches("checked />Windows Server 2022<", page.Html)
    End Sub

    <Fact>
    Public Sub EachSearchFieldFiltersTheGrid()
        Dim page As New Browser()
        page.SetField("HostName", "HOST")
        Assert.True(page.PostBack("SearchButton").Shows("localhost") AndAlso Not page.Shows("remote1"))
        page.SetField("HostName", "")
        page.Tick("DatabaseServerType", "MySQL")
        Assert.True(page.PostBack("SearchButton").Shows("remote1") AndAlso Not page.Shows("localhost"))
        page.SetField("DatabaseServerType", "")
        page.Choose("Sites", "Internal")
        Assert.True(page.PostBack("SearchButton").Shows("localhost") AndAlso Not page.Shows("remote1"))
        page.SetField("ShowAllHosts", "False")
        Assert.False(page.PostBack("SearchButton").Shows("winbox"))
        page.SetField("ShowAllHosts", "True")
        Assert.True(page.PostBack("SearchButton").Shows("winbox"))
    End Sub

    <Fact>
    Public Sub ChoosingAHostTypeReloadsItsOperatingSystems()
        Dim page As New Browser()
        page.Choose("HostTypes", "Windows")
        page.PostBack("HostTypes")
        Assert.Contains(">Windows Server 2019</label>", page.Html)
        Assert.DoesNotContain(">Debian</label>", page.Html)
    End Sub

    <Fact>
    Public Sub HeartbeatRecordsWhetherTheHostAnswers()
        ' Port 0 lets the system pick a free port, which is then stored as localhost's connection
        ' port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Sql("UPDATE Hosts SET RemoteConnectionPortNumber = @Port WHERE HostName = 'localhost'", "Port", CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim page = New Browser().ClickMenu("localhost", "Send Heartbeat Request for Host")
        Assert.Contains("HeartbeatFinished();", page.Html)
        Assert.Equal("Success", Sql("SELECT HeartbeatStatus FROM Hosts WHERE HostName = 'localhost'"))
        Assert.Contains(Date.Now.ToString("dd/MM/yyyy"), page.Html)
        ' With the listener stopped the connect is refused, so a fresh page records Failed.
        listener.Stop()
        Call New Browser().ClickMenu("localhost", "Send Heartbeat Request for Host")
        Assert.Equal("Failed", Sql("SELECT HeartbeatStatus FROM Hosts WHERE HostName = 'localhost'"))
    End Sub

    <Fact>
    Public Sub ToggleManagedStatusFlipsTheFlag()
        Call New Browser().ClickMenu("localhost", "Toggle Managed Status")
        ' localhost starts managed, so one toggle leaves Unmanaged true.
        Assert.True(Sql("SELECT Unmanaged FROM Hosts WHERE HostName = 'localhost'"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAHostInNoPasswordRecordOnly()
        Dim page = New Browser().ClickMenu("localhost", "Delete")
        Assert.Contains("HostDeleted();", page.Html)
        Assert.False(page.Shows("localhost"))
        ' winbox is named by a password record, so the page opens its password records instead of
        ' deleting, and the count stays at two.
        page.ClickMenu("winbox", "Delete")
        Assert.Contains("OpenHostPasswordRecordsScreen();", page.Html)
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM Hosts"))
        ' The stale page still offers Delete for remote1, but the post is refused because
        ' permissions were revoked meanwhile.
        RevokePermissionsInAnotherTab(page)
        page.ClickMenu("remote1", "Delete")
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM Hosts"))
    End Sub

    <Fact>
    Public Sub BulkActionsActOnTheTickedRows()
        Dim page As New Browser()
        page.TickRow("localhost")
        page.TickRow("winbox")
        page.Choose("BulkActionsCombobox", "Toggle Managed Status")
        page.PostBack("BulkActionsCombobox")
        ' Toggling flips each ticked host: localhost goes from false to true and winbox from true
        ' to false, with remote1 untouched, so exactly one host is unmanaged.
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Hosts WHERE Unmanaged"))
        ' Each post rebuilds Fields from the response, where no row box is ticked, so the rows are
        ' ticked again before every bulk action.
        page.TickRow("localhost")
        page.TickRow("winbox")
        page.Choose("BulkActionsCombobox", "Delete")
        page.PostBack("BulkActionsCombobox")
        ' localhost is free and deleted while winbox is in use and kept, leaving remote1 and
        ' winbox.
        Assert.Contains("some of the selected Hosts are still in use", page.Html)
        Assert.Equal("remote1,winbox", Sql("SELECT string_agg(HostName, ',' ORDER BY HostName) FROM Hosts"))
        page.Choose("BulkActionsCombobox", "Delete")
        Assert.Contains("You have not selected any Hosts to delete.", page.PostBack("BulkActionsCombobox").Html)
        RevokePermissionsInAnotherTab(page)
        page.TickRow("remote1")
        page.Choose("BulkActionsCombobox", "Delete")
        page.PostBack("BulkActionsCombobox")
        Assert.Equal(2L, Sql("SELECT COUNT(*) FROM Hosts"))
    End Sub

    <Fact>
    Public Sub GridLayoutActionsAreSavedForTheUser()
        Dim page As New Browser()
        page.Choose("GridActionsComboBox", "Show All Rows")
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", page.PostBack("GridActionsComboBox").Html)
        Assert.False(Sql("SELECT AllowPaging FROM GridSettings WHERE UserID = 'admin' AND ScreenResolution = '1920x1080'"))
        page.Choose("GridActionsComboBox", "10 Rows per Page")
        page.PostBack("GridActionsComboBox")
        ' Show All Rows turned paging off in the user's row; 10 Rows per Page then saves page size
        ' 10 with paging back on.
        Assert.Equal(10, Sql("SELECT PageSize FROM GridSettings WHERE AllowPaging"))
    End Sub

    <Fact>
    Public Sub ExportDownloadsTheFilteredHostsAsCsv()
        Dim page As New Browser()
        page.SetField("HostName", "remote")
        page.PostBack("ExportButton")
        ' The CSV replaces the page: the response is text/csv and holds only the header and the
        ' one matching host.
        Assert.Equal("text/csv", page.Response.Content.Headers.ContentType.MediaType)
        Dim lines = page.Html.Trim().Split({vbCrLf, vbLf}, StringSplitOptions.None)
        ' HostID and DailyPollSchedule are not exported, and remote1's empty heartbeat and notes
        ' values come out as empty fields.
        Assert.Equal("HostName,HostType,OperatingSystem,DatabaseServerType,SiteID,SiteLocation,Unmanaged,RemoteConnectionPortNumber,HeartbeatStatus,HeartbeatSuccess,Notes", lines(0))
        Assert.Equal("remote1,Linux,Ubuntu,MySQL,1,Sydney,False,22,,,", lines(1))
        Assert.Equal(2, lines.Length)
    End Sub

    <Fact>
    Public Sub AddKeepsTheFilterAndGoesToTheAddPage()
        Dim page As New Browser()
        page.SetField("HostName", "remote")
        ' Add redirects without losing the filter: after a GET the name box still holds remote,
        ' and localhost stays filtered out.
        Assert.Equal("/hosts/hosts/add.aspx", page.PostBack("AddButton").Location)
        page.Open()
        Assert.Contains("value=""remote""", page.Html)
        Assert.False(page.Shows("localhost"))
    End Sub

    <Fact>
    Public Sub EditGoesToTheHostsEditPage()
        ' The host link leads to the edit page with both the host's ID and its site.
        Assert.Equal("/hosts/hosts/edit.aspx?HostID=" & HostID("remote1") & "&SiteID=1", New Browser().ClickHost("remote1").Location)
    End Sub

    <Fact>
    Public Sub ImportAndReturnGoToTheirPages()
        Assert.Equal("/hosts/hosts/import.aspx", New Browser().PostBack("ImportButton").Location)
        Assert.Equal("/hosts/default.aspx", New Browser().PostBack("ReturnButton").Location)
    End Sub

    <Fact>
    Public Sub RefreshRequestRebindsTheGrid()
        Dim page As New Browser()
        Sql("INSERT INTO Hosts (HostName, HostType, OperatingSystem) VALUES ('newhost', 'Linux', 'Debian')")
        ' The stub grid rebinds by itself only on the first load, so a host inserted later appears
        ' only through the AjaxRequest postback with the Rebind argument.
        Assert.True(page.PostBack("RadAjaxManager1", "Rebind").Shows("newhost"))
    End Sub

    ''' <summary>
    ''' Opens its own connection to the test database, with parameters alternating name and value;
    ''' ExecuteScalar gives the first column of the first row, and COUNT comes back as a Long, hence
    ''' 2L.
    ''' </summary>
    Private Shared Function Sql(text As String, ParamArray parameters() As Object) As Object
        Using connection As New NpgsqlConnection("Host=127.0.0.1;Database=viewhosts;Username=viewhosts;Password=viewhosts"), command As New NpgsqlCommand(text, connection)
            For i = 0 To parameters.Length - 1 Step 2
                command.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ' Takes the user's host permissions away and opens the page in another tab of the same session; page stays as it was.
    Private Shared Sub RevokePermissionsInAnotherTab(page As Browser)
        ' Open clears and refills Fields in place, so a ToList copy is kept; putting back the old
        ' Html and Fields lets the next post carry the page state from before the revoke.
        Dim html = page.Html, fields = page.Fields.ToList()
        Sql("DELETE FROM FeaturePermissions")
        page.Open()
        page.Html = html
        page.Fields = fields
    End Sub

    Private Shared Function HostID(hostName As String) As Integer
        Return Sql("SELECT HostID FROM Hosts WHERE HostName = @HostName", "HostName", hostName)
    End Function
End Class
