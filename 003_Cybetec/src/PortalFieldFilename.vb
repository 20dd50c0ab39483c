' Holds a reference to a file in a web form field. It shows the reference as an editable text box,
' or as a read-only label or link, with an optional icon, thumbnail and file-picker wizard.
' CreateControl builds the controls once; SetFilename then writes a reference into the text box
' and derives the icon, thumbnail and label text from it. The Value property converts between the
' text box content and the stored form picked by the save-as bits of Options, and DataBind and
' Update move that value in and out of storage. ConfigureFromPane reads the pane settings whose
' editors AddFieldsToAdminFieldList creates, so both must use the same setting names.
Imports Cybetec.PortalData
Imports System.Collections.Generic
Imports Cybetec.PortalScript
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class PortalFieldFilename
    Inherits PortalFieldBase

    ''' <summary>
    ''' Bit flags, except the save-as mode: it is a whole value in the &amp;HF00 nibble, read
    ''' through SaveAsMask and compared for equality, never tested bit by bit.
    ''' </summary>
    Public Enum DisplayOptions
        AllowDirectEdit = &H1
        AllowWizardEdit = &H2

        ' what to save as 
        SaveAsResourceURL = &H100
        SaveAsPath = &H200
        ''' <summary>
        ''' &amp;H300 shares its bits with SaveAsResourceURL and SaveAsPath, so those two modes must
        ''' not be ORed together or they read back as SaveAsFilename.
        ''' </summary>
        SaveAsFilename = &H300
        SaveAsURL = &H400
        ''' <summary>
        ''' Options And SaveAsMask isolates the mode; with no save-as bits set the result is 0,
        ''' which matches no mode and leaves values unconverted.
        ''' </summary>
        SaveAsMask = &HF00

        ' what parts to display
        ShowIcon = &H1000
        ShowPath = &H2000
        ShowArea = &H4000
        ShowFilename = &H8000
        ''' <summary>
        ''' Lies in the low byte next to the edit flags, apart from the other Show bits.
        ''' </summary>
        ShowThumbnail = &H10
        ''' <summary>
        ''' Aliases share a bit with the flag they name, so setting one sets the other.
        ''' </summary>
        ShowAreaName = ShowArea
        ShowFolderName = ShowPath
        ShowExtension = &H10000

        ' how the field is laid out and what it accepts
        OptionalField = &H20000
        InputOnLeft = &H40000
        Scriptable = &H80000
        Scripted = &H100000
        Selectors = &H200000
        TargetName = &H400000
        URL = &H800000
        CommaSeparated = &H1000000
        CustomSeparated2 = &H2000000
        LinkInline = &H4000000
        using_pickername = &H8000000
        link_file = &H10000000
        allow_paste = &H20000000
        allow_upload = &H40000000

        ''' <summary>
        ''' Works out to &amp;H9103; masking with &amp;HF00 gives &amp;H100, so the default mode is
        ''' SaveAsResourceURL.
        ''' </summary>
        DefaultOptions = AllowDirectEdit Or AllowWizardEdit Or SaveAsResourceURL Or ShowIcon Or ShowFilename
    End Enum

    ''' <summary>
    ''' Shared descriptors supply the label and group for each admin editor built in
    ''' AddFieldsToAdminFieldList.
    ''' </summary>
    Public Shared DataFieldOptionsAllowDirectEdit As New FieldDescriptor(FieldGroups.DataFieldOptions, "Allow Direct Edit", 100)
    Public Shared DataFieldOptionsAllowWizardEdit As New FieldDescriptor(FieldGroups.DataFieldOptions, "Allow Wizard Edit", 100)
    Public Shared DataFieldOptionsShowFilename As New FieldDescriptor(FieldGroups.DataFieldOptions, "Show Filename", 100)
    Public Shared DataFieldOptionsShowIcon As New FieldDescriptor(FieldGroups.DataFieldOptions, "Show Icon", 100)
    Public Shared DataFieldOptionsShowPath As New FieldDescriptor(FieldGroups.DataFieldOptions, "Show Path", 100)
    Public Shared DataFieldOptionsShowArea As New FieldDescriptor(FieldGroups.DataFieldOptions, "Show Area", 100)
    Public Shared DataFieldOptionsShowThumbnail As New FieldDescriptor(FieldGroups.DataFieldOptions, "Show Thumbnail", 100)
    Public Shared DataFieldOptionsArea As New FieldDescriptor(FieldGroups.DataFieldOptions, "Area", 100)
    Public Shared DataValuesSaveAs As New FieldDescriptor(FieldGroups.DataValues, "Save As", 100)
    Public Shared DataWizardShowArea As New FieldDescriptor(FieldGroups.DataWizard, "Show Area", 100)
    Public Shared DataWizardShowPath As New FieldDescriptor(FieldGroups.DataWizard, "Show Page", 100)
    Public Shared DataWizardShowFiles As New FieldDescriptor(FieldGroups.DataWizard, "Show Files", 100)
    Public Shared DataWizardAllowSelectFile As New FieldDescriptor(FieldGroups.DataWizard, "Allow Select File", 100)
    Public Shared DataWizardAllowChangePath As New FieldDescriptor(FieldGroups.DataWizard, "Allow Change Path", 100)
    Public Shared DataWizardAllowChangeArea As New FieldDescriptor(FieldGroups.DataWizard, "Allow Change Area", 100)
    Public Shared DataWizardAllowUpload As New FieldDescriptor(FieldGroups.DataWizard, "Allow Upload", 100)
    Public Shared DataWizardAllowDelete As New FieldDescriptor(FieldGroups.DataWizard, "Allow Delete", 100)
    Public Shared DataWizardAllowPaste As New FieldDescriptor(FieldGroups.DataWizard, "Allow Paste", 100)
    Public Shared DataWizardAllowSearch As New FieldDescriptor(FieldGroups.DataWizard, "Allow Search", 100)

    Dim m_thumbnail As HtmlImage
    Dim m_icon As WebControl
    ''' <summary>
    ''' Always created and always placed in the control tree, even when hidden, so it carries the
    ''' current reference across postbacks; Value and SetFilename both work on it.
    ''' </summary>
    Dim m_edit As New TextBox
    ''' <summary>
    ''' Either m_edit itself, when the field is directly editable, or a Label or LinkButton showing
    ''' text derived from the reference.
    ''' </summary>
    Public m_ctrl As WebControl
    ''' <summary>
    ''' The nobr holding the field, or, when a thumbnail is shown, the div wrapping that nobr;
    ''' CreateControl returns whichever is stored here.
    ''' </summary>
    Public m_containerCtrl As Control
    Public Clickable As Boolean
    Public ReportChange As Boolean = False
    Public Options As DisplayOptions = DisplayOptions.DefaultOptions
    ''' <summary>
    ''' Carries the allowed areas and wizard options; the wizard page receives it in the AddPages
    ''' handler.
    ''' </summary>
    Public FileListParams As New FileListParams()
    WithEvents m_filenameWizard As PortalWizard
    ''' <summary>
    ''' Set while the wizard adds its pages and read again when the wizard finishes.
    ''' </summary>
    Dim m_filenameWizardPage As PortalFilenameWizardPage

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal _context As DataContext, Optional ByVal _width As Integer = 0, Optional ByVal _clickable As Boolean = False, Optional ByVal _reportchange As Boolean = False)
        MyBase.New(_item, _settingName, description)
        Clickable = _clickable
        ReportChange = _reportchange
        ' Must be assigned before the next lines read Context.Site.
        Context = _context
        Width = _width

        Dim sitenfo As PortalSites.SiteInfo = Context.Site.SiteInfo

        FileListParams.Context = Context
        FileListParams.SiteInfo = sitenfo

        ' Without site info, Areas stays as FileListParams created it.
        If Not sitenfo Is Nothing Then
            FileListParams.Areas = sitenfo.AvailableAreas
        End If
    End Sub

    Private Sub PaneTypeWizardAddPages(ByVal sender As System.Object, ByVal args As Cybetec.PortalWizard.AddPagesEventArgs) Handles m_filenameWizard.AddPages
        m_filenameWizard.Title = "Choose File"

        m_filenameWizardPage = m_filenameWizard.Page.LoadControl("Wizards/PortalFilenameWizardPage.ascx")
        m_filenameWizardPage.WizardPage.PaneItem = Item
        m_filenameWizardPage.ID = "PG1"
        ' Seeds the page with the current text so the picker opens on the file already chosen.
        m_filenameWizardPage.ResourceUrl = m_edit.Text
        m_filenameWizardPage.Params = FileListParams

        m_filenameWizard.AddPage(m_filenameWizardPage.WizardPage)

        m_filenameWizard.FinishVisible = True
        m_filenameWizard.FinishButton.Text = "Ok"
    End Sub


    ''' <summary>
    ''' Setting names passed here are the keys ConfigureFromPane reads; renaming one on either side
    ''' breaks the link.
    ''' </summary>
    Public Shared Sub AddFieldsToAdminFieldList(ByVal fieldlist As IList, ByVal context As DataContext, ByVal paneItem As IPortalItem)
        '-- file options

        PortalFile.Area.CreateAreaChoice(fieldlist, paneItem, "AvailableAreas", DataFieldOptionsArea, context, True)

        fieldlist.Add(New PortalFieldBoolean(paneItem, "AllowDirectEdit", DataFieldOptionsAllowDirectEdit, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "AllowWizardEdit", DataFieldOptionsAllowWizardEdit, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "ShowFilename", DataFieldOptionsShowFilename, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "ShowIcon", DataFieldOptionsShowIcon, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "ShowPath", DataFieldOptionsShowPath, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "ShowArea", DataFieldOptionsShowArea, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "ShowThumbnail", DataFieldOptionsShowThumbnail, False, False, Nothing))

        ' ConfigureFromPane compares the stored value with "ResourceUrl", "Path", "Filename" and
        ' "Url", so these items must keep those strings.
        Dim fieldSaveAs As New PortalFieldChoice(paneItem, "SaveAs", DataValuesSaveAs, False, False)
        fieldSaveAs.AddItem("ResourceUrl", "ResourceUrl", False)
        fieldSaveAs.AddItem("Path", "Path", False)
        fieldSaveAs.AddItem("Filename", "Filename", False)
        fieldSaveAs.AddItem("URL", "Url", False)
        fieldlist.Add(fieldSaveAs)

        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardShowArea", DataWizardShowArea, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardShowPath", DataWizardShowPath, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardShowFiles", DataWizardShowFiles, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowSelectFile", DataWizardAllowSelectFile, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowChangePath", DataWizardAllowChangePath, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowChangeArea", DataWizardAllowChangeArea, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowUpload", DataWizardAllowUpload, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowDelete", DataWizardAllowDelete, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowPaste", DataWizardAllowPaste, False, False, Nothing))
        fieldlist.Add(New PortalFieldBoolean(paneItem, "WizardAllowSearch", DataWizardAllowSearch, False, False, Nothing))
    End Sub

    Public Overloads Sub ConfigureFromPane(ByVal context As DataContext, ByVal paneItem As IPortalItem)
        ' The setting may be a script expression; it is evaluated before being split into area
        ' names.
        Dim s As String = paneItem.Value("AvailableAreas")

        If s <> "" Then

            ' get choice settings from scripted values
            Dim curchoice As String = PortalScript.PortalScriptedValue.EvalToString(s, context)

            ' compile array from comma-separated list
            Dim curchoices() As String = curchoice.Split(","c)

            ' add all available areas in order of appearance
            Dim result As New PortalSites.FileAreaCollection
            ' Area names are used as written between commas, without trimming; names the site does
            ' not know are skipped. For "A,B,Z" with no area Z, the list becomes A then B.
            Dim areas As PortalSites.FileAreaCollection = Me.FileListParams.SiteInfo.AvailableAreas

            For Each areaname As String In curchoices
                Dim area As PortalFile.Area = areas(areaname)
                If Not area Is Nothing Then
                    result.Add(area)
                End If
            Next areaname

            ' assign available areas
            FileListParams.Areas = result


        End If

        ' Replaces Options outright, so DefaultOptions and any earlier bits are dropped and only
        ' the enabled settings remain.
        Options = IIf(paneItem.ItemSettings.GetBooleanSetting("AllowDirectEdit"), DisplayOptions.AllowDirectEdit, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("AllowWizardEdit"), DisplayOptions.AllowWizardEdit, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("ShowIcon"), DisplayOptions.ShowIcon, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("ShowPath"), DisplayOptions.ShowPath, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("ShowFilename"), DisplayOptions.ShowFilename, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("ShowArea"), DisplayOptions.ShowArea, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("ShowThumbnail"), DisplayOptions.ShowThumbnail, 0)


        ' Any other value adds no save-as bits, leaving the mode at 0, so Value passes text
        ' through unconverted.
        Select Case paneItem.Value("SaveAs")
            Case "ResourceUrl"
                Options = Options Or DisplayOptions.SaveAsResourceURL
            Case "Path"
                Options = Options Or DisplayOptions.SaveAsPath
            Case "Filename"
                Options = Options Or DisplayOptions.SaveAsFilename
            Case "Url"
                Options = Options Or DisplayOptions.SaveAsURL
        End Select

        ' Wizard options are likewise rebuilt from scratch, one FileListOptions flag per enabled
        ' setting.
        FileListParams.Options = _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardShowArea"), FileListOptions.ShowAreas, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardShowPath"), FileListOptions.ShowPath, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardShowFiles"), FileListOptions.ShowFileList, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowChangeArea"), FileListOptions.AllowChangeArea, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowChangePath"), FileListOptions.AllowChangePath, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowSelectFile"), FileListOptions.AllowSelectFile, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowUpload"), FileListOptions.AllowUploadFile, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowDelete"), FileListOptions.AllowDeleteFile, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowPaste"), FileListOptions.AllowPasteFile, 0) Or _
            IIf(paneItem.ItemSettings.GetBooleanSetting("WizardAllowSearch"), FileListOptions.AllowSearch, 0)
    End Sub

    Public Sub OnWizardFinish(ByVal sender As Object, ByVal args As System.EventArgs) Handles m_filenameWizard.Finish
        ' Depends on the AddPages handler having loaded the page before the wizard could finish.
        Dim resourceUrl As String = m_filenameWizardPage.ResourceUrl
        SetFilename(resourceUrl)
        ' The pane's update panel refreshes only when told, so the field shows the chosen file.
        PortalPane.Update(m_containerCtrl)

        ' The change is reported only after the field and pane show the new file.
        If ReportChange Then
            OnChange(sender, args)
        End If
    End Sub

    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        ' Only the first call builds controls; later calls return the same container, so Options
        ' must be set before the first call.
        If m_containerCtrl Is Nothing Then
            m_containerCtrl = New HtmlGenericControl("nobr")

            m_edit.ID = "ed"
            m_containerCtrl.Controls.Add(m_edit)

            ' add icon
            If (Options And DisplayOptions.ShowIcon) <> 0 Then
                ' A clickable icon is offered only for a disabled field; otherwise a plain image
                ' is shown.
                If Not Enabled AndAlso Clickable Then
                    m_icon = New ImageButton()
                    AddHandler DirectCast(m_icon, ImageButton).Click, AddressOf OnClickImage

                    ' Registering as a postback control makes its click a full postback instead of
                    ' a partial update.
                    If preventAsync Then
                        ScriptManager.GetCurrent(p).RegisterPostBackControl(m_icon)
                    End If
                Else
                    m_icon = New Image()
                End If

                AddExtra(m_icon, Unit.Pixel(16), ExtraSides.Left)
            End If

            ' The text box is hidden with CSS, not removed, so its value still posts back while a
            ' label or link shows the text.
            If Not Enabled OrElse (Options And DisplayOptions.AllowDirectEdit) = 0 Then
                m_edit.Style.Add("display", "none")

                If Clickable Then
                    m_ctrl = New LinkButton()

                    AddHandler DirectCast(m_ctrl, LinkButton).Click, AddressOf OnClick

                    If preventAsync Then
                        ScriptManager.GetCurrent(p).RegisterPostBackControl(m_ctrl)
                    End If
                Else
                    m_ctrl = New Label()
                End If

                m_ctrl.ID = "lb"
                m_ctrl.Style("width") = "100%"
                m_ctrl.ToolTip = Hint
                m_containerCtrl.Controls.Add(m_ctrl)

                ' Static fields and editable fields get different CSS classes.
                FieldClass = "field_static"
            Else
                m_ctrl = m_edit
                DirectCast(m_ctrl, TextBox).Style("width") = "100%"
                m_ctrl.Enabled = MyBase.Enabled
                m_containerCtrl.Controls.Add(m_ctrl)
                m_ctrl.ToolTip = Hint

                If preventAsync Then
                    ScriptManager.GetCurrent(p).RegisterPostBackControl(m_ctrl)
                End If

                FieldClass = "field"
            End If

            ' add thumbnail
            If (Options And DisplayOptions.ShowThumbnail) <> 0 Then
                Dim d As New HtmlGenericControl("div")
                d.Style.Add("text-align", "center")

                m_thumbnail = New HtmlImage()
                d.Controls.Add(m_thumbnail)

                ' The line break is added only when some text part will appear under the image.
                If (Options And (DisplayOptions.ShowPath Or DisplayOptions.ShowArea Or DisplayOptions.ShowFilename)) <> 0 Then
                    d.Controls.Add(New LiteralControl("<br/>"))
                End If

                ' The outer div takes ControlID so lookups by that ID find the outermost element;
                ' the inner container is renamed "nm".
                d.ID = ControlID
                m_containerCtrl.ID = "nm"
                d.Controls.Add(m_containerCtrl)
                m_containerCtrl = d

                If Hint <> "" Then
                    m_thumbnail.Attributes("title") = Hint
                End If
            Else
                m_containerCtrl.ID = ControlID
            End If

            ' Not applies to the whole comparison, so this is true when the field is enabled and
            ' AllowWizardEdit is set.
            If Enabled AndAlso Not (Options And DisplayOptions.AllowWizardEdit) = 0 Then
                ' A wizard kept from an earlier call is reused rather than rebuilt.
                If m_filenameWizard Is Nothing Then
                    m_filenameWizard = New PortalWizard("Filename", Me.FileListParams.Context)
                    m_filenameWizard.Height = Unit.Pixel(600)
                End If

                SetWizard(m_filenameWizard)
            End If
        End If


        Return m_containerCtrl
    End Function

    ''' <summary>
    ''' Needs CreateControl to have run first, because it reads m_ctrl.Page to resolve the icon
    ''' path.
    ''' </summary>
    Private Sub SetFilename(ByVal filename As String)
        ' set LinkButton to icon first
        If (Options And DisplayOptions.ShowIcon) <> 0 Then
            Dim iconpath As String

            ' Any failure to look up the icon falls back to reject.gif.
            Try
                iconpath = PortalFile.IconPath(filename)

            Catch ex As Exception
                iconpath = "reject.gif" ' no icon available
            End Try

            ' The page resolves the path: m_ctrl sits in user controls made in code, which have no
            ' template folder of their own (Mono's ResolveUrl throws on them).
            If TypeOf (m_icon) Is Image Then
                DirectCast(m_icon, Image).ImageUrl = m_ctrl.Page.ResolveUrl("Icons/" & iconpath)
                DirectCast(m_icon, Image).ImageAlign = ImageAlign.AbsMiddle
            ElseIf TypeOf (m_icon) Is ImageButton Then
                DirectCast(m_icon, ImageButton).ImageUrl = m_ctrl.Page.ResolveUrl("Icons/" & iconpath)
                DirectCast(m_icon, ImageButton).ImageAlign = ImageAlign.AbsMiddle
            End If
        End If

        ' set textbox to filename anyway
        m_edit.Text = filename

        ' set thumbnail to a spacer by default
        If Not m_thumbnail Is Nothing Then
            ' Stays a spacer unless the reference below parses as a resource URL.
            m_thumbnail.Src = "Images/spacer.gif"
        End If


        ' set linkbutton to start name or path if appropriate
        Dim resText As String = ""

        ' Any exception is swallowed; the label then shows whatever text was built before it,
        ' possibly empty.
        Try
            If filename <> "" AndAlso PortalFile.ResourceUrl.IsResourceUrl(filename) Then
                Dim resourceurl As New PortalFile.ResourceUrl(FileListParams.SiteInfo, filename)

                ' add area prefix
                If Options And DisplayOptions.ShowArea Then
                    resText &= resourceurl.Area.Name
                End If

                ' add path
                If Options And DisplayOptions.ShowPath Then
                    resText &= resourceurl.Path & "/"
                End If

                ' add filename; if not, the path-part should still
                ' end with a "/"
                If Options And DisplayOptions.ShowFilename Then
                    resText &= resourceurl.FileName
                End If

                ' set thumbnail
                If Not m_thumbnail Is Nothing Then
                    ' Only resource URLs get a real thumbnail, in the site's Thumbnail format.
                    m_thumbnail.Src = resourceurl.ExternalUrl(Context, IPortalSite.Format.Thumbnail)
                End If
            Else
                If filename <> "" Then
                    If Options And DisplayOptions.ShowPath Then
                        ' ShowPath wins over ShowFilename; GetFullPath resolves a relative name
                        ' against the process working directory.
                        resText = Path.GetFullPath(filename)
                    ElseIf Options And DisplayOptions.ShowFilename Then
                        resText = Path.GetFileName(filename)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        ' When m_ctrl is the text box, nothing more is needed since its text was already set.
        If TypeOf (m_ctrl) Is LinkButton Then
            DirectCast(m_ctrl, LinkButton).Text = resText
        ElseIf TypeOf (m_ctrl) Is Label Then
            DirectCast(m_ctrl, Label).Text = resText
        End If
    End Sub

    Public Overrides Sub DataBind()
        MyBase.DataBind()

        ' Reads the stored setting with "" as default and passes it through the Value setter,
        ' which turns the stored form back into a display reference.
        Value = ReadValue("")
    End Sub

    Public Overrides Sub Update()
        ' And evaluates both sides; a disabled or unbuilt field writes nothing, in line with the
        ' getter returning Nothing then.
        If Not m_ctrl Is Nothing And Enabled Then
            UpdateTo(m_ctrl, Value)
        End If
    End Sub

    Public Overrides Property Value() As Object
        Get
            Try
                ' When the field is disabled or not yet built, the getter returns Nothing, not the
                ' shown text. A conversion error gives the text as entered.
                If Not m_ctrl Is Nothing And Enabled Then
                    Dim v As String = m_edit.Text

                    If PortalFile.ResourceUrl.IsResourceUrl(v) Then
                        ' The masked mode decides the stored form; a mode of 0 matches no case and
                        ' keeps the text.
                        Select Case Options And (DisplayOptions.SaveAsMask)
                            Case DisplayOptions.SaveAsFilename
                                Dim rurl As New PortalFile.ResourceUrl(FileListParams.SiteInfo, v, Nothing)

                                ' Stores only the file name, dropping area and path.
                                v = rurl.FileName

                            Case DisplayOptions.SaveAsPath
                                Dim rurl As New PortalFile.ResourceUrl(FileListParams.SiteInfo, v, Nothing)

                                ' Path and file name joined by "/", without the area.
                                v = rurl.Path & "/" & rurl.FileName

                            ' The resource URL is stored as typed.
                            Case DisplayOptions.SaveAsResourceURL

                            Case DisplayOptions.SaveAsURL
                                Dim rurl As New PortalFile.ResourceUrl(FileListParams.SiteInfo, v, Nothing)

                                ' Builds a content-format URL through the file's own area.
                                v = rurl.Area.BuildUrl(FileListParams.SiteInfo, rurl.PathFilename, Context, IPortalSite.Format.Content, False)
                        End Select
                    Else
                        ' Plain names get only the file-name or full-path conversion; the other
                        ' modes keep the text.
                        Select Case Options And (DisplayOptions.SaveAsMask)
                            Case DisplayOptions.SaveAsFilename
                                v = Path.GetFileName(v)

                            Case DisplayOptions.SaveAsPath
                                v = Path.GetFullPath(v)

                            Case DisplayOptions.SaveAsResourceURL

                            Case DisplayOptions.SaveAsURL

                        End Select

                    End If


                    Return v

                End If

            Catch ex As Exception
                Return m_edit.Text
            End Try

            Return Nothing
        End Get
        Set(ByVal value As Object)
            ' Nothing is stored until the controls exist, so DataBind before CreateControl loses
            ' the value.
            If m_ctrl Is Nothing Then Return


            ' Null or unconvertible input becomes "".
            Dim v As String = PortalHelper.SafeCStr(value, "", Nothing)
            Dim rurl As PortalFile.ResourceUrl = Nothing

            Try
                ' depending on storage mode, convert filename into appropriate form
                Select Case Options And DisplayOptions.SaveAsMask
                    Case DisplayOptions.SaveAsFilename
                        ' The stored form holds no area, so the first allowed area is used, with
                        ' an empty path and the whole stored text as the file part; with no areas
                        ' the raw text is shown.
                        If FileListParams.Areas.Count > 0 Then
                            rurl = New PortalFile.ResourceUrl(FileListParams.SiteInfo, FileListParams.Areas(0), "", v)
                        End If
                    Case DisplayOptions.SaveAsPath
                        If FileListParams.Areas.Count > 0 Then
                            rurl = New PortalFile.ResourceUrl(FileListParams.SiteInfo, FileListParams.Areas(0), "", v)
                        End If
                    Case DisplayOptions.SaveAsResourceURL
                        ' Text that is not a resource URL is shown as it is.
                        If PortalFile.ResourceUrl.IsResourceUrl(v) Then
                            rurl = New PortalFile.ResourceUrl(FileListParams.SiteInfo, v, Nothing)
                        End If
                    Case DisplayOptions.SaveAsURL
                        Dim fmt As IPortalSite.Format
                        ' The site maps the URL back to a resource URL; the format it reports is
                        ' not used here.
                        Dim resourceUrl As String = Context.Site.GetResourceUrlFromUrl(Context, v, fmt)

                        If PortalFile.ResourceUrl.IsResourceUrl(resourceUrl) Then
                            rurl = New PortalFile.ResourceUrl(FileListParams.SiteInfo, resourceUrl, Nothing)
                        End If
                End Select

                ' Shows the rebuilt resource URL when one was made, otherwise the raw text.
                If rurl Is Nothing Then
                    SetFilename(v)
                Else
                    SetFilename(rurl.ToString())
                End If

            Catch ex As Exception
                ' Any conversion failure falls back to showing the raw text.
                SetFilename(v)
            End Try


        End Set
    End Property



End Class
