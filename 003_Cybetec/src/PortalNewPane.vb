Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalNewPane
  Inherits System.Web.UI.UserControl
  Implements IPortalItemControl, IPortalAdminableControl, IPortalDeferedRenderCtrl, System.Web.UI.IPostBackEventHandler, ISubLayoutPane

#Region " Web Form Designer Generated Code "

  'This call is required by the Web Form Designer.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub
  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    InitializeComponent()
  End Sub

#End Region

  Public Event Command(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.CommandEventArgs)

  Protected Enum PopupModeTypes
    POPUP_ICONS = 0
    POPUP_DETAILS = 1
  End Enum
  Protected Property PopupMode() As PopupModeTypes
    Get
      Return m_popupMode
    End Get
    Set(ByVal Value As PopupModeTypes)
      m_popupMode = Value
    End Set
  End Property
  Private m_popupMode As PopupModeTypes = PopupModeTypes.POPUP_DETAILS

  Public Property ShowMode() As ISubLayoutPane.ShowModeTypes Implements ISubLayoutPane.ShowMode
    Get
      Return m_showMode
    End Get
    Set(ByVal Value As ISubLayoutPane.ShowModeTypes)
      m_showMode = Value
    End Set
  End Property
  Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL

  Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
    Get
      Return m_context
    End Get
    Set(ByVal Value As PortalData.DataContext)
      m_context = Value
    End Set
  End Property
  Private m_context As PortalData.DataContext

  '================================'
  ' IPortalAdminableControl Bits...'
  '--------------------------------'
  Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
    Get
      Dim ar As New ArrayList
      Return ar
    End Get
  End Property
  Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
    Return False
  End Function

  Protected Overrides Sub LoadViewState(ByVal savedState As Object)
    Dim s As Object() = CType(savedState, Object())
    ShowPopup = CBool(s(1))
    ShowMode = CType(CInt(s(2)), ISubLayoutPane.ShowModeTypes)
    PopupMode = CType(CInt(s(3)), PopupModeTypes)

    MyBase.LoadViewState(s(0))
  End Sub
  Protected Overrides Function SaveViewState() As Object
    Dim s(3) As Object

    s(0) = MyBase.SaveViewState()
    s(1) = ShowPopup
    s(2) = ShowMode
    s(3) = PopupMode

    Return s
  End Function
  Public Property ShowPopup() As Boolean
    Get
      Return m_showPopup
    End Get
    Set(ByVal Value As Boolean)
      m_showPopup = Value
    End Set
  End Property
  Public Overrides Sub DataBind()
    ShowPopup = PaneContext.Item.ItemSettings.GetBooleanSetting("ShowPopup", True)

    MyBase.DataBind()
  End Sub
  Protected m_showPopup As Boolean = True

  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    EnsureChildControls()
    MyBase.OnLoad(e)
  End Sub

  Protected Overrides Sub CreateChildControls()
    If PaneContext.Item.IsAdminable AndAlso ShowPopup Then
      ' Most common admin task is to change the
      ' pane from its default state (eg a list pane
      ' becoming a folder).


      ' Construct admin popup box...
      Dim ftable As New HtmlControls.HtmlTable
      ftable.Attributes("class") = "admin_popup"
      ftable.Width = CStr(300)
      ftable.Style("top") = "150px"
      ftable.Style("left") = "200px"

      ' First the big row at the top with instructions...

      Dim frow As HtmlControls.HtmlTableRow
      Dim fcell As HtmlControls.HtmlTableCell

      frow = New HtmlControls.HtmlTableRow
      ftable.Rows.Add(frow)

      fcell = New HtmlControls.HtmlTableCell
      frow.Cells.Add(fcell)
      fcell.Attributes("class") = "admin_popup_title"

      Dim titleid As String = Me.ClientID & "_title"
      fcell.Attributes("id") = titleid
      Dim onmousedown As String = "javascript:plp_DragPane('" + titleid + "');"
      fcell.Attributes("onmousedown") = onmousedown

      fcell.InnerHtml = PaneContext.Item.Value("Title")

      fcell = New HtmlControls.HtmlTableCell
      fcell.Align = "right"
      frow.Cells.Add(fcell)
      fcell.Attributes("class") = "admin_popup_title"
      ' Close button
      Dim button As New ImageButton
      button.ID = "Cancel"
      button.ImageUrl = "Styles/Standard/Layout/Icons/exit.gif"
      button.CommandName = "Cancel"
      button.CommandArgument = ""
      AddHandler button.Command, AddressOf ButtonCommand
      button.ToolTip = PaneContext.Item.Value("CancelMsg")
      fcell.Controls.Add(button)


      frow = New HtmlControls.HtmlTableRow
      ftable.Rows.Add(frow)

      fcell = New HtmlControls.HtmlTableCell
      fcell.ColSpan = 2
      frow.Cells.Add(fcell)
      fcell.Attributes("class") = "admin_popup_subtitle"
      fcell.InnerHtml = PaneContext.Item.Value("Instructions")

      ' Then a big row for a sub-table...
      frow = New HtmlControls.HtmlTableRow
      ftable.Rows.Add(frow)

      fcell = New HtmlControls.HtmlTableCell
      fcell.ColSpan = 2
      frow.Cells.Add(fcell)
      fcell.Attributes("class") = "admin_popup_body"
      Dim ftable2 As New HtmlControls.HtmlTable
      fcell.Controls.Add(ftable2)


      frow = New HtmlControls.HtmlTableRow
      ftable2.Rows.Add(frow)

      ' Icon for current item
      fcell = New HtmlControls.HtmlTableCell
      fcell.Width = CStr(50)
      fcell.VAlign = "top"
      frow.Cells.Add(fcell)
      fcell.Controls.Add(New LiteralControl("<img src=" & Chr(34) & PaneContext.Item.Value("Icon") & Chr(34) & ">"))

      ' Recommended alternatives...
      fcell = New HtmlControls.HtmlTableCell
      frow.Cells.Add(fcell)

      ' Alternatives should vary depending on the context
      Select Case m_popupMode
        Case PopupModeTypes.POPUP_ICONS
          ' Icons only
        Case PopupModeTypes.POPUP_DETAILS
          ' List of icons with short explanations
          fcell.Controls.Add(New LiteralControl("<div class=" & Chr(34) & "admin_list" & Chr(34) & "><table class=" & Chr(34) & "admin_list" & Chr(34) & "><colgroup><col width=" & Chr(34) & "55" & Chr(34) & "/><col width=" & Chr(34) & "350" & Chr(34) & "/></colgroup>"))
      End Select

      Dim effort As PortalItemHelper.ClassRecommendation
      For Each effort In PortalItemHelper.ChooseRecommendedClasses(PaneContext.Item)
        If effort.Level = PortalItemHelper.ClassRecommendation.Levels.Suggested Then

          Select Case m_popupMode
            Case PopupModeTypes.POPUP_ICONS
              ' Icons only
              Dim label As New HtmlControls.HtmlGenericControl("SPAN")

              Dim button2 As New ImageButton
              button2.ID = effort.FullName.Replace("."c, "_"c)
              Dim src As String = effort.ClassItem.Value("Icon")
              If src = "" Then
                src = "Icons/Panes/Generic.png"
              End If
              button2.ImageUrl = src
              button2.CommandName = "Change"
              button2.CommandArgument = effort.FullName
              AddHandler button2.Command, AddressOf ButtonCommand
              button2.ToolTip = effort.ClassItem.Title
              label.Controls.Add(button2)

              fcell.Controls.Add(label)
              fcell.Controls.Add(New LiteralControl(vbCrLf))
            Case PopupModeTypes.POPUP_DETAILS
              ' List of icons with short explanations
              fcell.Controls.Add(New LiteralControl("<tr><td class=" & Chr(34) & "admin_icon" & Chr(34) & " rowspan=" & Chr(34) & "2" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">"))

              Dim button2 As New ImageButton
              button2.ID = effort.FullName.Replace("."c, "_"c)
              Dim src As String = effort.ClassItem.Value("Icon")
              If src = "" Then
                src = "Icons/Panes/Generic.png"
              End If
              button2.ImageUrl = src
              button2.CommandName = "Change"
              button2.CommandArgument = effort.FullName
              AddHandler button2.Command, AddressOf ButtonCommand
              button2.ToolTip = effort.ClassItem.Title
              fcell.Controls.Add(button2)


              fcell.Controls.Add(New LiteralControl("</td><td class=" & Chr(34) & "admin_title" & Chr(34) & " valign=" & Chr(34) & "top" & Chr(34) & ">" & effort.ClassItem.Title & "</td></tr><tr><td class=" & Chr(34) & "admin_desc" & Chr(34) & ">" & effort.ClassItem.Value("Description") & "</td></tr>" & vbCrLf))
          End Select
        End If
      Next
      Select Case m_popupMode
        Case PopupModeTypes.POPUP_ICONS
          ' Icons only
        Case PopupModeTypes.POPUP_DETAILS
          ' List of icons with short explanations
          fcell.Controls.Add(New LiteralControl("</table></div>"))
      End Select

      fcell.Controls.Add(New HtmlControls.HtmlGenericControl("HR"))
      ' custom control
      Dim button22 As New LinkButton
      button22.ID = "Custom"
      button22.Text = "Custom"
      button22.CommandName = "Change"
      button22.CommandArgument = ""
      AddHandler button22.Command, AddressOf ButtonCommand
      button22.ToolTip = "Custom Control"

      fcell.Controls.Add(button22)


      Me.Controls.Add(ftable)

      PaneContext.Site.AddPopup(Me)
    End If
  End Sub
  Protected Sub ButtonCommand(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.CommandEventArgs)
    Dim item As IPortalItem = PaneContext.Item
    Dim context As New PortalData.DataContext(PaneContext, PaneContext.Item, PaneContext.Site)

    If args.CommandName = "Change" Then
      ' if CommandArgument is the name of a registered class, then that is the
      ' inheritance to apply (See PortalItemHelper...)
      PortalItemHelper.ChangeItemInheritance(item, CStr(args.CommandArgument))

      If item.ItemSettings.GetBooleanSetting("RequiresAdmin", False) OrElse args.CommandArgument = "" Then
        ' Processing will now be switched to the admin area
        PaneContext.Site.ChangeAdminPage(item.Value("RequiresAdminGroup"), item)
        item.Change()
      Else
        ' Processing will proceed as normal, but on the next events.
        item.Change()
      End If

      ' Enable highlighting of the new item
      ' NOTE: This only works from an event handler. Therefore (I think) we can safely
      '       clear the Highlight within the PortalPane at the end of this event.
      Dim newpane As Control = CType(context.Panes(item.ItemName), Control)
      If Not newpane Is Nothing Then
        Dim pp As PortalPane = PortalPane.GetPortalPane(newpane)
        pp.Highlight()

        If TypeOf newpane Is PortalPage Then
          CType(newpane, PortalPage).ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL
          CType(newpane, PortalPage).CreateChildLayout()
        End If
      End If

      ' Prevent a rendering issue - the pane will vanish (convert to the new class)
      ' nicely with the highlight style, but will still take space.
      Me.Visible = False

      ' NOTE: The page (this) will be re-generated in the normal way, and will
      '       be removed by the prior call to ChangeAdminPage, and therefore does
      '       not need clearing here.
    ElseIf args.CommandName = "Cancel" Then
      ' Cancel creation of item.
      ' If pressed while in "choose" mode, then
      ' we just need to redisplay the choice options. If
      ' pressed from the original options, we need to delete
      ' the item.
      If item.ItemSettings.GetBooleanSetting("ShowPopup", True) Then
        item.Delete()
        item.Change()
        Me.Visible = False
      Else
        ShowPopup = False
        Controls.Clear()
        ChildControlsCreated = False
        EnsureChildControls()
      End If
    ElseIf args.CommandName = "Choose" Then
      ShowPopup = True
      Controls.Clear()
      ChildControlsCreated = False
      EnsureChildControls()
    End If
  End Sub

  Public Property DeferRender() As Boolean Implements IPortalDeferedRenderCtrl.DeferRender
    Get
      Return True
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property

  Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
    If PaneContext.Item.IsAdminable AndAlso ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL Then
      writer.Write("<div class=" & Chr(34) & "admin_msg" & Chr(34) & ">")
      If Not ShowPopup Then
        writer.Write("<a href=" & Chr(34) & Page.ClientScript.GetPostBackClientHyperlink(Me, "Choose") & Chr(34) & ">" + PaneContext.Item.Value("SelectInstructions") + "</a>")
      Else
        writer.Write("&nbsp;")
      End If
      writer.Write("</div>")
    End If
  End Sub

  Public Sub RenderNow(ByVal writer As System.Web.UI.HtmlTextWriter) Implements IPortalDeferedRenderCtrl.RenderNow
    If PaneContext.Site.AdminItem Is Nothing AndAlso ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL Then
      MyBase.Render(writer)
    End If
  End Sub

  Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
    ButtonCommand(Me, New System.Web.UI.WebControls.CommandEventArgs(eventArgument, Nothing))
  End Sub
End Class
