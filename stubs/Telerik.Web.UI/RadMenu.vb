' Stand-in for Telerik's RadMenu: a list of links that post back; each item's Value, Enabled and ToolTip are
' kept in view state, and a click on an enabled item raises ItemClick.

Public Class RadMenuItem
    ''' <summary>
    ''' Items here have no child items and so no submenus, unlike Telerik's RadMenuItem, which holds
    ''' its own Items.
    ''' </summary>
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property Enabled As Boolean = True
    Public Property ToolTip As String = ""
End Class

Public Class RadMenuEventArgs
    Inherits EventArgs

    Public Sub New(item As RadMenuItem)
        Me.Item = item
    End Sub

    Public ReadOnly Property Item As RadMenuItem
End Class

Public Delegate Sub RadMenuEventHandler(sender As Object, e As RadMenuEventArgs)

<ParseChildren(True), PersistChildren(False)>
Public Class RadMenu
    Inherits WebControl
    Implements IPostBackEventHandler

    Public Event ItemClick As RadMenuEventHandler

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Items As New List(Of RadMenuItem)

    Public Function FindItemByText(text As String) As RadMenuItem
        Return Items.Find(Function(item) item.Text = text)
    End Function

    ''' <summary>
    ''' Only each item's Value, Enabled and ToolTip outlive a postback here; items added in code are
    ''' lost, unlike Telerik, which keeps them.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim state As New List(Of String)
        For Each item In Items
            state.AddRange({item.Value, item.Enabled, item.ToolTip})
        Next
        Return New Pair(MyBase.SaveViewState(), state.ToArray())
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        MyBase.LoadViewState(savedState.First)
        Dim state As String() = savedState.Second
        For i = 0 To Items.Count - 1
            Items(i).Value = state(3 * i)
            Items(i).Enabled = state(3 * i + 1)
            Items(i).ToolTip = state(3 * i + 2)
        Next
    End Sub

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim item As RadMenuItem = Items(eventArgument)
        If item.Enabled Then RaiseEvent ItemClick(Me, New RadMenuEventArgs(item))
    End Sub

    Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
        Get
            Return HtmlTextWriterTag.Ul
        End Get
    End Property

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        For i = 0 To Items.Count - 1
            Dim item = Items(i)
            writer.Write("<li><{0} title=""{1}""{2}>{3}</{0}></li>", If(item.Enabled, "a", "span"), HttpUtility.HtmlAttributeEncode(item.ToolTip),
                         If(item.Enabled, " href=""javascript:" & Page.ClientScript.GetPostBackEventReference(Me, i) & """", " class=""disabled"""), HttpUtility.HtmlEncode(item.Text))
        Next
    End Sub
End Class
