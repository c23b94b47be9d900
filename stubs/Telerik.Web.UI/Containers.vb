' Stand-in for Telerik UI for ASP.NET AJAX (no registry here serves it): the plain controls, on System.Web's own.
' A full postback stands in for each AJAX request.

Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadCodeBlock
    Inherits Control
End Class

Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Class RadFilter
    Inherits Control
End Class

Public Class AjaxRequestEventArgs
    Inherits EventArgs
End Class

Public Class RadAjaxManager
    Inherits Control
    Implements IPostBackEventHandler

    Public Event AjaxRequest(sender As Object, e As AjaxRequestEventArgs)

    Public Sub Alert(text As String)
        ScriptManager.RegisterStartupScript(Page, Page.GetType(), "alert:" & text, "alert(" & HttpUtility.JavaScriptStringEncode(text, True) & ");", True)
    End Sub

    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs())
    End Sub
End Class

Public Class RadToolTip
    Inherits WebControl

    Public Property Text As String
        Get
            Return ToolTip
        End Get
        Set(value As String)
            ToolTip = value
        End Set
    End Property

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        If Text <> "" Then writer.Write("&#9432;")
    End Sub
End Class
