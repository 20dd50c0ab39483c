Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Admin mode on Default.Demo for AdminUser "designer": a new pane's class, adding a pane to a
' layout, copy and paste of menu items, adding a menu item, the Grid Layout Wizard (mostly on the Tools page).

Public Class DesignSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8201)
    End Sub
End Class

Public Class DesignTests
    Implements IClassFixture(Of DesignSite)

    Private Const ToolsPage As String = "PortalSite.aspx?Site=Default.Demo&Page=Tools"
    Private Const DemoFile As String = "Sites/Default.Demo.pi"
    Private ReadOnly m_site As DesignSite

    Public Sub New(ByVal site As DesignSite)
        m_site = site
        m_site.NewVisitor()
        m_site.LogIn("designer", "designer")
    End Sub

    ''' <summary>The form as a browser sends it, as a full postback.</summary>
    Private Function Send(ByVal page As SiteServer.Answer, ByVal ParamArray fields As String()) As SiteServer.Answer
        Return m_site.SendForm(page, False, fields)
    End Function

    ''' <summary>A link of the settings dialog (Save, Cancel, a clipboard button) found by its text or ID.</summary>
    Private Shared Function Link(ByVal page As SiteServer.Answer, ByVal pattern As String) As String
        Return "__EVENTTARGET=" & Regex.Match(page.Text, "__doPostBack\(&#39;([^&]*" & pattern & ")&#39;,&#39;&#39;\)").Groups(1).Value
    End Function

    ''' <summary>A toolbar command of the pane with that handle title, as plp_PostCommand posts it.</summary>
    Private Function Command(ByVal page As SiteServer.Answer, ByVal title As String, ByVal cmd As String) As SiteServer.Answer
        Dim pane As String = AdminTests.Handle(page, title)
        Return m_site.PostBack(page, False, "__EVENTTARGET=" & pane, "__EVENTARGUMENT=," & cmd & ",")
    End Function

    ''' <summary>A tab of the settings dialog, as its link runs the action through NavigateCtrl.</summary>
    Private Function Tab(ByVal page As SiteServer.Answer, ByVal name As String) As SiteServer.Answer
        Dim link As Match = Regex.Match(page.Text, "__Action\(true,'NavigateCtrl','([^']*)','([^']*)','([^']*)','" & name & "'\)")
        Return Send(page, "__EVENTTARGET=NavigateCtrl", "NavigateCtrl=Action", "NavigateCtrl_Site=" & link.Groups(1).Value,
                    "NavigateCtrl_Page=" & link.Groups(2).Value, "NavigateCtrl_Path=" & link.Groups(3).Value, "NavigateCtrl_Name=" & name)
    End Function

    Private Shared Function Selector(ByVal page As SiteServer.Answer, ByVal name As String) As String
        Return Regex.Match(page.Text, "<td class=""admin_name_bold"">\" & name & "</td><td class=""admin_name"">([^<]*)</td>").Groups(1).Value
    End Function

    ''' <summary>The settings of the item whose start tag matches tag, as the site has saved it.</summary>
    Private Function SavedSettings(ByVal tag As String) As String
        Return Regex.Match(m_site.ReadFile(DemoFile), tag & "[^>]*>((\s*<setting [^>]*>[^<]*</setting>)*)").Groups(1).Value
    End Function

    ' J19: Add Pane on Home gives a new pane whose popup offers the classes suggested for pages; its
    ' Action Button converts it. Then the class box of the settings dialog makes it a menu.
    <Fact>
    Public Sub J19_NewPaneAndClassBoxChangeThePanesClass()
        Dim added As SiteServer.Answer = Command(m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Home"), "Home", "pane_new")
        Assert.Contains("<td class=""admin_title"" valign=""top"">Menu</td>", added.Text)
        Dim choice As String = Regex.Match(added.Text, "name=""([^""]*\$Modules_ActionButton)""").Groups(1).Value
        Dim converted As SiteServer.Answer = m_site.PostBack(added, False, choice & ".x=1", choice & ".y=1")
        Dim name As String = Regex.Match(m_site.ReadFile(DemoFile), "inherits=""Modules.ActionButton"" name=""(NewPane(?:_\d+)?)""").Groups(1).Value
        Assert.NotEqual("", name)
        Assert.Contains("<span>Action Button</span>", converted.Text)

        Dim dialog As SiteServer.Answer = Command(converted, "Action Button", "pane_admin")
        Dim classBox As String = SiteServer.Field(dialog, "wPane-PClass\$c")
        Dim changed As SiteServer.Answer = Send(dialog, classBox & "=Modules.Menu", "__EVENTTARGET=" & classBox)
        Dim saved As String = Send(changed, Link(changed, "\$Ok")).Text
        Assert.Contains("inherits=""Modules.Menu"" name=""" & name & """", m_site.ReadFile(DemoFile))
        Assert.DoesNotContain("<span>Action Button</span>", saved)
        Assert.Equal(2, Regex.Matches(saved, "pane_new,,Add Item,1&#39; \); return false;"" [^>]*><span>Menu</span>").Count)
    End Sub

    ' J22: Add Pane on the Tools page (rows 0 and 1) saves a new pane in row 2, column 0.
    <Fact>
    Public Sub J22_AddPanePutsANewPaneBelowTheOthers()
        Dim page As SiteServer.Answer = Command(m_site.Fetch(ToolsPage), "Tools", "pane_new")
        Assert.Contains("<span>New Pane</span>", page.Text)
        Dim settings As String = SavedSettings("inherits=""Standard.PortalNewPane"" name=""NewPane(?:_\d+)?""")
        Assert.Contains("<setting name=""Row"" type=""Int32"">2</setting>", settings)
        Assert.Contains("<setting name=""Column"" type=""Int32"">0</setting>", settings)
    End Sub

    ' J23: Copy Contents in the Links menu's dialog puts its items on the clipboard, Paste on Favourites
    ' clones every one (two of them added by Add Item) with their children, under names of their own;
    ' Copy in a menu item's dialog copies the menu itself.
    <Fact>
    Public Sub J23_CopiedMenuItemsArePastedWithTheirChildren()
        For Each title As String In {"Help desk", "Oops"}
            Dim added As SiteServer.Answer = Command(m_site.Fetch(ToolsPage), "Links", "pane_new")
            Send(added, SiteServer.Field(added, "wMenuTitle\$c") & "=" & title, Link(added, "\$Ok"))
        Next
        Dim edit As SiteServer.Answer = Tab(Command(m_site.Fetch(ToolsPage), "Links", "pane_admin"), "Edit")
        Dim copied As SiteServer.Answer = m_site.PostBack(edit, False, Link(edit, "\$CopyAll"))
        Assert.Contains("__MenuItem_", Selector(copied, "$AdminCopyNames"))
        Assert.Equal("&quot;Default.Demo&quot; (String)", Selector(copied, "$AdminCopySite"))
        Dim pasted As SiteServer.Answer = Command(Send(copied, Link(copied, "\$No")), "Favourites", "edit_paste")
        Assert.Matches("name=""Favourites""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*\s*<portalitem [^>]*name=""StartLink_\d+""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*\s*<portalitem [^>]*name=""AboutLink_\d+""", m_site.ReadFile(DemoFile))
        Assert.Equal(2, Regex.Matches(pasted.Text, ">Help desk</span>").Count)
        Assert.Equal(2, Regex.Matches(pasted.Text, ">Oops</span>").Count)

        Dim startID As String = Regex.Match(pasted.Text, "&#39;(\d+),\d+,\d+,1&#39;,&#39;Menu&#39;\);"">Start<").Groups(1).Value
        edit = Tab(m_site.PostBack(pasted, False, "AdminItemID=" & startID), "Edit")
        copied = m_site.PostBack(edit, False, Link(edit, "\$Copy"))
        Assert.Equal("&quot;Links&quot; (String)", Selector(copied, "$AdminCopyNames"))
        Command(Send(copied, Link(copied, "\$No")), "Favourites", "edit_paste")
        Assert.Matches("name=""Favourites""[\s\S]*<portalitem [^>]*name=""Links_\d+""[^>]*>(\s*<setting [^>]*>[^<]*</setting>)*\s*<portalitem [^>]*name=""StartLink_\d+""", m_site.ReadFile(DemoFile))
    End Sub

    ' J24: Add Item on the Links menu creates __MenuItem and opens its Menu Item fields; the saved title
    ' and sequence number put the entry into the menu after Start.
    <Fact>
    Public Sub J24_AddItemCreatesAMenuItemTheMenuShows()
        Dim dialog As SiteServer.Answer = Command(m_site.Fetch(ToolsPage), "Links", "pane_new")
        Assert.Contains("class=""tab_a""><nobr>Menu Item</nobr>", dialog.Text)
        Dim saved As SiteServer.Answer = Send(dialog, SiteServer.Field(dialog, "wMenuTitle\$c") & "=Contact", SiteServer.Field(dialog, "wPane-POrder\$c") & "=5", Link(dialog, "\$Ok"))
        Assert.Contains("<setting name=""MenuTitle"">Contact</setting>", SavedSettings("inherits=""Standard.PortalMenuItem"" name=""__MenuItem(?:_\d+)?"" order=""5"""))
        Assert.Matches(">Start</span>[\s\S]*>Contact</span>", saved.Text)
    End Sub

    ' J25: the Tools page's grids have no layout, so each pops up the wizard: the first is finished
    ' (horizontal, the fields Name and Phone), which builds and saves its sections, and the grid lists
    ' the rows of its list pane; the second is
    ' cancelled, which stores Default, and no wizard pops up again.
    <Fact>
    Public Sub J25_GridLayoutWizardBuildsTheGridOrStoresDefault()
        Dim page As SiteServer.Answer = m_site.Fetch(ToolsPage)
        Dim wizards As MatchCollection = Regex.Matches(page.Text, "__doPostBack\('(LayoutWizard_\d+\$ctl00\$)NextButton'")
        Dim first As String = wizards(0).Groups(1).Value
        page = Send(page, first & "PG1$Format=cbxFormat1", "__EVENTTARGET=" & first & "NextButton")
        Assert.Contains("<option value=""Phone"">Phone</option>", page.Text)
        For Each name As String In {"Name", "Phone"}
            page = Send(page, first & "PG2$lbxAvailable=" & name, first & "PG2$btnSelect.x=1", first & "PG2$btnSelect.y=1")
        Next
        page = Send(Send(page, "__EVENTTARGET=" & first & "NextButton"), "__EVENTTARGET=" & first & "FinishButton")
        Dim file As String = m_site.ReadFile(DemoFile)
        Assert.Contains("<setting name=""Fields"">Name:String,Phone:String</setting>", file)
        Assert.Matches("name=""PhoneList""[\s\S]*name=""__Body""[\s\S]*inherits=""Standard.PortalGridField"" name=""__Phone""[\s\S]*name=""PhoneCards""", file)
        Assert.Matches(">Phone</font>[\s\S]*<span>Anna</span>[\s\S]*<span>555-0101</span>[\s\S]*<span>Ben</span>", page.Text)

        Dim second As String = wizards(1).Groups(1).Value
        Send(page, "__EVENTTARGET=" & second & "CancelButton")
        Assert.Contains("<setting name=""LayoutFormat"">Default</setting>", SavedSettings("name=""PhoneCards"""))
        Assert.DoesNotContain("Grid Layout Wizard", m_site.Fetch(ToolsPage).Text)
    End Sub
End Class
