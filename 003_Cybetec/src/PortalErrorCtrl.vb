' Shows the message passed to the constructor inside a full-size div that scrolls on overflow,
' then lets the base WebControl render after it.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalErrorCtrl
	Inherits WebControl

	Private m_msg As String
	Public Sub New(ByVal Msg As String)
		m_msg = Msg
	End Sub

	Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

		writer.AddStyleAttribute("overflow", "auto")
        writer.AddStyleAttribute("width", "100%")
        writer.AddStyleAttribute("height", "100%")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
		writer.Write(m_msg)
		writer.RenderEndTag()
		MyBase.Render(writer)

	End Sub
End Class
