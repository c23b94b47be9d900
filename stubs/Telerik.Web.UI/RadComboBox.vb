' Stand-in for Telerik's RadComboBox: a select, or a list of check boxes, whose items, selection and ticks
' are kept in view state and take what the browser posts.
Imports System.Collections.Specialized

Public Class RadComboBoxItem
    Public Property Text As String = ""
    Public Property Value As String = ""
    Public Property Selected As Boolean
    Public Property Checked As Boolean
End Class

Public Class RadComboBoxSelectedIndexChangedEventArgs
    Inherits EventArgs
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class RadComboBox
    Inherits WebControl
    Implements IPostBackDataHandler

    Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)
    Public Property AutoPostBack As Boolean
    Public Property CheckBoxes As Boolean

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Items As New List(Of RadComboBoxItem)

    Public ReadOnly Property CheckedItems As IList(Of RadComboBoxItem)
        Get
            Return Items.FindAll(Function(item) item.Checked)
        End Get
    End Property

    Public ReadOnly Property SelectedItem As RadComboBoxItem
        Get
            Return If(Items.Find(Function(item) item.Selected), Items.FirstOrDefault())
        End Get
    End Property

    Public Property SelectedValue As String
        Get
            Return If(SelectedItem Is Nothing, "", SelectedItem.Value)
        End Get
        Set(value As String)
            SelectItem(Items.Find(Function(item) item.Value = value))
        End Set
    End Property

    Public Function FindItemByText(text As String) As RadComboBoxItem
        Return Items.Find(Function(item) item.Text = text)
    End Function

    Private Sub SelectItem(selected As RadComboBoxItem)
        If selected Is Nothing Then Return
        Items.ForEach(Sub(item) item.Selected = item Is selected)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Dim state As New List(Of String)
        For Each item In Items
            state.AddRange({item.Text, item.Value, item.Selected, item.Checked})
        Next
        Return New Pair(MyBase.SaveViewState(), state.ToArray())
    End Function

    Protected Overrides Sub LoadViewState(savedState As Object)
        MyBase.LoadViewState(savedState.First)
        Dim state As String() = savedState.Second
        Items.Clear()
        For i = 0 To state.Length - 1 Step 4
            Items.Add(New RadComboBoxItem With {.Text = state(i), .Value = state(i + 1), .Selected = state(i + 2), .Checked = state(i + 3)})
        Next
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim posted As String() = postCollection(postDataKey).Split(","c)
        If CheckBoxes Then
            For i = 0 To Items.Count - 1
                Items(i).Checked = posted.Contains(i.ToString())
            Next
            Return False
        End If
        Dim chosen As RadComboBoxItem = Items(posted(0))
        If chosen Is SelectedItem Then Return False
        SelectItem(chosen)
        Return True
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs())
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        AddAttributesToRender(writer)
        If CheckBoxes Then
            writer.RenderBeginTag("span")
            writer.Write("<input type=""hidden"" name=""{0}"" value="""" />", UniqueID)
            For i = 0 To Items.Count - 1
                writer.Write("<label><input type=""checkbox"" name=""{0}"" value=""{1}""{2} />{3}</label>", UniqueID, i, If(Items(i).Checked, " checked", ""), HttpUtility.HtmlEncode(Items(i).Text))
            Next
        Else
            writer.AddAttribute("name", UniqueID)
            If AutoPostBack Then writer.AddAttribute("onchange", Page.ClientScript.GetPostBackEventReference(Me, ""))
            ' Renders a native select whose option values are item indexes and whose change posts
            ' the whole page; Telerik's RadComboBox instead renders its own input and drop-down
            ' markup driven by client script.
            writer.RenderBeginTag("select")
            For i = 0 To Items.Count - 1
                writer.Write("<option value=""{0}""{1}>{2}</option>", i, If(Items(i) Is SelectedItem, " selected", ""), HttpUtility.HtmlEncode(Items(i).Text))
            Next
        End If
        writer.RenderEndTag()
    End Sub
End Class
