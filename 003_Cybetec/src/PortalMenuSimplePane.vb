' Concrete menu pane that renders the tree as nested HTML tables. RenderItems opens an outer
' table, whose class comes from the themed "MenuStyle" or falls back to "Menu", sorts the
' top-level items and calls RenderItem for each. RenderItem recurses into submenus at depth + 1,
' nesting a SubMenu table inside the submenu's cell. The "MenuOrientation" value decides the
' layout: "horizontal" puts items as cells in one row, and anything else gives one row per item.
' Separators are drawn before or after items according to their Separators flags, and a ByRef flag
' shared between siblings prevents doubled separators.
Imports System.Collections.Generic
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class PortalMenuSimplePane
    Inherits PortalMenuPane

    ''' <summary>
    ''' Adds the menu style choice after the base pane's admin fields.
    ''' </summary>
    Public Overrides ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As ArrayList
        Get
            Dim fields As ArrayList = MyBase.GetAdminFieldList(context)
            ' Add style
            context.Site.Styles.CreateStyleChoice(fields, context.Item, PortalStyleThemeComponent.Menu, "MenuStyle", FieldGroups.AppearanceStyleMenu, context)
            Return fields
        End Get
    End Property

    Protected Overrides Sub RenderItems(ByVal items As System.Collections.ICollection, ByVal script As System.Text.StringBuilder, ByVal menuname As String, Optional ByVal top As Boolean = False, Optional ByVal includeHandles As Boolean = True)
        Dim itemIndex As Integer
        Dim prevSep As Boolean
        Dim collect As IList
        Dim vertical As Boolean
        Dim prevStyle As PortalStyles.PortalStyleReference = Nothing
        Dim menuStyle As PortalStyles
        Dim menuStyleName As String
        menuStyle = PaneContext.Site.Styles
        menuStyleName = PaneContext.Item.Value("MenuStyle")

        If Not menuStyle Is Nothing Then
            ' Uses the themed menu style's CSS class; falls back to "Menu" when the site has no
            ' styles or no themed style is found.
            prevStyle = menuStyle.ThemedStyle(PaneContext.Item, PortalStyleThemeComponent.Menu, PaneContext.Item, PaneContext, "MenuStyle", True)
            If Not prevStyle Is Nothing Then
                script.Append("<table class=""" & prevStyle.CSSClass & """>")
            Else
                script.Append("<table class=Menu>")
            End If
        Else
            script.Append("<table class=Menu>")
        End If

        collect = SortedItems(items)
        ' Any value other than exactly "horizontal", including an empty one, gives a vertical
        ' menu.
        vertical = Not PaneContext.Item.Value("MenuOrientation") = "horizontal"

        ' In horizontal mode all top-level cells share one row.
        If Not vertical Then script.Append("<tr class=""Menu_Depth1"">")

        ' Add the highest level items
        prevSep = False
        ' isFirst and isLast come from the sorted index, so with three items index 0 is first and
        ' index 2 is last. prevSep is passed ByRef and carries separator state from one item to
        ' the next.
        For itemIndex = 0 To collect.Count - 1
            RenderItem(vertical, CType(collect(itemIndex), PortalMenu.MenuItem), 0, script, itemIndex = 0, itemIndex = collect.Count - 1, prevSep, includeHandles)
        Next

        If Not vertical Then script.Append("</tr>")
        script.Append("</table>")
    End Sub

    Protected Sub RenderItem(ByVal vertical As Boolean, ByVal item As PortalMenu.MenuItem, ByVal depth As Integer, ByVal script As StringBuilder, ByVal isFirst As Boolean, ByVal isLast As Boolean, ByRef prevWasSeparator As Boolean, ByVal includeHandles As Boolean)
        Dim subItemIndex As Integer
        Dim collect As IList
        Dim prevSep As Boolean
        ' Depth is clamped in the class suffix: depth 0 gives "_Depth1", depth 3 gives "_Depth4",
        ' and depth 7 still gives "_Depth4".
        Dim depthStr As String = "_Depth" & (Math.Min(4, depth + 1)).ToString
        Dim activeFlag As Integer
        Dim prevLink As String

        prevLink = item.Url
        ' A leading separator is wanted only for a non-first item with the Before flag set;
        ' activeFlag holds this as 1 or 0.
        If Not isFirst AndAlso (item.Separators And PortalSelectableItem.SeparatorFlags.Before) <> 0 Then activeFlag = 1 Else activeFlag = 0
        ' Integer And Boolean: Not False is -1, so 1 And -1 = 1 draws the spacer, while Not True
        ' is 0, so 1 And 0 = 0 skips it when the previous sibling already drew a trailing
        ' separator.
        If activeFlag And (Not prevWasSeparator) Then ' Output the spacer
            If vertical Then
                script.Append("<tr class=""Sep" & depthStr & """>")
                script.Append("<td></td>")
                script.Append("</tr>")
            Else
                script.Append("<td class=""HSep" & depthStr & """></td>")
            End If
        End If

        ' A submenu shows its own label cell, then a nested table of its children inside the same
        ' cell; its extras always get handles, while leaf items follow includeHandles.
        If item.IsSubMenu Then ' Add a submenu instead
            If vertical Then
                script.Append("<tr class=""Menu" & depthStr & """>")
            End If
            script.Append("<td><div" & IIf(item.Active, " class=""MenuActive""", String.Empty) & ">")
            script.Append(item.Extras(True))
            If prevLink <> "" Then
                ' The item URL is used as the onclick script and attribute-encoded; items without
                ' a URL get a plain label span.
                script.Append("<span class=""MenuClickable"" onclick=""" & HttpUtility.HtmlAttributeEncode(prevLink) & """>")
            Else
                script.Append("<span class=""MenuLabel"">")
            End If
            script.Append(HttpUtility.HtmlEncode(item.Title))
            script.Append("</span></div>")
            script.Append("<table class=""SubMenu" & depthStr & """>")

            ' Add this item's children to the menu if present
            collect = SortedItems(item.SubItems)

            ' Each level starts with its own separator flag, so a trailing separator at this level
            ' does not suppress a leading one among the children.
            prevSep = False
            For subItemIndex = 0 To collect.Count - 1
                RenderItem(vertical, CType(collect(subItemIndex), PortalMenu.MenuItem), depth + 1, script, subItemIndex = 0, subItemIndex = collect.Count - 1, prevSep, includeHandles)
            Next

            script.Append("</table>")
            script.Append("</td>")
            If vertical Then script.Append("</tr>")
        Else ' Add an item
            ' In horizontal mode a leaf item is only a cell inside the shared row.
            If vertical Then
                script.Append("<tr class=""MenuItem" & depthStr & """>")
            End If
            script.Append("<td><div" & IIf(item.Active, " class=""MenuActive""", String.Empty) & ">")
            script.Append(item.Extras(includeHandles))
            If prevLink <> "" Then
                script.Append("<span class=""MenuClickable"" onclick=""" & HttpUtility.HtmlAttributeEncode(prevLink) & """>")
            Else
                script.Append("<span class=""MenuLabel"">")
            End If
            script.Append(HttpUtility.HtmlEncode(item.Title))
            script.Append("</span></div>")
            script.Append("</td>")
            If vertical Then
                script.Append("</tr>")
            End If
        End If

        ' If required, add a trailing separator
        If Not isLast AndAlso (item.Separators And PortalSelectableItem.SeparatorFlags.After) <> 0 Then
            ' A trailing separator is drawn only for a non-last item with the After flag, using a
            ' row when vertical or a cell when horizontal.
            If vertical Then
                script.Append("<tr class=""Sep" & depthStr & """>")
                script.Append("<td></td>")
                script.Append("</tr>")
            Else
                script.Append("<td class=""HSep" & depthStr & """></td>")
            End If
            ' Tells the next sibling to skip its leading separator; any other outcome resets the
            ' flag to False.
            prevWasSeparator = True
        Else
            prevWasSeparator = False
        End If
    End Sub
End Class
