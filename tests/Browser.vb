Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' Drives the served page as a browser does: one session, the form's fields posted back with the user's changes.
Public Class Browser
    Public Const PageUrl As String = "http://127.0.0.1:8080/viewhosts.aspx"
    ''' <summary>
    ''' The cookie container keeps the session cookie, so every request shares one server session;
    ''' redirects are not followed, so tests can read the Location of a redirect.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False})
    Public Response As HttpResponseMessage
    Public Html As String
    Public Fields As New List(Of KeyValuePair(Of String, String))

    Public Sub New()
        Open()
    End Sub

    Public Sub Open()
        Take(client.GetAsync(PageUrl).Result)
    End Sub

    ' What the browser sends back: enabled inputs, ticked boxes and radios, each select's chosen option.
    Private Sub Take(answer As HttpResponseMessage)
        Response = answer
        Html = answer.Content.ReadAsStringAsync().Result
        Fields.Clear()
        ' Each select is matched together with its options so the chosen one can be read; a select
        ' with no option marked selected posts an empty value, and values are HTML-decoded as a
        ' browser would.
        For Each tag As Match In Regex.Matches(Html, "<input [^>]*>|<select [^>]*>[\s\S]*?</select>")
            Dim name = Attribute(tag.Value, "name")
            If tag.Value.Contains(" disabled") OrElse (Regex.IsMatch(tag.Value, "type=""(checkbox|radio)""") AndAlso Not tag.Value.Contains(" checked")) Then Continue For
            Dim value = If(tag.Value.StartsWith("<select"), Regex.Match(tag.Value, "value=""(\d+)"" selected").Groups(1).Value, Attribute(tag.Value, "value"))
            If name <> "" Then Fields.Add(New KeyValuePair(Of String, String)(name, HttpUtility.HtmlDecode(value)))
        Next
    End Sub

    Private Shared Function Attribute(tag As String, name As String) As String
        ' The leading space keeps name from matching the end of a longer attribute such as
        ' data-name.
        Return Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value
    End Function

    Public Sub SetField(name As String, value As String)
        ' Removes every entry of that name first, so setting a check box list to "" leaves no box
        ' of it ticked.
        Fields.RemoveAll(Function(field) field.Key = name)
        Fields.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

    ' The value of the option or check box of the combo box name that shows text.
    Private Function ItemValue(name As String, text As String) As String
        ' Searches from the first element with that name onward, so the first matching option or
        ' label after it wins; no match gives "".
        Dim list = Html.Substring(Html.IndexOf("name=""" & name & """"))
        Return Regex.Match(list, "value=""(\d+)""[^>]*>" & Regex.Escape(text) & "<").Groups(1).Value
    End Function

    Public Sub Choose(name As String, text As String)
        SetField(name, ItemValue(name, text))
    End Sub

    Public Sub Tick(name As String, text As String)
        ' Adds without removing, so several ticks post repeated keys, which ASP.NET joins with
        ' commas for the combo box to split.
        Fields.Add(New KeyValuePair(Of String, String)(name, ItemValue(name, text)))
    End Sub

    Public Sub TickRow(hostName As String)
        ' Finds the select box whose next cell holds the host's link and posts its row index under
        ' the name that GridClientSelectColumn gives its check boxes.
        Fields.Add(New KeyValuePair(Of String, String)("RadGrid1$select", Regex.Match(Html, "value=""(\d+)"" /></td><td>\s*<a[^>]*>" & hostName & "</a>").Groups(1).Value))
    End Sub

    Public Function PostBack(target As String, Optional argument As String = "") As Browser
        SetField("__EVENTTARGET", target)
        SetField("__EVENTARGUMENT", argument)
        Dim body = String.Join("&", Fields.Select(Function(field) field.Key & "=" & HttpUtility.UrlEncode(field.Value)))
        Take(client.PostAsync(PageUrl, New StringContent(body, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result)
        Return Me
    End Function

    ' Clicks the item of the host's row menu.
    Public Function ClickMenu(hostName As String, itemText As String) As Browser
        Dim row = Html.Substring(Html.IndexOf(">" & hostName & "</a>"))
        ' Looks only between the host's link and the end of its row; menu links are written
        ' unencoded, so their __doPostBack quotes appear raw, and the one-digit pattern reaches
        ' item indexes 0 to 9 only.
        Dim item = Regex.Match(row.Substring(0, row.IndexOf("</tr>")), "__doPostBack\('([^']+)','(\d)'\)"">" & itemText & "<")
        Return PostBack(item.Groups(1).Value, item.Groups(2).Value)
    End Function

    Public Function ClickHost(hostName As String) As Browser
        ' The host link's href is attribute-encoded, so the quotes of its __doPostBack call appear
        ' as &#39;.
        Return PostBack(Regex.Match(Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & hostName & "</a>").Groups(1).Value)
    End Function

    Public ReadOnly Property Location As String
        Get
            Return Response.Headers.Location.OriginalString
        End Get
    End Property

    Public Function Shows(hostName As String) As Boolean
        Return Html.Contains(">" & hostName & "</a>")
    End Function
End Class
