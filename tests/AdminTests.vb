Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Admin mode on Default.Demo for AdminUser "designer": the pages and selectors popups, add a
' page, the settings dialog (save, cancel, roles, a refused number), delete, pane theme, moving panes.

Public Class AdminSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8191)
    End Sub
End Class

Public Class AdminTests
    Implements IClassFixture(Of AdminSite)

    Private Const HomePage As String = "PortalSite.aspx?Site=Default.Demo&Page=Home"
    Private Const AboutPage As String = "PortalSite.aspx?Site=Default.Demo&Page=About"
    Private Const DemoFile As String = "Sites/Default.Demo.pi"
    Private ReadOnly m_site As AdminSite

    Public Sub New(ByVal site As AdminSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    ''' <summary>A link or button that posts back with an empty argument, found by its text.</summary>
    Friend Shared Function Button(ByVal page As SiteServer.Answer, ByVal text As String) As String
        Return "__EVENTTARGET=" & Regex.Match(page.Text, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)""><img [^>]*/>&nbsp;" & text & "</a>").Groups(1).Value
    End Function

    ''' <summary>The postback target of the pane with that handle title.</summary>
    Friend Shared Function Handle(ByVal page As SiteServer.Answer, ByVal title As String) As String
        Return Regex.Match(page.Text, "plp_Select\(&#39;[^&]*&#39;,&#39;([^&]*)&#39;[^>]*><span>" & title & "</span>").Groups(1).Value
    End Function

    ''' <summary>The settings dialog of the pane with that handle title, opened by the toolbar's admin command
    ''' (async: as the browser posts it when the pane's own field is inside an UpdatePanel).</summary>
    Private Function Settings(ByVal page As SiteServer.Answer, ByVal title As String, Optional ByVal async As Boolean = False) As SiteServer.Answer
        Dim pane As String = Handle(page, title)
        Dim fields As String() = {"__EVENTTARGET=" & pane, "__EVENTARGUMENT=,pane_admin,"}
        Return m_site.PostBack(page, async, If(async, AsyncPost(fields(0)).Concat(fields), fields).ToArray())
    End Function

    ''' <summary>The ScriptManager fields of the browser's asynchronous post of a postback ("__EVENTTARGET=..."), with it.</summary>
    Friend Shared Function AsyncPost(ByVal postback As String) As String()
        Return {postback, "PageScriptManager=PageScriptManager|" & postback.Substring(postback.IndexOf("="c) + 1), "__ASYNCPOST=true"}
    End Function

    ''' <summary>The panels an asynchronous answer refreshes that the page it was posted from lacks: the
    ''' browser stops at the first ("Could not find UpdatePanel") and applies nothing.</summary>
    Friend Shared Function MissingPanels(ByVal page As SiteServer.Answer, ByVal delta As SiteServer.Answer) As String()
        Dim ids As String = Regex.Match(delta.Text, "\|panelsToRefreshIDs\|\|([^|]*)\|").Groups(1).Value
        Return ids.Split(","c).Where(Function(id) id <> "" AndAlso Not page.Text.Contains("id=""" & id.Replace("$", "_") & """")).ToArray()
    End Function

    ''' <summary>
    ''' A tab of the settings dialog: its link runs an action through the page's NavigateCtrl, as the
    ''' browser sends it (async: an UpdatePanel postback through NavigateCtrl$ASYNC) or as a whole page.
    ''' </summary>
    Private Function Tab(ByVal page As SiteServer.Answer, ByVal name As String, Optional ByVal async As Boolean = False) As SiteServer.Answer
        Dim link As Match = Regex.Match(page.Text, "__Action\(true,'NavigateCtrl','([^']*)','([^']*)','([^']*)','" & name & "'\)")
        Dim fields As String() = {"__EVENTTARGET=NavigateCtrl", "NavigateCtrl=Action", "NavigateCtrl_Site=" & link.Groups(1).Value,
                                  "NavigateCtrl_Page=" & link.Groups(2).Value, "NavigateCtrl_Path=" & link.Groups(3).Value, "NavigateCtrl_Name=" & name}
        If async Then fields = fields.Concat(AsyncPost("__EVENTTARGET=NavigateCtrl$ASYNC")).ToArray()
        Return m_site.SendForm(page, async, fields)
    End Function

    ''' <summary>A Select or Admin command of the pages popup for the page with that name.</summary>
    Private Function PagesCommand(ByVal page As SiteServer.Answer, ByVal command As String, ByVal name As String) As SiteServer.Answer
        Dim id As String = Regex.Match(page.Text, "&#39;Select,(\d+)&#39;\)"">" & name & "</a>").Groups(1).Value
        Return m_site.PostBack(page, False, "__EVENTTARGET=PagesList$pd", "__EVENTARGUMENT=" & command & "," & id)
    End Function

    ' J15: the admin frame and toolbar script for an admin only; the selectors popup shows the session's
    ' selectors; the pages popup's Select shows a page and its Admin opens that page's settings.
    <Fact>
    Public Sub J15_ToolbarPagesAndSelectorsPopups()
        Assert.DoesNotContain("admin_frame", m_site.Fetch(HomePage).Text)
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = m_site.Fetch(HomePage)
        Assert.Contains("<table class=""admin_frame""", page.Text)
        Assert.Contains("var toolbar = plp_BuildToolbar( toolbar_site );", page.Text)
        Assert.Contains("<td class=""admin_name_bold"">$Identity</td><td class=""admin_name"">&quot;designer&quot; (String)</td>", page.Text)

        Dim about As SiteServer.Answer = PagesCommand(page, "Select", "About")
        Assert.Contains("About this site", about.Text)
        Assert.Contains("<td class=""admin_name_bold"">Page</td><td class=""admin_name"">&quot;About&quot; (String)</td>", about.Text)
        Assert.Contains("<td class=""admin_properties_title"" valign=""bottom"">Login</td>", PagesCommand(about, "Admin", "Login").Text)
    End Sub

    ' J16: Add Page creates NewPage of class Standard.PortalNewPage, saves it and shows it; a second
    ' one gets a name of its own, by which it is shown. A guest's post of Add Page is refused.
    <Fact>
    Public Sub J16_AddPageSavesAndShowsTheNewPage()
        Dim pages As Integer = Regex.Matches(m_site.ReadFile(DemoFile), "name=""NewPage").Count
        m_site.PostBack(m_site.Fetch(HomePage), False, "__EVENTTARGET=PagesList$AddButton")
        Assert.Equal(pages, Regex.Matches(m_site.ReadFile(DemoFile), "name=""NewPage").Count)
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = m_site.PostBack(m_site.Fetch(HomePage), False, "__EVENTTARGET=PagesList$AddButton")
        Assert.Contains("<span>New Page</span>", page.Text)
        Dim second As SiteServer.Answer = m_site.PostBack(page, False, "__EVENTTARGET=PagesList$AddButton")
        Dim names As MatchCollection = Regex.Matches(m_site.ReadFile(DemoFile), "<portalitem inherits=""Standard.PortalNewPage"" name=""(NewPage(?:_\d+)?)""")
        Dim name As String = names(names.Count - 1).Groups(1).Value
        Assert.NotEqual(names(names.Count - 2).Groups(1).Value, name)
        Assert.Contains(">Page</td><td class=""admin_name"">&quot;" & name & "&quot;", second.Text)
        Assert.Contains(">Page</td><td class=""admin_name"">&quot;" & name & "&quot;", m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=" & name).Text)
    End Sub

    ' J17: Save writes the changed title (and keeps the name, which the Name field edits); Cancel leaves
    ' the file as it was.
    <Fact>
    Public Sub J17_SettingsSaveWritesTheFileAndCancelLeavesIt()
        m_site.LogIn("designer", "designer")
        Dim dialog As SiteServer.Answer = Settings(m_site.Fetch(AboutPage), "Back")
        Assert.Contains("value=""BackHome""", dialog.Text)
        Dim saved As SiteServer.Answer = m_site.SendForm(dialog, False, SiteServer.Field(dialog, "wTitle\$c") & "=Back again", Button(dialog, "Save"))
        Assert.Contains("<span>Back again</span>", saved.Text)
        Dim file As String = m_site.ReadFile(DemoFile)
        Assert.Matches("name=""BackHome""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*?\s*<setting name=""Title"">Back again</setting>", file)
        Assert.DoesNotContain("<setting name=""Pane""", file)

        dialog = Settings(saved, "Back again")
        m_site.SendForm(dialog, False, SiteServer.Field(dialog, "wTitle\$c") & "=Not kept", Button(dialog, "Cancel"))
        Assert.Equal(file, m_site.ReadFile(DemoFile))
        Dim about As SiteServer.Answer = m_site.Fetch(AboutPage)
        Assert.Contains("<span>Back again</span>", about.Text)

        ' the moveable Note's hidden position field is in an UpdatePanel: its command posts async, the
        ' answer brings the dialog in the admin panel and names no panel the page lacks
        Dim note As SiteServer.Answer = Settings(about, "Note", True)
        Assert.Empty(MissingPanels(about, note))
        Assert.Matches("\|updatePanel\|PageAdminPlaceHolder\|[^|]*value=""Note""", note.Text)
        ' Apply rebuilds the panes of the changed item (here the site's frame, with the page loaded into it
        ' again); the answer sends them
        dialog = Settings(about, "Cybetec Demo")
        Dim applied As SiteServer.Answer = m_site.SendForm(dialog, True, AsyncPost(Button(dialog, "Apply")))
        Assert.Empty(MissingPanels(dialog, applied))
        Assert.Matches("\|updatePanel\|i1_up\|[^|]*About this site", applied.Text)
    End Sub

    ' J17 with J32: the chart view's Data tab offers the list's fields, the drawn ones chosen; Save keeps the chart.
    <Fact>
    Public Sub J17_ChartDataTabOffersTheListsFields()
        m_site.LogIn("designer", "designer")
        Dim data As SiteServer.Answer = Tab(Settings(m_site.Fetch("PortalSite.aspx?Site=Default.Panes&Page=Chart"), "All fruit"), "Data")
        Assert.Contains("<option value=""Value"" selected=""selected"">Value</option>", data.Text)
        Assert.Contains("&amp;n_0_0=30&amp;l_0_0=Apples&amp;c_0_0=Red", m_site.SendForm(data, False, Button(data, "Save")).Text)
    End Sub

    ' J17: the role fields of the Security tab are the item's roles: a View role "admin" is saved as
    ' role_access and hides the pane from a guest.
    <Fact>
    Public Sub J17_RoleSetInTheDialogBecomesTheItemsRole()
        m_site.LogIn("designer", "designer")
        Dim dialog As SiteServer.Answer = Settings(m_site.Fetch(HomePage), "English")
        Dim delta As String = Tab(dialog, "Security", True).Text
        Assert.Contains("|updatePanel|PageAdminPlaceHolder|", delta)
        Assert.Contains("Roles-PAccess", delta)
        Dim security As SiteServer.Answer = Tab(dialog, "Security")
        Assert.Contains("value=""everyone""", security.Text)
        m_site.SendForm(security, False, SiteServer.Field(security, "wRoles-PAccess\$c") & "=admin", Button(security, "Save"))
        Assert.Matches("name=""English""[^>]* role_access=""admin""", m_site.ReadFile(DemoFile))
        Assert.Contains("value=""English""", m_site.Fetch(HomePage).Text)
        m_site.NewVisitor()
        Assert.DoesNotContain("value=""English""", m_site.Fetch(HomePage).Text)
    End Sub

    ' J17: text in an integer field (the menu's Maximum Levels) is reported at the field and not saved;
    ' a number is.
    <Fact>
    Public Sub RefusedIntegerValueIsReportedAndNotSaved()
        m_site.LogIn("designer", "designer")
        Dim menu As SiteServer.Answer = Tab(Settings(m_site.Fetch(HomePage), "Menu"), "Menu")
        Dim levels As String = SiteServer.Field(menu, "wMenuShowMaxLevel\$c")
        Dim refused As SiteServer.Answer = m_site.SendForm(menu, False, levels & "=abc", Button(menu, "Apply"))
        Assert.Contains("title=""&#39;abc&#39; is not a valid value. """, refused.Text)
        ' the browser's asynchronous Apply refreshes the dialog with the marker
        Assert.Matches("\|updatePanel\|PageAdminPlaceHolder\|[^|]*title=""&#39;abc&#39; is not a valid value. """,
                       m_site.SendForm(menu, True, AsyncPost(Button(menu, "Apply")).Concat({levels & "=abc"}).ToArray()).Text)
        Assert.DoesNotContain("MenuShowMaxLevel", m_site.ReadFile(DemoFile))
        m_site.SendForm(refused, False, levels & "=3", Button(refused, "Apply"))
        Assert.Matches("<setting name=""MenuShowMaxLevel""[^>]*>3</setting>", m_site.ReadFile(DemoFile))
    End Sub

    ' J18: Delete removes the page just added from the file and from the pages popup and, as it was the
    ' current page, goes home.
    <Fact>
    Public Sub J18_DeleteRemovesThePageAndSavesTheFile()
        m_site.LogIn("designer", "designer")
        Dim added As SiteServer.Answer = m_site.PostBack(m_site.Fetch(HomePage), False, "__EVENTTARGET=PagesList$AddButton")
        Dim name As String = Regex.Match(added.Text, ">Page</td><td class=""admin_name"">&quot;(NewPage(?:_\d+)?)&quot;").Groups(1).Value
        Assert.Contains("name=""" & name & """", m_site.ReadFile(DemoFile))
        Dim dialog As SiteServer.Answer = PagesCommand(added, "Admin", name)
        Assert.Contains("Delete \&quot;" & name & "\&quot;: Are you sure?", dialog.Text)
        Dim after As SiteServer.Answer = m_site.PostBack(dialog, True, AsyncPost(Button(dialog, "Delete")))
        Assert.DoesNotContain("name=""" & name & """", m_site.ReadFile(DemoFile))
        Assert.Contains("This is the demo site of the Cybetec portal.", after.Text)
        ' the browser posts Delete asynchronously; the answer's pages popup lists the pages as they are
        Assert.Matches("\|updatePanel\|PagesUpdatePanel\|[^|]*>About</a>", after.Text)
        Assert.DoesNotContain(">" & name & "</a>", after.Text)
    End Sub

    ' J20: the choices page answers the client chooser from Styles/Styles.xml; the toolbar's flavour
    ' command saves PaneThemeFlavour and the pane takes the flavour's border; the dialog offers both.
    <Fact>
    Public Sub J20_PaneThemeTypeAndFlavour()
        Assert.Equal("|Standard", m_site.Fetch("PortalStyleChoices.aspx?level=theme&current=").Text)
        Assert.Equal("|Box|Panel", m_site.Fetch("PortalStyleChoices.aspx?level=theme_panetype&current=Standard.Box.").Text)
        Assert.Equal("|Dark", m_site.Fetch("PortalStyleChoices.aspx?level=theme_flavour&current=Standard.Box.").Text)
        m_site.LogIn("designer", "designer")
        Dim about As SiteServer.Answer = m_site.Fetch(AboutPage)
        Assert.Contains("&#39;theme_def.Standard.Box.&#39;,&#39;pane_admin,,,1;Box,theme_panetype,,1;,theme_flavour,,1", about.Text)
        Dim pane As String = Handle(about, "About this site")
        Dim dark As SiteServer.Answer = m_site.PostBack(about, False, "__EVENTTARGET=" & pane, "__EVENTARGUMENT=theme_flavour,Dark,")
        Assert.Contains("class=""box_dark""", dark.Text)
        Assert.Matches("name=""AboutText""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*?\s*<setting name=""PaneThemeFlavour"">Dark</setting>", m_site.ReadFile(DemoFile))
        Dim appearance As String = Tab(Settings(dark, "About this site"), "Appearance").Text
        Assert.Contains("<option value=""Box"" selected=""selected"">Box</option>", appearance)
        Assert.Contains("<option value=""Dark"" selected=""selected"">Dark</option>", appearance)
        ' chosen on the site's frame or its Layout, the answer shows the page under the rebuilt frame
        For Each frame As String In {"Cybetec Demo", "Layout"}
            pane = Handle(about, frame)
            Assert.Contains("a few panes", m_site.PostBack(about, False, "__EVENTTARGET=" & pane, "__EVENTARGUMENT=theme_panetype,Panel,").Text)
        Next
    End Sub

    ' J26: the Image URL field of an action pane opens the Filename wizard on the demo site's
    ' files, as the browser posts the click (async: the popups' panel refreshes; the upload goes as a
    ' whole page); a double click on a file row puts its pres:// URL into the field, Save writes it, the
    ' pane shows the picture.
    <Fact>
    Public Sub J26_FilenameWizardPicksTheFileForTheField()
        m_site.LogIn("designer", "designer")
        Dim data As SiteServer.Answer = Tab(Settings(m_site.Fetch(HomePage), "Welcome"), "Data")
        Dim wizard As String = SiteServer.Field(data, "wIconUrl\$wbtn")
        Dim open As String() = {wizard & ".x=1", wizard & ".y=1"}
        Dim delta As String = m_site.SendForm(data, True, open.Concat({"PageScriptManager=PageScriptManager|" & wizard, "__ASYNCPOST=true"}).ToArray()).Text
        Assert.Matches("\|updatePanel\|PopupUpdatePanel\|[^|]*Choose File[^|]*>picture.png<", delta)
        Assert.Matches("\|postBackControlIDs\|\|[^|]*BeginUploadButton", delta)

        Dim list As SiteServer.Answer = m_site.SendForm(data, False, open)
        Dim pick As String = Regex.Match(list.Text, "__doPostBack\(&#39;([^&]*FileDataGrid\$ctl\d+)\$Action&#39;,&#39;&#39;\)"">picture.png<").Groups(1).Value & "$ActionDbl"
        Const Url As String = "pres://Default.Demo/Files/picture.png"
        delta = m_site.SendForm(list, True, "__EVENTTARGET=" & pick, "PageScriptManager=PopupUpdatePanel|" & pick, "__ASYNCPOST=true").Text
        Assert.Matches("\|updatePanel\|PageAdminPlaceHolder\|[^|]*value=""" & Url & """", delta)
        Assert.DoesNotContain("Choose File", delta)

        m_site.SendForm(list, False, SiteServer.Field(list, "wIconUrl\$ed") & "=" & Url, Button(list, "Save"))
        Assert.Matches("name=""Welcome""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*?\s*<setting name=""IconUrl"">" & Url & "</setting>", m_site.ReadFile(DemoFile))
        Assert.Contains("<img class=""img"" src=""/PortalSite.aspx/Demo/Files/picture.png"" />&nbsp;<font class=""text"">This is the demo site", m_site.Fetch(HomePage).Text)
    End Sub

    ' J21: the Note pane stores its position in the site (PaneMoveableStorage "site"): the posted
    ' position is shown on the next request.
    <Fact>
    Public Sub J21_MovedPaneKeepsItsPosition()
        m_site.LogIn("designer", "designer")
        Dim about As SiteServer.Answer = m_site.Fetch(AboutPage)
        Dim position As Match = Regex.Match(about.Text, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""600,120,1,1""")
        Assert.True(position.Success, "no moveable pane")
        m_site.PostBack(about, False, position.Groups(1).Value & "=650,140,250,60")
        Assert.Contains("position:absolute;left:650px;top:140px;", m_site.Fetch(AboutPage).Text)
    End Sub
End Class
