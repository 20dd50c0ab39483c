' Models one entry of a tab or menu strip and renders a list of entries as nested HTML tables. An
' entry either wraps a portal item or is a placeholder holding SubItems only. For a wrapped item,
' the title, description, tooltip, id, order and separators are read from the item's settings
' unless they are set explicitly. Sorter orders entries by ItemOrder, and a placeholder takes the
' lowest order found among its descendants. RenderItems drops hidden entries and emits start,
' between and end cells whose classes depend on whether neighbouring entries are active, followed
' by each entry's title or link.
Imports System.Web.UI
Imports PortalData
Imports System.Text

Public Class PortalSelectableItem
    Public Class Sorter
        Implements IComparer
        ''' <summary>
        ''' Subtracts the orders, so a negative result puts obj1 first: orders 10 and 30 give -20.
        ''' Both arguments must be PortalSelectableItem.
        ''' </summary>
        Public Function Compare(ByVal obj1 As Object, ByVal obj2 As Object) As Integer Implements System.Collections.IComparer.Compare
            If obj1 Is obj2 Then Return 0
            Dim itm1, itm2 As PortalSelectableItem
            itm1 = obj1
            itm2 = obj2
            Return (itm1.ItemOrder - itm2.ItemOrder)
        End Function
    End Class
    ''' <summary>
    ''' The wrapped portal item. Nothing marks a placeholder whose content is in SubItems.
    ''' </summary>
    Protected m_pItem As IPortalItem = Nothing
    Protected m_context As DataContext = Nothing
    Protected m_action As PortalAction = Nothing

    Protected m_title As String = ""
    Protected m_description As String = ""
    Protected m_active As Boolean = False
    Protected m_visible As Boolean = True
    Protected m_url As String = Nothing

    ''' <summary>
    ''' A non-Nothing list makes the entry a submenu, as IsSubMenu reports.
    ''' </summary>
    Public SubItems As ArrayList

    ''' <summary>
    ''' Prefix for the setting names read from the item, such as SelectableTitle and SelectableDesc,
    ''' and for the subtype SelectableItem. Subclasses override it to read other keys.
    ''' </summary>
    Protected Overridable ReadOnly Property ItemPrefix() As String
        Get
            Return "Selectable"
        End Get
    End Property


    Private m_id As String = Nothing

    Public Property Item() As IPortalItem
        Get
            Return m_pItem
        End Get
        Set(ByVal value As IPortalItem)
            m_pItem = value
        End Set
    End Property
    Public Property Context() As DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As DataContext)
            m_context = value
        End Set
    End Property

    Public ReadOnly Property ItemOrder() As Integer
        Get

            Dim itmOrder As Integer = 100
            ' Walks the placeholder tree with an explicit stack. An entry with an item contributes
            ' its order and is not searched further; a nested placeholder pushes its children
            ' instead. Example: children ordered 40, plus a placeholder holding an item ordered
            ' 25, give 25. With no item anywhere below, Integer.MaxValue is returned, which sorts
            ' the placeholder last.
            If Me.Item Is Nothing Then
                ' This is a Placeholder item that contains other items
                ' Find the smallest order of all the children
                Dim stk As New Generic.Stack(Of PortalSelectableItem)
                stk.Push(Me)
                itmOrder = Integer.MaxValue
                While stk.Count > 0
                    Dim sel As PortalSelectableItem = stk.Pop
                    If sel.Item IsNot Nothing Then
                        If sel.Item.ItemOrder < itmOrder Then itmOrder = sel.Item.ItemOrder
                    ElseIf sel.SubItems IsNot Nothing Then
                        For Each s As PortalSelectableItem In sel.SubItems
                            stk.Push(s)
                        Next
                    End If
                End While
            Else
                itmOrder = Me.Item.ItemOrder
            End If
            Return itmOrder
        End Get
    End Property
    Public Property Action() As PortalAction
        Get
            Return m_action
        End Get
        Set(ByVal value As PortalAction)
            m_action = value
        End Set
    End Property
    Public Property Title() As String
        Get
            ' An explicit title wins. Otherwise the item's prefixed Title setting is used, then
            ' the item's own Title. Without an item, an unset title stays empty.
            If m_title = "" Then
                If m_pItem IsNot Nothing Then
                    Dim itemTitle As String = Me.m_pItem(ItemPrefix & "Title")
                    If itemTitle = "" Then itemTitle = Me.m_pItem.Title
                    Return itemTitle
                End If
            End If
            Return m_title
        End Get
        Set(ByVal value As String)
            m_title = value
        End Set
    End Property
    Public Property Description() As String
        Get
            ' Falls back to the prefixed Desc setting and then to the item's Title.
            If m_description = "" Then
                If m_pItem IsNot Nothing Then
                    Dim title As String = Me.m_pItem(ItemPrefix & "Desc")
                    If title = "" Then title = Me.m_pItem.Title
                    Return title
                End If
            End If
            Return m_description
        End Get
        Set(ByVal value As String)
            m_description = value
        End Set
    End Property
    ''' <summary>
    ''' When a data context is set, Title is run through the script evaluator, so it may hold script
    ''' expressions. An empty result becomes "[Missing Title]". Extras may be Nothing, which &amp;
    ''' joins as an empty string.
    ''' </summary>
    Default Public ReadOnly Property TitleAndExtras(ByVal includeHandles As Boolean) As String
        Get
            Dim retVal As String
            If Not m_context Is Nothing Then
                retVal = PortalScript.PortalScriptedValue.EvalToString(Title, m_context, Nothing, Nothing, Nothing)
            Else
                retVal = Title
            End If
            If retVal = "" Then
                retVal = "[Missing Title]"
            End If
            retVal = Extras(includeHandles) & retVal
            Return retVal
        End Get
    End Property
    Public Property Active() As Boolean
        Get
            Return m_active
        End Get
        Set(ByVal value As Boolean)
            m_active = value
        End Set
    End Property
    Public Property Visible() As Boolean
        Get
            Return m_visible
        End Get
        Set(ByVal value As Boolean)
            m_visible = value
        End Set
    End Property
    Public ReadOnly Property Extras(ByVal includeHandles As Boolean) As String
        Get
            Dim retVal As String = Nothing

            ' The admin icon link is produced only when handles are requested and the item is
            ' adminable with a subtype equal to ItemPrefix plus Item, e.g. SelectableItem.
            ' Otherwise Nothing is returned.
            If includeHandles AndAlso _
                m_pItem IsNot Nothing AndAlso m_pItem.IsAdminable AndAlso _
              PortalItemHelper.GetSubType(m_pItem) = ItemPrefix & "Item" Then
                Dim sb As New System.Text.StringBuilder
                sb.Append("<a href=""javascript:_refreshPortalAdmin('")
                sb.Append(m_pItem.ItemID.ToString())
                sb.Append("');"">")
                sb.Append("<img align=absmiddle src=""Styles/Standard/Layout/Icons/window_gear.gif"" border=0>")
                sb.Append("</a>")
                sb.Append("&nbsp;")
                retVal = sb.ToString
            End If
            Return retVal
        End Get
    End Property

    Public ReadOnly Property IsSubMenu() As Boolean
        Get
            Return (Me.SubItems IsNot Nothing)
        End Get
    End Property

    Public Property Url() As String
        Get
            ' Without an explicit URL, the link is rebuilt from the context's site and action on
            ' every read. An explicit empty string is returned as is.
            If Me.m_url Is Nothing AndAlso m_context IsNot Nothing Then
                Return m_context.Site.BuildUrlToItemAction(m_context, m_action)
            End If
            Return Me.m_url
        End Get
        Set(ByVal value As String)
            m_url = value
        End Set
    End Property
    Public Property ID() As String
        Get
            ' An explicit non-empty id wins over the item's id. A placeholder returns the stored
            ' id even when it is unset.
            If m_pItem Is Nothing OrElse m_id <> "" Then Return m_id
            Return m_pItem.ItemID.ToString
        End Get
        Set(ByVal value As String)
            m_id = value
        End Set
    End Property

    Private m_hint As String
    Public Property ToolTip() As String
        Get
            ' Same precedence as ID, but falls back to the item's Hint setting.
            If m_hint <> "" OrElse m_pItem Is Nothing Then Return m_hint
            Return m_pItem("Hint")
        End Get
        Set(ByVal value As String)
            m_hint = value
        End Set
    End Property
    <Flags()> Public Enum SeparatorFlags
        Before = 1
        After = 2
    End Enum
    ''' <summary>
    ''' 32768 marks "not yet read from the item"; it lies outside the Before and After flags.
    ''' </summary>
    Private m_separatorFlags As SeparatorFlags = CType(32768, SeparatorFlags)

    Public Property Separators() As SeparatorFlags
        Get


            ' On the first read the flags are reset to 0, then parsed from the MenuSeparator
            ' setting: "Before, After" gives 3. A parse failure is swallowed and leaves 0. The
            ' result is kept, so the setting is read at most once unless the sentinel is assigned
            ' again.
            If m_separatorFlags = CType(32768, SeparatorFlags) Then
                m_separatorFlags = CType(0, SeparatorFlags)
                Try
                    If Not Me.m_pItem Is Nothing Then
                        Dim sep As String = m_pItem("MenuSeparator")
                        If sep <> "" Then
                            m_separatorFlags = CType([Enum].Parse(GetType(SeparatorFlags), sep), SeparatorFlags)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

            Return m_separatorFlags
        End Get
        Set(ByVal Value As SeparatorFlags)
            m_separatorFlags = Value
        End Set
    End Property

    ''' <summary>
    ''' Orientation "left" or "right" turns the separator into a row break, so each entry gets its
    ''' own row; any other value lays entries out in one row. An empty style name defaults to
    ''' tab_std.
    ''' </summary>
    Public Shared Sub RenderItems(ByVal items As ICollection, ByVal stylename As String, ByVal writer As HtmlTextWriter, ByVal menuname As String, ByVal orientation As String, Optional ByVal includeHandles As Boolean = True)
        If stylename = "" Then stylename = "tab_std"
        Dim vertical As Boolean = False
        Select Case orientation
            Case "right", "left" : vertical = True
        End Select
        Dim itemSeparator As String = CType(IIf(vertical, "</TR><TR><TD class=""tab_sep""></TD></TR><TR>", "<TD class=""tab_sep""></TD>"), String)

        Dim selitems As New Generic.List(Of PortalSelectableItem)
        If items IsNot Nothing Then
            For Each selitem As PortalSelectableItem In items
                If selitem IsNot Nothing AndAlso selitem.Visible Then selitems.Add(selitem)
            Next
        End If


     ' With nothing visible, a single placeholder table with a spacer image is written so the
     ' strip keeps its shape.
     If selitems.Count = 0 Then
        writer.Write("<TABLE class=""" & stylename & """><TR><TD class=""tab_cs""></TD><TD class=""tab_c""><img class=""tab_c"" src=""Images/spacer.gif""/></TD><TD class=""tab_ce""></TD></TR></TABLE>")
     Else
        writer.Write("<TABLE class=""" & stylename & """><TR><TD class=""tab_s""></TD>" & itemSeparator & _
                     "<TD class=""tablist""><TABLE border=0 cellpadding=0 cellspacing=0 class=""tablist""><TR>")
        Dim previousActive As Boolean = False
        Dim firstItem As Boolean = True

        For Each itm As PortalSelectableItem In selitems
           ' Edge cell classes encode the neighbours' states. If the previous entry was active the
           ' cell is tab_ai; else if the current one is active it is tab_ia; otherwise tab_ii. The
           ' first entry uses tab_sa or tab_si. Example: inactive, active, inactive yields tab_si,
           ' tab_ia, tab_ai, then tab_ie at the end.
           If Not firstItem Then
              If previousActive Then
                 writer.Write("<TD class=""tab_ai""></TD>" & itemSeparator)
              ElseIf itm.Active Then
                 writer.Write("<TD class=""tab_ia""></TD>" & itemSeparator)
              Else
                 writer.Write("<TD class=""tab_ii""></TD>" & itemSeparator)
              End If
           Else
              If itm.Active Then
                 writer.Write("<TD class=""tab_sa""></TD>" & itemSeparator)
              Else
                 writer.Write("<TD class=""tab_si""></TD>" & itemSeparator)
              End If
           End If
           firstItem = False
           writer.Write("<TD class=""" & CType(IIf(itm.Active, "tab_a", "tab_i"), String) & """><nobr>")
           Dim url As String = itm.Url
           ' Active entries and entries without a URL show the evaluated title with extras as
           ' plain text. Others get their extras plus a link whose text is the raw Title, not
           ' passed through the script evaluator.
           If itm.Active OrElse url = "" Then
              writer.Write(itm.TitleAndExtras(includeHandles))
           Else
              writer.Write(itm.Extras(includeHandles))
              writer.Write("<SPAN class=""Clickable""><A href=""" & url & """>")
              writer.Write(itm.Title)
              writer.Write("</A></SPAN>")
           End If
           writer.Write("</nobr></TD>" & itemSeparator)
           previousActive = itm.Active
        Next
        ' The closing cell mirrors the last entry's state: tab_ae after an active entry, tab_ie
        ' otherwise.
        If Not firstItem Then
           If previousActive Then
              writer.Write("<TD class=""tab_ae""></TD>")
           Else
              writer.Write("<TD class=""tab_ie""></TD>")
           End If
        End If
        writer.Write("</TR></TABLE></TD>" & itemSeparator & "<TD class=""tab_e""></TD></TR></TABLE>")
     End If
    End Sub
End Class
