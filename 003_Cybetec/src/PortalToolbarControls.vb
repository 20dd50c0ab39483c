' Builds the administrative toolbar frame around page content. PortalToolbarControl entries are
' collected in a PortalToolbarControlCollection and flattened into a delimited string for client
' script. PortalToolbarPrefix leaves a table, row, cell and div open, and only
' PortalToolbarPostfix closes them, so both must render around the content with the prefix first.
' The postfix script then looks up the toolbar_site and ruler_site cells the prefix emitted and
' builds the toolbar into them.
Imports System.Web.UI
Public Class PortalToolbarControl
    Public CmdID As String
    Public Group As String
    Public Text As String
    ''' <summary>
    ''' Holds the Boolean as text ("True" or "False" from CStr). SerializeToJScript converts it back
    ''' with CBool, so other text assigned here makes serialization throw.
    ''' </summary>
    Public Enabled As String
    Public Item As IPortalItem

    Public Delegate Sub ClickEventHandler(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
    Public Event Click As ClickEventHandler

    ''' <summary>
    ''' Raises Click to each attached handler, including one wired by the constructor; with no
    ''' handlers nothing happens.
    ''' </summary>
    Public Overridable Sub OnClick(ByVal e As PortalActionButtonClickEventArgs)
        RaiseEvent Click(Me, e)
    End Sub

    Public Sub New(ByVal cmdID As String, ByVal group As String, ByVal text As String, ByVal enabled As Boolean, Optional ByVal handler As ClickEventHandler = Nothing, Optional ByVal item As IPortalItem = Nothing)
        Me.CmdID = cmdID
        Me.Group = group
        Me.Text = text
        Me.Enabled = CStr(enabled)
        Me.Item = item
        ' The handler is optional; when supplied it is subscribed here, so callers need not call
        ' AddHandler themselves.
        If (Not handler Is Nothing) Then AddHandler Click, handler
    End Sub
End Class

Public Class PortalToolbarControlCollection
    Inherits CollectionBase

    Public Sub Add(ByVal toolbarControl As PortalToolbarControl)
        List.Add(toolbarControl)
    End Sub

    ''' <summary>
    ''' Entries are separated by ";" and fields by ",", written verbatim:
    ''' CmdID,Group,Text,1|0[,ItemID]. For example, a control "save","edit","Save",True with item
    ''' 42, followed by "del","edit","Delete",False with no item, gives
    ''' "save,edit,Save,1,42;del,edit,Delete,0".
    ''' </summary>
    Public Function SerializeToJScript() As String
        Dim sb As New System.Text.StringBuilder
        Dim control As PortalToolbarControl
        For Each control In List
            ' The separator goes before every entry except the first, so there is no trailing
            ' semicolon; an empty collection yields an empty string.
            If sb.Length > 0 Then sb.Append(";")
            sb.Append(control.CmdID)
            sb.Append(",")
            sb.Append(control.Group)
            sb.Append(",")
            sb.Append(control.Text)
            sb.Append(",")
            sb.Append(IIf(CBool(control.Enabled), "1", "0"))
            ' The item ID is a fifth field only when an item is attached, so entries carry four or
            ' five fields.
            If (Not control.Item Is Nothing) Then
                sb.Append(",")
                sb.Append(control.Item.ItemID)
            End If
        Next
        Return sb.ToString()
    End Function
End Class

Public Class PortalToolbarPrefix
    Inherits System.Web.UI.Control

    ''' <summary>
    ''' Opens the outer table, row, cell and div without closing them; PortalToolbarPostfix writes
    ''' the matching closing tags.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.WriteLine("<table class=""admin_frame"" cellspacing=""0"" cellpadding=""0"">")
        writer.WriteLine("	<tr class=""admin_head"" id=""AdminHead"">")
        writer.WriteLine("		<td class=""admin_head"">")
        writer.WriteLine("			<table class=""admin_head"" cellspacing=""0"" cellpadding=""0"">")
        writer.WriteLine("				<tr class=""admin_head_title"">")
        writer.WriteLine("					<td class=""admin_head_title"">Cybetec&nbsp;</td>")
        writer.WriteLine("					<td class=""admin_head_toolbars"" id=""toolbar_site""></td>")
        writer.WriteLine("				</tr>")
        writer.WriteLine("				<tr class=""admin_head_rulers"">")
        writer.WriteLine("					<td class=""admin_head_rulers"" id=""ruler_site"" valign=""top"" colspan=""2""></td>")
        writer.WriteLine("				</tr>")
        writer.WriteLine("				<tr class=""admin_head_bottom"">")
        writer.WriteLine("					<td class=""admin_head_bottom"" colspan=""2""></td>")
        writer.WriteLine("				</tr>")
        writer.WriteLine("			</table>")
        writer.WriteLine("		</td>")
        writer.WriteLine("	</tr>")
        writer.WriteLine("	<tr class=""page_cell"">")
        writer.WriteLine("		<td class=""page_cell"" id=""PageCell"" valign=""top"">")
        writer.WriteLine("			<div class=""page_cell"">")
    End Sub
End Class

Public Class PortalToolbarPostfix
    Inherits System.Web.UI.Control

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.WriteLine("           </div>")
        writer.WriteLine("		</td>")
        writer.WriteLine("	</tr>")
        writer.WriteLine("</table>")
        writer.WriteLine("<script type=""text/javascript"">")
        ' These lookups depend on the ruler_site and toolbar_site cells that PortalToolbarPrefix
        ' wrote earlier in the page.
        writer.WriteLine("var ruler_site = paj_getElementByID('ruler_site');")
        writer.WriteLine("var toolbar_site = paj_getElementByID('toolbar_site');")
        writer.WriteLine("var toolbar = plp_BuildToolbar( toolbar_site );")
        writer.WriteLine("plp_UpdateToolbar();")
        ' Selects 'trace' or 'notrace' in the client's trace group according to the session
        ' trace's Tracing flag.
        writer.WriteLine("toolbar.setGroupCommandState( 'trace', '" & IIf(PortalTrace.Current.Tracing, "trace", "notrace") & "', true );")
        writer.WriteLine("</script>")
    End Sub
End Class
