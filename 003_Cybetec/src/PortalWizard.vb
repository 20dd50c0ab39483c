' A wizard user control that, once WizardVisible is set, builds a popup with a body placeholder
' and Prev/Next/Finish/Cancel footer buttons. It then raises AddPages so handlers can register
' WizardPage objects, and shows one page at a time. The current page index and the button flags
' live in ViewState, but the page list is cleared and rebuilt by CheckVisibility. Finish raises
' each page's Apply event with its PaneItem, then the wizard's Finish event, and hides the wizard.
' Cancel and closing the popup raise Cancel and hide it; hiding disposes of the child controls and
' clears the page list.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalWizard
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Name becomes the middle part of the help key built in BuildControls.
    ''' </summary>
    Sub New(ByVal name As String, ByVal context As PortalData.DataContext)
        Me.Name = name
        Me.PaneContext = context
    End Sub
    Private m_context As PortalData.DataContext
    Private m_name As String
    Public Overridable Property PaneContext() As PortalData.DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As PortalData.DataContext)
            m_context = value
        End Set
    End Property
    Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    ''' <summary>
    ''' Copied to the popup only when BuildControls runs, so changes made later take effect at the
    ''' next build.
    ''' </summary>
    Private m_width As Unit = Unit.Pixel(600)
    Private m_height As Unit = Unit.Pixel(400)
    Property Width() As Unit
        Get
            Return m_width
        End Get
        Set(ByVal value As Unit)
            m_width = value
        End Set
    End Property
    Property Height() As Unit
        Get
            Return m_height
        End Get
        Set(ByVal value As Unit)
            m_height = value
        End Set
    End Property
    ''' <summary>
    ''' Holds pages in the order they were added. CheckVisibility clears it on both paths, so pages
    ''' must be re-added through AddPages on every build.
    ''' </summary>
    Private m_pages As New ArrayList
    ReadOnly Property WizardPages() As IList
        Get
            Return m_pages
        End Get
    End Property
    ''' <summary>
    ''' -1 maps to the current page, and any index at or past Count is clamped to the last page. For
    ''' example, with 3 pages LastPage (2000) returns m_pages(2). With no pages every branch indexes
    ''' outside the list, which is why ChangePage checks Count first.
    ''' </summary>
    Default ReadOnly Property GetWizardPage(ByVal index As Integer) As WizardPage
        Get
            If index = SpecialPage.CurrentPage Then
                Return m_pages.Item(CurrentPageIndex)
            ElseIf index >= m_pages.Count Then
                Return m_pages(m_pages.Count - 1)
            Else
                Return m_pages.Item(index)
            End If
        End Get
    End Property
    ''' <summary>
    ''' These values are passed as indexes to the default property GetWizardPage.
    ''' </summary>
    Public Enum SpecialPage As Integer
        CurrentPage = -1
        FirstPage = 0
        LastPage = 2000
    End Enum

    Public Interface IWizardPageUI
        ReadOnly Property WizardPage() As WizardPage
    End Interface
    Public Class WizardPage
        Sub New(Optional ByVal pageName As String = "")
            Me.PageName = pageName
        End Sub
        Private m_pageName As String
        Property PageName() As String
            Get
                Return m_pageName
            End Get
            Set(ByVal value As String)
                m_pageName = value
            End Set
        End Property
        Private m_wizard As PortalWizard
        Overridable Property Wizard() As PortalWizard
            Get
                Return m_wizard
            End Get
            Set(ByVal value As PortalWizard)
                m_wizard = value
            End Set
        End Property
        Private m_uiControl As System.Web.UI.Control
        Overridable Property UIControl() As System.Web.UI.Control
            Get
                Return m_uiControl
            End Get
            Set(ByVal value As System.Web.UI.Control)
                m_uiControl = value
                m_uiControl.Visible = False
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes through UIControl, so UIControl must be set first. The setter raises
        ''' Show or Hide only after the visibility has changed.
        ''' </summary>
        Overridable Property PageVisible() As Boolean
            Get
                Return Me.UIControl.Visible
            End Get
            Set(ByVal value As Boolean)
                Me.UIControl.Visible = value
                If value = True Then
                    RaiseEvent Show(Me, New EventArgs)
                Else
                    RaiseEvent Hide(Me, New EventArgs)
                End If
            End Set
        End Property
        Public Class ApplyEventArgs
            Inherits EventArgs
            Public ApplyToItem As IPortalItem
        End Class
        Private m_paneItem As IPortalItem
        Overridable Property PaneItem() As IPortalItem
            Get
                Return m_paneItem
            End Get
            Set(ByVal value As IPortalItem)
                m_paneItem = value
            End Set
        End Property
        ''' <summary>
        ''' OnFinish calls this with the page's own PaneItem.
        ''' </summary>
        Public Sub RaiseApplyEvent(ByVal ApplyToItem As IPortalItem)
            Dim args As New ApplyEventArgs
            args.ApplyToItem = ApplyToItem
            RaiseEvent Apply(Me, args)
        End Sub
        Public Event Apply(ByVal sender As Object, ByVal args As ApplyEventArgs)
        Public Event Show(ByVal sender As Object, ByVal args As EventArgs)
        Public Event Hide(ByVal sender As Object, ByVal args As EventArgs)
    End Class

    ''' <summary>
    ''' The back-reference set here is what BuildControls checks before building the help key.
    ''' </summary>
    Public Sub AddPage(ByVal page As WizardPage)
        m_pages.Add(page)
        page.Wizard = Me
    End Sub
    ''' <summary>
    ''' Hides the current page (raising Hide), stores the new index, then shows the page the index
    ''' now resolves to. The index is not checked here: with 3 pages, storing 3 makes
    ''' CurrentPageIndex return 0, so page 0 is shown.
    ''' </summary>
    Public Sub ChangePage(ByVal index As Integer)
        If m_pages.Count = 0 Then
            Exit Sub
        End If
        Me(SpecialPage.CurrentPage).PageVisible = False
        CurrentPageIndex = index
        Me(SpecialPage.CurrentPage).PageVisible = True
    End Sub
    ''' <summary>
    ''' Stored in ViewState so it survives postbacks, with 0 as the SafeCInt fallback. A stored
    ''' value outside 0..Count-1 is read back as 0.
    ''' </summary>
    Property CurrentPageIndex() As Integer
        Get
            Dim index As Integer = PortalHelper.SafeCInt(ViewState("CurrentPage"), 0)
            If (index < 0) OrElse (index >= m_pages.Count) Then
                index = 0
            End If
            Return index
        End Get
        Set(ByVal value As Integer)
            ViewState("CurrentPage") = value
        End Set
    End Property
    ''' <summary>
    ''' The four button flags below use True as their fallback and are applied to the buttons in
    ''' Page_Prerender.
    ''' </summary>
    Property PrevAllowed() As Boolean
        Get
            Return PortalHelper.SafeCBool(ViewState("PrevAllowed"), True)
        End Get
        Set(ByVal value As Boolean)
            ViewState("PrevAllowed") = value
        End Set
    End Property
    Property NextAllowed() As Boolean
        Get
            Return PortalHelper.SafeCBool(ViewState("NextAllowed"), True)
        End Get
        Set(ByVal value As Boolean)
            ViewState("NextAllowed") = value
        End Set
    End Property
    Property FinishAllowed() As Boolean
        Get
            Return PortalHelper.SafeCBool(ViewState("FinishAllowed"), True)
        End Get
        Set(ByVal value As Boolean)
            ViewState("FinishAllowed") = value
        End Set
    End Property
    Property FinishVisible() As Boolean
        Get
            Return PortalHelper.SafeCBool(ViewState("FinishVisible"), True)
        End Get
        Set(ByVal value As Boolean)
            ViewState("FinishVisible") = value
        End Set
    End Property

    ''' <summary>
    ''' Applies only to an existing popup. BuildControls creates a new popup each time, so a title
    ''' set earlier is not kept.
    ''' </summary>
    WriteOnly Property Title() As String
        Set(ByVal value As String)
            If Not WizardPopup Is Nothing Then WizardPopup.Title = value
        End Set
    End Property


    ''' <summary>
    ''' An untyped property with False as its fallback. The setter acts only when the value changes,
    ''' so setting the same value again does not rebuild or tear down the controls.
    ''' </summary>
    Property WizardVisible()
        Get
            Return PortalHelper.SafeCBool(ViewState("WizardVisible"), False)
        End Get
        Set(ByVal value)
            If Not (WizardVisible = value) Then
                ViewState("WizardVisible") = value
                CheckVisibility()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The show path clears the list so that the AddPages handlers in BuildControls repopulate it
    ''' without duplicates. The hide path disposes of the child controls and also clears the list.
    ''' </summary>
    Sub CheckVisibility()
        If CBool(WizardVisible) Then
            m_pages.Clear()
            BuildControls()
            Me.Visible = True
        Else
            Me.Visible = False
            PortalHelper.DisposeOfControls(Me)
            m_pages.Clear()
        End If
    End Sub

    Public Event NextPage(ByVal sender As Object, ByVal args As EventArgs)
    Public Event PrevPage(ByVal sender As Object, ByVal args As EventArgs)
    Public Event Finish(ByVal sender As Object, ByVal args As EventArgs)
    Public Event Cancel(ByVal sender As Object, ByVal args As EventArgs)
    ''' <summary>
    ''' Raised inside BuildControls once the popup and buttons exist. Handlers are expected to call
    ''' AddPage, and each page's UIControl is then placed in WizardBody.
    ''' </summary>
    Public Event AddPages(ByVal sender As Object, ByVal args As AddPagesEventArgs)
    Public Class AddPagesEventArgs
        Inherits EventArgs
        Public FormsPage As System.Web.UI.Page
        Public Wizard As PortalWizard
        Public Sub New(ByVal wizard As PortalWizard, ByVal formspage As System.Web.UI.Page)
            Me.FormsPage = formspage
            Me.Wizard = wizard
        End Sub
    End Class

    ''' <summary>
    ''' Assigned from FindControl in BuildControls. Because they are WithEvents, the Handles clauses
    ''' below attach to whichever button is assigned.
    ''' </summary>
    Public WithEvents NextButton As Button
    Public WithEvents PrevButton As Button
    Public WithEvents FinishButton As Button
    Public WithEvents CancelButton As Button
    Public WithEvents WizardPopup As PortalAdminPopup
    ''' <summary>
    ''' The page changes before NextPage is raised, so handlers see the new CurrentPageIndex.
    ''' </summary>
    Public Overridable Sub OnNextPage(ByVal sender As Object, ByVal args As EventArgs) Handles NextButton.Click
        ChangePage(CurrentPageIndex + 1)
        RaiseEvent NextPage(Me, args)
    End Sub
    Public Overridable Sub OnPrevPage(ByVal sender As Object, ByVal args As EventArgs) Handles PrevButton.Click
        ChangePage(CurrentPageIndex - 1)
        RaiseEvent PrevPage(Me, args)
    End Sub
    ''' <summary>
    ''' Apply is raised for every page in list order, then Finish. Hiding must come last, because
    ''' setting WizardVisible to False clears m_pages.
    ''' </summary>
    Public Overridable Sub OnFinish(ByVal sender As Object, ByVal args As EventArgs) Handles FinishButton.Click
        For Each page As WizardPage In m_pages
            page.RaiseApplyEvent(page.PaneItem)
        Next
        RaiseEvent Finish(Me, args)
        WizardVisible = False
    End Sub
    Public Overridable Sub OnCancel(ByVal sender As Object, ByVal args As EventArgs) Handles CancelButton.Click
        RaiseEvent Cancel(Me, args)
        WizardVisible = False
    End Sub

    Protected WizardTOC As Control
    Protected WizardBody As Control
    ''' <summary>
    ''' The placeholder's ID must stay "WizardBody", because BuildControls looks it up by that name.
    ''' </summary>
    Private Class WizardBodyTemplate
        Implements ITemplate
        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            Dim placeholder As New PlaceHolder
            placeholder.ID = "WizardBody"
            container.Controls.Add(placeholder)
        End Sub
    End Class
    Private Class WizardButtonTemplate
        Implements ITemplate
        ''' <summary>
        ''' Renders as a table cell holding a link to the postback hyperlink for this button, so a
        ''' click posts back as this Button's Click. Href holds an icon file name under the layout
        ''' icons folder, not a link.
        ''' </summary>
        Private Class WizardButton
            Inherits Button
            Public Href As String = ""
            Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
                writer.Write("<td class=""wizard_button""><a href=""" & Page.ClientScript.GetPostBackClientHyperlink(Me, Nothing) & """><img src=""Styles/Standard/Layout/Icons/" & Href & """ align=""absmiddle"" border=""0""/>&nbsp;" & Me.Text & "</a></td>")
            End Sub
        End Class
        Private Function CreateWizardButton(ByVal container As System.Web.UI.Control, ByVal id As String, ByVal text As String, ByVal imageurl As String) As System.Web.UI.Control
            Dim Button As New WizardButton
            Button.ID = id
            Button.Text = text
            Button.Href = imageurl
            container.Controls.Add(Button)
            Return Button
        End Function
        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            ' These IDs must match the FindControl lookups in BuildControls.
            container.Controls.Add(New LiteralControl("<table class=""wizard_buttons""><tr>"))
            CreateWizardButton(container, "PrevButton", "Prev", "navigate_left.gif")
            CreateWizardButton(container, "NextButton", "Next", "navigate_right.gif")
            CreateWizardButton(container, "FinishButton", "Finish", "check2.gif")
            CreateWizardButton(container, "CancelButton", "Cancel", "delete2.gif")
            container.Controls.Add(New LiteralControl("</tr></table>"))
        End Sub
    End Class
    ''' <summary>
    ''' Replaces any existing children with a new popup, collects pages through AddPages, mounts
    ''' their controls, shows the current page and adds a help link when a help pane is found.
    ''' </summary>
    Private Sub BuildControls()
        If Page Is Nothing Then Exit Sub 'Can't build controls without asp.net page access
        PortalHelper.DisposeOfControls(Me)
        WizardPopup = New PortalAdminPopup
        WizardPopup.Width = Width
        WizardPopup.Height = Height
        WizardPopup.ClientVisible = False
        WizardPopup.Template = New WizardBodyTemplate
        WizardPopup.FooterTemplate = New WizardButtonTemplate
        Me.Controls.Add(WizardPopup)
        ' These lookups rely on the IDs assigned in WizardBodyTemplate and WizardButtonTemplate.
        WizardBody = WizardPopup.FindControl("WizardBody")
        NextButton = WizardPopup.FindControl("NextButton")
        PrevButton = WizardPopup.FindControl("PrevButton")
        FinishButton = WizardPopup.FindControl("FinishButton")
        CancelButton = WizardPopup.FindControl("CancelButton")
        RaiseEvent AddPages(Me, New AddPagesEventArgs(Me, Me.Page))
        For Each page As WizardPage In m_pages
            WizardBody.Controls.Add(page.UIControl)
        Next
        Dim MyPage As WizardPage
        ' At least one page must have been added by the AddPages handlers by this point. The
        ' indexer resolves the stored CurrentPageIndex, so the page shown survives postbacks.
        MyPage = Me(SpecialPage.CurrentPage)
        MyPage.PageVisible = True
        If Not MyPage.Wizard Is Nothing Then
            Dim HelpPane As Control
            HelpPane = WizardPopup.FindControl("WizardHelpPane")
            If Not HelpPane Is Nothing Then
                Dim HelpKey As String
                ' For wizard "Setup" and page "General/Options" the key is
                ' "wizard.Setup.General_Options". Slashes are replaced so each page name stays a
                ' single key segment.
                HelpKey = "wizard." & MyPage.Wizard.Name & "." & MyPage.PageName.Replace("/"c, "_"c)
                HelpPane.Controls.Add(New PortalHelpLink(PaneContext, HelpKey, False))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts hidden; CheckVisibility makes the control visible only while WizardVisible is True.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.Visible = False
    End Sub
    Public Sub New()
    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CheckVisibility()
    End Sub
    ''' <summary>
    ''' Next appears only before the last page and Prev only after the first, each also gated by its
    ''' flag. With 3 pages at index 2, Next is hidden and Prev is shown if PrevAllowed. Finish uses
    ''' two separate flags, one for enabled and one for visible.
    ''' </summary>
    Private Sub Page_Prerender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        NextButton.Enabled = (CurrentPageIndex < (m_pages.Count - 1)) And NextAllowed
        NextButton.Visible = (CurrentPageIndex < (m_pages.Count - 1)) And NextAllowed
        PrevButton.Enabled = (CurrentPageIndex > 0) And PrevAllowed
        PrevButton.Visible = (CurrentPageIndex > 0) And PrevAllowed
        FinishButton.Enabled = FinishAllowed
        FinishButton.Visible = FinishVisible
    End Sub
    ''' <summary>
    ''' Closing the popup is treated exactly like Cancel.
    ''' </summary>
    Private Sub WizardPopup_Close(ByVal sender As Object, ByVal args As System.EventArgs) Handles WizardPopup.Close
        RaiseEvent Cancel(Me, args)
        WizardVisible = False
    End Sub

End Class
