Imports System.Globalization
Imports System.Text
Imports System.Web.UI
Imports Passwordstate
Imports Telerik.Web.UI

Public Class hosts_viewhosts
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each field below is bound by ASP.NET to the control with the same ID in the page markup.
    ''' WithEvents lets the Handles clauses in this class attach to their events.
    ''' </summary>
    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadFilter1 As Global.Telerik.Web.UI.RadFilter
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents HostName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents HostTypes As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents OperatingSystems As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents Sites As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents DatabaseServerType As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents SearchButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ShowAllHosts As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents ReturnButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents AddButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ImportButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ExportButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents BulkActionsCombobox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents GridActionsComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents GridActions As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents outerPageContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' All setup runs only on the first GET, because view state restores the combo items and
    ''' control states on postbacks. The session check comes first, before any data is loaded or any
    ''' control is changed.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = System.Environment.NewLine & Common.ReturnCSSStyling

            ' Grid settings are loaded per screen resolution.
            ' GridActionsComboBox_SelectedIndexChanged later saves them under the same "Hosts"
            ' key.
            GridSetting.LoadGridSettings("Hosts", Session("ScreenResolution"), RadGrid1)

            ' Order matters: Sites, HostTypes and OperatingSystems must be filled before any grid
            ' binding. RadGrid1_NeedDataSource reads their selections and finds items in them by
            ' text.
            QuerySites()
            QueryHostTypes()
            ' An empty host type ID loads the operating systems of every host type.
            ' HostTypes_SelectedIndexChanged narrows this list later.
            QueryOperatingSystems("")

            HostName.Focus()

            ' The permission result is cached in session. RadMenu1_ItemClick,
            ' BulkActionsCombobox_SelectedIndexChanged and RadGrid1_ItemDataBound read it on later
            ' requests instead of querying again.
            Session("HostPermissions") = FeaturePermission.QueryFeaturesAccess("Host Permissions", Session("UserID"))

            ' The three checks below run independently, and each one only disables controls, so
            ' any one of them can lock a control. Only the permission check and the impersonation
            ' check disable ExportButton. The impersonation check leaves GridActionsComboBox
            ' enabled.
            If Session("HostPermissions") = False Then
                GridActionsComboBox.Enabled = False
                BulkActionsCombobox.Enabled = False

                AddButton.ToolTip = "You can not been given access to this feature."
                AddButton.Enabled = False
                ' Clearing OnClientClick removes the client-side handler, so a disabled link no
                ' longer runs its script.
                AddButton.OnClientClick = Nothing
                AddButton.CssClass = "stLink_Disabled"

                ImportButton.ToolTip = "You can not been given access to this feature."
                ImportButton.Enabled = False
                ImportButton.OnClientClick = Nothing
                ImportButton.CssClass = "stLink_Disabled"

                ExportButton.ToolTip = "You can not been given access to this feature."
                ExportButton.Enabled = False
                ExportButton.OnClientClick = Nothing
                ExportButton.CssClass = "stLink_Disabled"
            End If

            If Session("ImpersonatingUser") = "True" Then
                AddButton.Enabled = False
                AddButton.OnClientClick = Nothing
                AddButton.CssClass = "stLink_Disabled"
                AddButton.ToolTip = "You cannot use this feature when impersonating another user's account."

                ImportButton.Enabled = False
                ImportButton.OnClientClick = Nothing
                ImportButton.CssClass = "stLink_Disabled"
                ImportButton.ToolTip = "You cannot use this feature when impersonating another user's account."

                ExportButton.Enabled = False
                ExportButton.OnClientClick = Nothing
                ExportButton.CssClass = "stLink_Disabled"
                ExportButton.ToolTip = "You cannot use this feature when impersonating another user's account."

                BulkActionsCombobox.Enabled = False

                BulkActionsCombobox.ToolTip = "You cannot use this feature when impersonating another user's account."
            End If

            If Session("PassiveNode") = True Then
                GridActionsComboBox.Enabled = False
                BulkActionsCombobox.Enabled = False

                AddButton.Enabled = False
                AddButton.OnClientClick = Nothing
                AddButton.CssClass = "stLink_Disabled"

                ImportButton.Enabled = False
                ImportButton.OnClientClick = Nothing
                ImportButton.CssClass = "stLink_Disabled"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the site filter list. The final order is "-- All Site Locations --" (value ""), then
    ''' "Internal" (value "0"), then each site row in query order.
    ''' </summary>
    Sub QuerySites()
        Dim iIndex As Integer = 0
        Dim dt As DataTable
        Dim newItem As RadComboBoxItem
        ' The query is given a one-element array holding an empty string.
        Dim sSearchType(0) As String
        sSearchType(0) = ""
        dt = SiteLocation.QuerySiteLocations(sSearchType)

        For Each row As DataRow In dt.Rows
            newItem = New RadComboBoxItem()
            newItem.Text = row("SiteLocation").ToString
            newItem.Value = row("SiteID")
            ' Each row is inserted at the next index, which keeps the query order. The two fixed
            ' items inserted later at 0 and 1 push these rows down by two. For example, rows A and
            ' B end at indexes 2 and 3.
            Sites.Items.Insert(iIndex, newItem)
            iIndex += 1
        Next

        Dim allSitesItem As New RadComboBoxItem()
        allSitesItem.Text = "-- All Site Locations --"
        allSitesItem.Value = ""
        allSitesItem.Selected = True
        Sites.Items.Insert(0, allSitesItem)

        Dim internalItem As New RadComboBoxItem()
        internalItem.Text = "Internal"
        ' The value "0" matches the SiteID "0" that RadGrid1_ItemDataBound treats as the one site
        ' where live heartbeats are allowed.
        internalItem.Value = "0"
        Sites.Items.Insert(1, internalItem)

        Sites.DataBind()

        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the current search into session in the same format that SetHostsFilter writes, then
    ''' leaves for the add page. RadGrid1_NeedDataSource can then restore the search when this page
    ''' is loaded again.
    ''' </summary>
    Protected Sub AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AddButton.Click
        Dim sb As New StringBuilder
        Dim i As Integer = 1
        Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        ' Joins the checked names with commas and no trailing comma. For checked items A, B and C,
        ' i runs 1, 2, 3: "A," then "B," are appended, and at i = 3 (equal to the count) "C" is
        ' appended alone, giving "A,B,C". With no checked items the result is "".
        If items.Count <> 0 Then
            For Each item As RadComboBoxItem In items
                If i <> items.Count Then
                    sb.Append(item.Text & ",")
                Else
                    sb.Append(item.Text)
                End If
                i += 1
            Next
        End If

        Dim sb2 As New StringBuilder
        Dim x As Integer = 1
        Dim items2 As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
        If items2.Count <> 0 Then
            For Each item2 As RadComboBoxItem In items2
                If x <> items2.Count Then
                    sb2.Append(item2.Text & ",")
                Else
                    sb2.Append(item2.Text)
                End If
                x += 1
            Next
        End If

        ' The filter holds five fields separated by "¿": host name, host type text, operating
        ' system list, database server type list, and the ShowAllHosts value. An example is
        ' "web¿All Host Types¿Windows,Linux¿¿" followed by the selected value. The site selection
        ' is not part of it. RadGrid1_NeedDataSource splits this string by position, so the field
        ' order must stay the same in both places.
        Dim sHostFilter As String = HostName.Text & "¿" & HostTypes.SelectedItem.Text & "¿" & sb.ToString & "¿" & sb2.ToString & "¿" & ShowAllHosts.SelectedValue
        Session("HostFilter") = sHostFilter
        Session("HostName") = HostName.Text

        Response.Redirect("/hosts/hosts/add.aspx")
    End Sub

    ''' <summary>
    ''' CommandArgument is expected to hold HostID and SiteID separated by "¿". Index 0 goes into
    ''' the HostID query parameter and index 1 into SiteID.
    ''' </summary>
    Protected Sub RadGrid1_ItemCommand(source As Object, e As GridCommandEventArgs) Handles RadGrid1.ItemCommand
        If e.CommandName = "EditHost" Then
            Dim sKeys As String = e.CommandArgument.ToString
            Dim sKeyArray As Array = sKeys.Split("¿")

            ' The filter is saved before redirecting, so that on return RadGrid1_NeedDataSource
            ' repopulates the search controls from session.
            SetHostsFilter()

            Response.Redirect("/hosts/hosts/edit.aspx?HostID=" & sKeyArray(0) & "&SiteID=" & sKeyArray(1))
        End If
    End Sub

    ''' <summary>
    ''' Fills the host type combo. Items use the type name as text and its ID as value, with "All
    ''' Host Types" (value "") inserted at the top and selected.
    ''' </summary>
    Sub QueryHostTypes()
        Dim iCount As Integer = 0
        Dim dt As New DataTable
        Dim sHostTypes(0) As String
        sHostTypes(0) = ""
        dt = HostType.QueryHostTypes(sHostTypes)

        If dt.Rows.Count = 0 Then
            Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodBase.GetCurrentMethod.Name
            ' Passing False means the response does not end here. The rest of this method and of
            ' Page_Load still runs, so the "All Host Types" item is still added before the
            ' redirect is sent.
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each row As DataRow In dt.Rows
                Dim newItem As New RadComboBoxItem()
                newItem.Text = row.Item("HostType").ToString
                newItem.Value = row.Item("HostTypeID").ToString
                HostTypes.Items.Insert(iCount, newItem)
                iCount += 1
            Next
        End If

        dt.Dispose()

        Dim allItem As New RadComboBoxItem()
        allItem.Text = "All Host Types"
        allItem.Value = ""
        allItem.Selected = True
        HostTypes.Items.Insert(0, allItem)
    End Sub

    ''' <summary>
    ''' Rebuilds the operating system list for the given host type ID. An empty ID is passed on to
    ''' the query unchanged. Item text and value are both the operating system name, because every
    ''' filter string in this class carries names rather than IDs.
    ''' </summary>
    Sub QueryOperatingSystems(ByVal HostTypeID As String)
        Dim dt As New DataTable
        Dim sTypeName As String = ""
        Dim iCounter As Integer = 0

        ' The list is cleared first. HostTypes_SelectedIndexChanged calls this again, and without
        ' the clear the new items would be appended to the old ones.
        OperatingSystems.Items.Clear()

        dt = Passwordstate.OperatingSystem.QueryOperatingSystems(HostTypeID, "")

        If dt.Rows.Count = 0 Then
            Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodBase.GetCurrentMethod.Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each row As DataRow In dt.Rows
                ' A row is skipped only when its name equals the previous row's name, so only
                ' adjacent duplicates collapse. For rows X, X, Y, X the result is X, Y, X.
                If sTypeName <> row.Item("OperatingSystem").ToString Then
                    Dim newItem As New RadComboBoxItem()
                    newItem.Text = row.Item("OperatingSystem").ToString
                    newItem.Value = row.Item("OperatingSystem").ToString
                    OperatingSystems.Items.Insert(iCounter, newItem)
                    iCounter += 1
                End If
                sTypeName = row.Item("OperatingSystem").ToString
            Next
        End If

        dt.Dispose()
    End Sub

    ''' <summary>
    ''' The selected value has three cases. "0" turns paging off. "Save" keeps the current page
    ''' size. Any other value is parsed as the new page size; for example, "50" turns paging on with
    ''' 50 rows per page.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged
        Dim sAction As String = GridActionsComboBox.SelectedValue

        If sAction = "0" Then
            RadGrid1.AllowPaging = False
        Else
            If sAction <> "Save" Then
                RadGrid1.AllowPaging = True
                RadGrid1.PageSize = sAction
            Else
                ' For "Save", sAction is replaced by the current page size, so SaveGridSettings
                ' always receives either "0" or a number.
                sAction = RadGrid1.PageSize
            End If
        End If

        GridSetting.SaveGridSettings("Hosts", Session("ScreenResolution"), RadGrid1, sAction)

        ' Returning to the first page avoids an index past the last page once the page size grows
        ' or paging is turned off.
        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind()

        ' Setting the selection back to the prompt text lets the user pick the same action again
        ' and still raise SelectedIndexChanged.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        Dim sScript As String = "displayPopupMessage('Grid Settings Successfully Saved.');"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", sScript, True)
    End Sub

    ''' <summary>
    ''' Handles the per-row actions menu. The value of the clicked item is the "¿"-joined row key
    ''' built in RadGrid1_ItemDataBound: 0 HostID, 1 HostName, 2 Unmanaged, 3
    ''' RemoteConnectionPortNumber, 4 SiteID.
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As Telerik.Web.UI.RadMenuEventArgs)
        ' The server repeats the permission and impersonation checks even though the menu items
        ' are disabled on the client. A posted click still does nothing in those cases.
        If Session("HostPermissions") = False Or Session("ImpersonatingUser") = "True" Then Exit Sub

        Dim sSelectedValue As String = e.Item.Value
        Dim sValues As Array = sSelectedValue.Split("¿")

        Dim sb As New StringBuilder
        Dim i As Integer = 1
        Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If items.Count <> 0 Then
            For Each item As RadComboBoxItem In items
                If i <> items.Count Then
                    sb.Append(item.Text & ",")
                Else
                    sb.Append(item.Text)
                End If
                i += 1
            Next
        End If

        Select Case e.Item.Text
            Case "Send Heartbeat Request for Host"
                ' The live check uses the host name and the remote connection port. Its result is
                ' recorded against the host ID as either a successful or a failed heartbeat.
                Dim bHostOnline As Boolean = Host.HostOnline(sValues(1), sValues(3))

                If bHostOnline = True Then
                    Host.ReportSuccessfulHeartbeat(sValues(0))
                Else
                    Host.ReportFailedHeartbeat(sValues(0))
                End If

                ' The grid is refreshed so that the updated heartbeat state is shown before the
                ' client script runs.
                UpdateGridSearchData()

                Dim sScript As String = "HeartbeatFinished();"
                ScriptManager.RegisterStartupScript(Page, Page.GetType(), "MyJavaScript", sScript, True)

            Case "Toggle Managed Status"
                ' The current Unmanaged flag goes along with the host ID and name, so the toggle
                ' works from the value the grid last showed.
                Host.ToggleManagedStatusForHost(sValues(0), sValues(1), sValues(2))
                UpdateGridSearchData()

            Case "Delete"
                Dim bHostInUse As Boolean = Host.HostInUse(sValues(0))

                ' A host still in use is not deleted. Its ID and name go into session and a client
                ' script opens the records screen for it. Only hosts not in use are deleted
                ' directly.
                If bHostInUse = True Then
                    Session("HostID") = sValues(0)
                    Session("HostName") = sValues(1)

                    Dim sScript As String = "OpenHostPasswordRecordsScreen();"
                    ScriptManager.RegisterStartupScript(Page, Page.GetType(), "MyJavaScript", sScript, True)
                Else
                    Host.DeleteHost(sValues(0), sValues(1))
                    UpdateGridSearchData()

                    Dim sScript As String = "HostDeleted();"
                    ScriptManager.RegisterStartupScript(Page, Page.GetType(), "MyJavaScript", sScript, True)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Runs once per data row. It packs the row's data keys into each action menu item's value and
    ''' then disables actions by site, permission, impersonation and passive-node state, in that
    ''' order.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles RadGrid1.ItemDataBound
        If TypeOf e.Item Is GridDataItem Then
            Dim telerikRadMenu As RadMenu = DirectCast(e.Item.FindControl("RadMenu1"), RadMenu)

            ' Every key read here must be listed in the grid's DataKeyNames, because DataKeyValues
            ' only holds those fields.
            Dim sHostID As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("HostID").ToString
            Dim sHostName As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("HostName").ToString
            Dim sIsHostUnmanaged As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("Unmanaged").ToString
            Dim sPortNumber As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("RemoteConnectionPortNumber").ToString
            Dim sSiteID As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SiteID").ToString
            Dim sNotes As String = DirectCast(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("Notes").ToString

            ' SiteID is packed last, at index 4. RadMenu1_ItemClick reads only indexes 0 to 3.
            Dim sSelectedRowValue As String = sHostID & "¿" & sHostName & "¿" & sIsHostUnmanaged & "¿" & sPortNumber & "¿" & sSiteID

            telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").Value = sSelectedRowValue
            telerikRadMenu.FindItemByText("Toggle Managed Status").Value = sSelectedRowValue
            telerikRadMenu.FindItemByText("Delete").Value = sSelectedRowValue

            ' Notes appear as tooltip HTML, so they are passed through Ganss.XSS.HtmlSanitizer
            ' first. Empty notes leave the tooltip unset.
            If sNotes <> "" Then
                Dim telerikRadToolTip As RadToolTip = DirectCast(e.Item.FindControl("RadToolTip1"), RadToolTip)
                Dim sanitizer As New Ganss.XSS.HtmlSanitizer
                telerikRadToolTip.Text = sanitizer.Sanitize(sNotes)
            End If

            ' Only rows with SiteID "0" (the "Internal" site in QuerySites) keep live heartbeats.
            ' Every other site has the item disabled with an explanation.
            If sSiteID <> "0" Then
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").Enabled = False
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").ToolTip = "You cannot do live Host Heartbeats for Remote Site Locations - these can only be scheduled."
            End If

            If Session("HostPermissions") = False Then
                telerikRadMenu.FindItemByText("Toggle Managed Status").Enabled = False
                telerikRadMenu.FindItemByText("Toggle Managed Status").ToolTip = "You have not been given access to this feature."
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").Enabled = False
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").ToolTip = "You have not been given access to this feature."
                telerikRadMenu.FindItemByText("Delete").Enabled = False
                telerikRadMenu.FindItemByText("Delete").ToolTip = "You have not been given access to this feature."
            End If

            If Session("ImpersonatingUser") = "True" Then
                telerikRadMenu.FindItemByText("Toggle Managed Status").Enabled = False
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").Enabled = False
                telerikRadMenu.FindItemByText("Delete").Enabled = False

                telerikRadMenu.FindItemByText("Toggle Managed Status").ToolTip = "You cannot use this feature when impersonating another user's account."
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").ToolTip = "You cannot use this feature when impersonating another user's account."
                telerikRadMenu.FindItemByText("Delete").ToolTip = "You cannot use this feature when impersonating another user's account."
            End If

            If Session("PassiveNode") = True Then
                telerikRadMenu.FindItemByText("Toggle Managed Status").Enabled = False
                telerikRadMenu.FindItemByText("Send Heartbeat Request for Host").Enabled = False
                telerikRadMenu.FindItemByText("Delete").Enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rebind makes the grid raise NeedDataSource again, so a client-side AJAX request reloads the
    ''' data with the current filter.
    ''' </summary>
    Protected Sub RadAjaxManager1_AjaxRequest(sender As Object, e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest
        RadGrid1.Rebind()
    End Sub

    ''' <summary>
    ''' Chooses the grid's data. When a saved session filter exists, it first pushes the saved
    ''' values back into the search controls and then queries with them. Otherwise it queries
    ''' straight from the controls. Either way, it then sets the date format of the HeartbeatSuccess
    ''' column.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        ' A missing session value compares equal to "" under Visual Basic's late-bound comparison,
        ' so a new session takes the Else branch.
        If Session("HostFilter") <> "" Then
            Dim sValues As Array = Session("HostFilter").ToString.Split("¿")

            HostName.Text = sValues(0)
            ' The host type is stored by text. The saved text must still match an item for
            ' FindItemByText to return one.
            HostTypes.SelectedValue = HostTypes.FindItemByText(sValues(1)).Value
            ShowAllHosts.SelectedValue = sValues(4)

            Dim sbSQLDB As New StringBuilder
            Dim xDB As Integer = 1

            If sValues(3).ToString <> "" Then
                ' Each saved database type name is checked again in the combo and must exist among
                ' its items. The list is then rebuilt from CheckedItems, so its order follows the
                ' combo rather than the saved string.
                Dim arrayDB As Array = sValues(3).ToString.Split(",")
                For Each dbItem As String In arrayDB
                    DatabaseServerType.FindItemByText(dbItem).Checked = True
                Next

                Dim itemsDB As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
                If itemsDB.Count <> 0 Then
                    For Each itemDB As RadComboBoxItem In itemsDB
                        If xDB <> itemsDB.Count Then
                            sbSQLDB.Append(itemDB.Text & ",")
                        Else
                            sbSQLDB.Append(itemDB.Text)
                        End If
                        xDB += 1
                    Next
                End If
            End If

            ' When no operating systems were saved, an empty list is passed to the query directly
            ' instead of being rebuilt from the combo.
            If sValues(2).ToString <> "" Then
                Dim arrayOS As Array = sValues(2).ToString.Split(",")
                For Each osItem As String In arrayOS
                    OperatingSystems.FindItemByText(osItem).Checked = True
                Next

                Dim sb As New StringBuilder
                Dim i As Integer = 1
                Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
                If items.Count <> 0 Then
                    For Each item As RadComboBoxItem In items
                        If i <> items.Count Then
                            sb.Append(item.Text & ",")
                        Else
                            sb.Append(item.Text)
                        End If
                        i += 1
                    Next
                End If

                ' Host types are sent to the query by their text, not their ID. The site filter
                ' comes from the Sites combo's current value, because the saved filter does not
                ' include it.
                RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, sb.ToString, sbSQLDB.ToString, ShowAllHosts.SelectedValue, Sites.SelectedValue)
            Else
                RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, "", sbSQLDB.ToString, ShowAllHosts.SelectedValue, Sites.SelectedValue)
            End If
        Else 'HostFilter is empty
            Dim sb As New StringBuilder
            Dim i As Integer = 1
            Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
            If items.Count <> 0 Then
                For Each item As RadComboBoxItem In items
                    If i <> items.Count Then
                        sb.Append(item.Text & ",")
                    Else
                        sb.Append(item.Text)
                    End If
                    i += 1
                Next
            End If

            Dim sbSQLDB As New StringBuilder
            Dim xDB As Integer = 1
            Dim itemsDB As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
            If itemsDB.Count <> 0 Then
                For Each itemDB As RadComboBoxItem In itemsDB
                    If xDB <> itemsDB.Count Then
                        sbSQLDB.Append(itemDB.Text & ",")
                    Else
                        sbSQLDB.Append(itemDB.Text)
                    End If
                    xDB += 1
                Next
            End If
            RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, sb.ToString, sbSQLDB.ToString, ShowAllHosts.SelectedValue, Sites.SelectedValue)
        End If

        Dim mainBoundField As Telerik.Web.UI.GridBoundColumn = DirectCast(RadGrid1.Columns.FindByUniqueName("HeartbeatSuccess"), Telerik.Web.UI.GridBoundColumn)

        ' The user's own culture is used when it is set, and the session's general culture
        ' otherwise. For "en-US" the format becomes "{0:M/d/yyyy h:mm:ss tt}", which joins the
        ' short date pattern and the long time pattern with a space.
        If Session("UserCultureInfo").ToString <> "" Then
            Dim dtfi As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString, False).DateTimeFormat
            mainBoundField.DataFormatString = "{0:" & dtfi.ShortDatePattern & " " & dtfi.LongTimePattern & "}"
        Else
            Dim dtfi As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString, False).DateTimeFormat
            mainBoundField.DataFormatString = "{0:" & dtfi.ShortDatePattern & " " & dtfi.LongTimePattern & "}"
        End If

    End Sub

    ''' <summary>
    ''' Writes the same five-field "¿" filter as AddButton_Click into session, along with the host
    ''' name on its own. Grid refreshes, and pages reached from here, can then restore the search.
    ''' </summary>
    Sub SetHostsFilter()
        Dim sb As New StringBuilder
        Dim i As Integer = 1
        Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If items.Count <> 0 Then
            For Each item As RadComboBoxItem In items
                If i <> items.Count Then
                    sb.Append(item.Text & ",")
                Else
                    sb.Append(item.Text)
                End If
                i += 1
            Next
        End If

        Dim sb2 As New StringBuilder
        Dim x As Integer = 1
        Dim items2 As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
        If items2.Count <> 0 Then
            For Each item2 As RadComboBoxItem In items2
                If x <> items2.Count Then
                    sb2.Append(item2.Text & ",")
                Else
                    sb2.Append(item2.Text)
                End If
                x += 1
            Next
        End If

        Dim sHostFilter As String = HostName.Text & "¿" & HostTypes.SelectedItem.Text & "¿" & sb.ToString & "¿" & sb2.ToString & "¿" & ShowAllHosts.SelectedValue
        Session("HostFilter") = sHostFilter
        Session("HostName") = HostName.Text
    End Sub

    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchButton.Click
        UpdateGridSearchData()
    End Sub

    ''' <summary>
    ''' Saves the filter first so the session matches the results about to be shown, then queries
    ''' with the current controls and rebinds the grid.
    ''' </summary>
    Sub UpdateGridSearchData()
        SetHostsFilter()

        Dim sb As New StringBuilder
        Dim i As Integer = 1
        Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If items.Count <> 0 Then
            For Each item As RadComboBoxItem In items
                If i <> items.Count Then
                    sb.Append(item.Text & ",")
                Else
                    sb.Append(item.Text)
                End If
                i += 1
            Next
        End If

        Dim sbSQLDB As New StringBuilder
        Dim xDB As Integer = 1
        Dim itemsDB As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
        If itemsDB.Count <> 0 Then
            For Each itemDB As RadComboBoxItem In itemsDB
                If xDB <> itemsDB.Count Then
                    sbSQLDB.Append(itemDB.Text & ",")
                Else
                    sbSQLDB.Append(itemDB.Text)
                End If
                xDB += 1
            Next
        End If
        RadGrid1.DataSource = Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, sb.ToString, sbSQLDB.ToString, ShowAllHosts.SelectedValue, Sites.SelectedValue)
        RadGrid1.Rebind()
    End Sub

    ''' <summary>
    ''' Builds a column name array and streams a CSV of the current search to the response.
    ''' </summary>
    Protected Sub ExportButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        ' The array starts with one element at index 0 that is never assigned. After the two ReDim
        ' Preserve calls it holds three elements: that unset first one, then "HostID", then
        ' "DailyPollSchedule".
        Dim columns(0) As String

        ReDim Preserve columns(UBound(columns) + 1)
        columns(UBound(columns)) = "HostID"

        ReDim Preserve columns(UBound(columns) + 1)
        columns(UBound(columns)) = "DailyPollSchedule"

        Dim sb As New StringBuilder
        Dim i As Integer = 1
        Dim items As IList(Of RadComboBoxItem) = OperatingSystems.CheckedItems
        If items.Count <> 0 Then
            For Each item As RadComboBoxItem In items
                If i <> items.Count Then
                    sb.Append(item.Text & ",")
                Else
                    sb.Append(item.Text)
                End If
                i += 1
            Next
        End If

        Dim sb2 As New StringBuilder
        Dim x As Integer = 1
        Dim items2 As IList(Of RadComboBoxItem) = DatabaseServerType.CheckedItems
        If items2.Count <> 0 Then
            For Each item2 As RadComboBoxItem In items2
                If x <> items2.Count Then
                    sb2.Append(item2.Text & ",")
                Else
                    sb2.Append(item2.Text)
                End If
                x += 1
            Next
        End If

        ' The export uses the controls' live values, not the session filter, so it matches what is
        ' currently selected on screen.
        Common.CreateCSVfile(False, Host.QueryHosts("", HostName.Text, HostTypes.SelectedItem.Text, sb.ToString, sb2.ToString, ShowAllHosts.SelectedValue, Sites.SelectedValue), "G", "", "", "", "", "", "", "", "", "", "", Response.Output, True, columns)
    End Sub

    Protected Sub ImportButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ImportButton.Click
        Response.Redirect("/hosts/hosts/import.aspx")
    End Sub

    ''' <summary>
    ''' Applies a bulk action to the grid's selected rows. The selected value has two cases: "Toggle
    ''' Managed Status" toggles each host, and "Delete" deletes each host not in use. The server
    ''' repeats the permission and impersonation checks, so a posted request does nothing when
    ''' either one fails.
    ''' </summary>
    Protected Sub BulkActionsCombobox_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles BulkActionsCombobox.SelectedIndexChanged
        If Session("HostPermissions") = False Or Session("ImpersonatingUser") = "True" Then Exit Sub

        Dim bInUse As Boolean = False

        If BulkActionsCombobox.SelectedValue = "Toggle Managed Status" Then
            If RadGrid1.SelectedItems.Count = 0 Then
                RadAjaxManager1.Alert("You have not selected any Hosts to set their 'Managed' status.")
            Else
                For Each dataItem As GridDataItem In RadGrid1.SelectedItems
                    ' Each host is toggled from its own Unmanaged key, so a mixed selection flips
                    ' every host rather than setting them all to one state.
                    Host.ToggleManagedStatusForHost(dataItem.GetDataKeyValue("HostID"), dataItem.GetDataKeyValue("HostName"), dataItem.GetDataKeyValue("Unmanaged"))
                Next

                UpdateGridSearchData()
            End If
        End If

        If BulkActionsCombobox.SelectedValue = "Delete" Then
            If RadGrid1.SelectedItems.Count = 0 Then
                RadAjaxManager1.Alert("You have not selected any Hosts to delete.")
            Else
                For Each dataItem As GridDataItem In RadGrid1.SelectedItems
                    ' In-use hosts are skipped and counted through bInUse, so one in-use host does
                    ' not stop the others from being deleted. For example, if three are selected
                    ' and one is in use, two are deleted and a single alert follows.
                    Dim bHostInUse As Boolean = Host.HostInUse(dataItem.GetDataKeyValue("HostID"))

                    If bHostInUse = False Then
                        Host.DeleteHost(dataItem.GetDataKeyValue("HostID"), dataItem.GetDataKeyValue("HostName"))
                    Else
                        bInUse = True
                    End If
                Next

                UpdateGridSearchData()
            End If
        End If

        ' The selection is cleared so the same bulk action can be chosen again and still raise
        ' SelectedIndexChanged.
        BulkActionsCombobox.SelectedValue = ""

        If bInUse = True Then
            RadAjaxManager1.Alert("Please note that some of the selected Hosts are still in use, and cannot be deletetd in bulk like this. Please use the delete option from the Actions menu to determine where these records are still in use.")
        End If
    End Sub

    ''' <summary>
    ''' Reloads the operating system list for the chosen host type. The "All Host Types" item has
    ''' the value "", which loads every operating system. Any operating systems checked before are
    ''' cleared by the reload.
    ''' </summary>
    Protected Sub HostTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles HostTypes.SelectedIndexChanged
        If HostTypes.SelectedValue = "" Then
            QueryOperatingSystems("")
        Else
            QueryOperatingSystems(HostTypes.SelectedValue)
        End If
    End Sub

    Private Sub ReturnButton_Click(sender As Object, e As EventArgs) Handles ReturnButton.Click
        Response.Redirect("/hosts/default.aspx")
    End Sub
End Class
