''' <summary>
''' Renders a plain HTML report of the requesting browser's name, version, script support and the
''' page's client target, all read from Page.Request.Browser when the control is drawn.
''' </summary>
Public Class AdaptiveControl
    Inherits System.Web.UI.WebControls.WebControl

    Protected Overrides Sub Render(ByVal objWriter As System.Web.UI.HtmlTextWriter)
        objWriter.Write("<BR>")
        objWriter.Write("Browser is: ")
        objWriter.Write(Page.Request.Browser.Browser)

        objWriter.Write("<BR>")
        objWriter.Write("Browser version is: ")
        objWriter.Write(Page.Request.Browser.Version)

        objWriter.Write("<BR>")
        ' The two script checks are independent, so both messages can appear, and nothing
        ' separates them.
        If Page.Request.Browser.JavaScript Then
            objWriter.Write("Browser supports JavaScript")
        End If
        If Page.Request.Browser.VBScript Then
            objWriter.Write("Browser supports VBScript")
        End If

        ' The comparisons are exact and case-sensitive.
        If Page.Request.Browser.Browser = "IE" Then
            objWriter.Write("<BR>IE rocks!")
        End If

        If Page.Request.Browser.Browser = "Netscape" Then
            objWriter.Write("<BR>Netscape rolls!")
        End If

        objWriter.Write("<BR>Client target is " & Page.ClientTarget)
    End Sub

End Class
