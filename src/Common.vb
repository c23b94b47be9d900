Imports System.IO

Namespace Passwordstate

    Public Class Common
        ' Sends a session without a signed-in user to the sign-in page, which brings the user back to pagePath.
        Public Shared Sub QuerySessionStatus(pagePath As String)
            ' Redirect ends the request by default, so when no user is in session nothing after
            ' this call runs.
            If HttpContext.Current.Session("UserID") Is Nothing Then HttpContext.Current.Response.Redirect("/default.aspx?ReturnUrl=" & HttpUtility.UrlEncode(pagePath))
        End Sub

        ''' <summary>
        ''' Greys out and blocks clicks on anything with the disabled classes, including the
        ''' disabled items the menu stub renders with class disabled.
        ''' </summary>
        Public Shared Function ReturnCSSStyling() As String
            Return "<style>body{font-family:Arial,sans-serif;font-size:13px}.stLink_Disabled,.disabled{color:#999;pointer-events:none}ul{list-style:none;padding:0}</style>"
        End Function

        ' Sends dt to the browser as a CSV download, without the columns named in excludedColumns; dates take dateFormat.
        Public Shared Sub CreateCSVfile(option1 As Boolean, dt As DataTable, dateFormat As String, option2 As String, option3 As String, option4 As String,
                                        option5 As String, option6 As String, option7 As String, option8 As String, option9 As String, option10 As String,
                                        option11 As String, output As TextWriter, includeHeaders As Boolean, excludedColumns As String())
            Dim columns = dt.Columns.Cast(Of DataColumn).Where(Function(column) Not excludedColumns.Contains(column.ColumnName)).ToList()
            Dim response = HttpContext.Current.Response
            ' Clear drops whatever was buffered for the page before this call, so none of it is
            ' sent ahead of the CSV rows.
            response.Clear()
            response.ContentType = "text/csv"
            response.AddHeader("Content-Disposition", "attachment; filename=Export.csv")
            If includeHeaders Then output.WriteLine(String.Join(",", columns.Select(Function(column) CsvField(column.ColumnName))))
            For Each row As DataRow In dt.Rows
                ' Dates go through dateFormat and every other value through ToString, so a DBNull
                ' field becomes an empty field between its commas.
                output.WriteLine(String.Join(",", columns.Select(Function(column) CsvField(If(TypeOf row(column) Is DateTime, CDate(row(column)).ToString(dateFormat), row(column).ToString())))))
            Next
            ' End stops the request here, so the page's own markup is never written after the CSV.
            response.End()
        End Sub

        Private Shared Function CsvField(value As String) As String
            ' Only values holding a comma, a quote or a line break are quoted, with inner quotes
            ' doubled: a"b,c becomes "a""b,c".
            If value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
            Return """" & value.Replace("""", """""") & """"
        End Function
    End Class

End Namespace
