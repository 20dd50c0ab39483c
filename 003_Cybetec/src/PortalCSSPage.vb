''' <summary>
''' Base page for generated stylesheets. Its parameters come from the request query.
''' </summary>
Public Class PortalCSSPage
    Inherits System.Web.UI.Page

    Default ReadOnly Property Param(ByVal id As String) As String
        Get
            Return Request.Params(id)
        End Get
    End Property

    ReadOnly Property StyleID As String
        Get
            ' This has a couple of uses - first it differentiates between styles with identical parameters (different style contexts), 
            ' and second it provides a unique ID that can be used to search for style ids in case of style changes.
            Return Request.Params("StyleID")
        End Get
    End Property

    ''' <summary>
    ''' f of 0 gives c1 and 1 gives c2. Black and white at 0.5 give 127.5 per channel, rounded to
    ''' 128, so the result is "#808080". Values of f outside 0 to 1 can push a channel out of range.
    ''' </summary>
    Function ColorBlend(c1 As System.Drawing.Color, c2 As System.Drawing.Color, f As Single) As String
		Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(255, c1.R * (1.0 - f) + c2.R * f, c1.G * (1.0 - f) + c2.G * f, c1.B * (1.0 - f) + c2.B * f)

		' With alpha fixed at 255, Hex always gives eight digits, and the first two are dropped.
		Return "#" & Hex(c.ToArgb).Substring(2, 6)
	End Function

	Function ColorBlend(c1 As String, c2 As String, f As Single) As String
		' Unreadable colours fall back to black for the first and white for the second.
		Return ColorBlend(PortalHelper.SafeColor(c1, System.Drawing.Color.Black), PortalHelper.SafeColor(c2, System.Drawing.Color.White), f)
	End Function

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		MyBase.OnLoad(e)

		Response.AddHeader("Last-Modified", DateTime.UtcNow.ToString("r"))
		Response.ContentType = "text/css"
	End Sub
End Class
