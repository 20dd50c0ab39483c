Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Action panes and every action type, list panes with grid, calendar and group views, the data
' sources and the XML export of a grid, on the demo site's Actions, People, Calendar, Teams, Sources and
' Parts pages.

''' <summary>An installed copy whose mail server (stubs/SmtpPickup) has a port of its own; the parts
''' table of the PostgreSQL database (scripts/db) is made anew.</summary>
Public Class DataSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8195, AddressOf Prepare)
    End Sub

    Private Shared Sub Prepare(ByVal root As String)
        Dim config As String = Path.Combine(root, "web.config")
        Dim port As Integer = 10195 + CInt(Val(Environment.GetEnvironmentVariable("TEST_PORT_OFFSET")))
        File.WriteAllText(config, File.ReadAllText(config).Replace("port=""2525""", "port=""" & port & """"))
        Dim top As String = Path.GetDirectoryName(Path.GetDirectoryName(WebRoot.Shipped))
        Process.Start("bash", """" & Path.Combine(top, "scripts", "db") & """").WaitForExit()
    End Sub
End Class

Public Class DataTests
    Implements IClassFixture(Of DataSite)

    Private Const Parts As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=cybetec;Uid=cybetec;Pwd=cybetec"
    Private ReadOnly m_site As DataSite

    Public Sub New(ByVal site As DataSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    Private Function Open(ByVal page As String) As SiteServer.Answer
        Return m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=" & page)
    End Function

    ''' <summary>The n-th button with that caption clicked, with the given fields; async as the page's script posts it.</summary>
    Private Function Click(ByVal page As SiteServer.Answer, ByVal caption As String, Optional ByVal n As Integer = 0, Optional ByVal fields As String() = Nothing, Optional ByVal async As Boolean = False) As SiteServer.Answer
        Dim buttons As MatchCollection = Regex.Matches(page.Text, "name=""([^""]+)"" value=""" & Regex.Escape(WebUtility.HtmlEncode(caption)) & """")
        Assert.True(buttons.Count > n, "no button " & caption)
        Dim button As String = buttons(n).Groups(1).Value
        If async Then fields = If(fields, New String() {}).Concat({"PageScriptManager=PageScriptManager|" & button, "__ASYNCPOST=true"}).ToArray()
        Return m_site.PostBack(page, async, New String() {button & "=" & caption}.Concat(If(fields, New String() {})).ToArray())
    End Function

    ''' <summary>The names of the page's text boxes, in order.</summary>
    Friend Shared Function Inputs(ByVal page As SiteServer.Answer) As String()
        Return Regex.Matches(page.Text, "<input type=""text""(?: value=""[^""]*"")? name=""([^""]+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The page as text: buttons and text boxes as [value], tags, scripts and the titles of admin
    ''' handles left out.</summary>
    Friend Shared Function Plain(ByVal page As SiteServer.Answer) As String
        Dim text As String = Regex.Replace(page.Text, "<script.*?</script>|<input[^>]*type=""hidden""[^>]*>|<td class=""admin_handle_text""[^>]*><span>[^<]*</span></td>", "", RegexOptions.Singleline)
        text = Regex.Replace(Regex.Replace(text, "<input[^>]*value=""([^""]*)""[^>]*>", " [$1] "), "<input[^>]*>", " [] ")
        text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]+>", " "))
        Return Regex.Replace(text, "\s+", " ")
    End Function

    ''' <summary>The place of the row that shows name, counting the rows with an Edit button (in admin mode
    ''' the first row shows every button of the grid's body).</summary>
    Private Shared Function Row(ByVal page As SiteServer.Answer, ByVal name As String) As Integer
        Dim names As String() = Regex.Matches(Plain(page), "\[Edit\] (?:\[Save\] \[Cancel\] )?\[Delete\] (\S+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Return Array.IndexOf(names, name)
    End Function

    ''' <summary>The place, among the buttons with that caption, of the one in the grid row of the text box
    ''' named box: a row's controls are named ...$i&lt;item&gt;_b&lt;section&gt;_&lt;row&gt;$.</summary>
    Friend Shared Function InRow(ByVal page As SiteServer.Answer, ByVal caption As String, ByVal box As String) As Integer
        Dim row As Match = Regex.Match(box, "^(.*\$)i\d+(_b\d+_\d+\$)")
        Dim buttons As String() = Regex.Matches(page.Text, "name=""([^""]+)"" value=""" & caption & """").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Return Array.FindIndex(buttons, Function(b) Regex.IsMatch(b, "^" & Regex.Escape(row.Groups(1).Value) & "i\d+" & Regex.Escape(row.Groups(2).Value)))
    End Function

    Private Function DemoSite() As String
        Return File.ReadAllText(Path.Combine(m_site.Root, "Sites", "Default.Demo.pi"))
    End Function

    ''' <summary>The rows of the parts table, name and stock.</summary>
    Private Shared Function PartsTable() As Dictionary(Of String, Integer)
        Dim rows As New Dictionary(Of String, Integer)
        Using connection As New OdbcConnection(Parts)
            connection.Open()
            Using reader As OdbcDataReader = New OdbcCommand("SELECT name, stock FROM parts", connection).ExecuteReader()
                While reader.Read()
                    rows(reader.GetString(0)) = reader.GetInt32(1)
                End While
            End Using
        End Using
        Return rows
    End Function

    ' J29: an action pane renders its button; a click runs its action (here: set a selector another pane shows).
    <Fact>
    Public Sub J29_ActionPaneRunsItsActionOnClick()
        Dim page As SiteServer.Answer = Open("Actions")
        Assert.Contains("Results: / / / ", Plain(page))
        Assert.Contains("Results: Hello / ", Plain(Click(page, "Set the greeting")))
    End Sub

    ' J30: the actions that answer with a page of another address or with script for the browser.
    <Fact>
    Public Sub J30_LinkGotoCloseAndExportActions()
        Dim page As SiteServer.Answer = Open("Actions")
        Assert.Contains("About this site", Click(page, "Link").Text)
        Assert.Contains("window.open('PortalSite.aspx/Default.Demo/About','_blank','resizable=1,scrollbars=1,width=400,height=300,", Click(page, "Link in a popup").Text)
        Assert.Contains("window.open('PortalSite.aspx/Default.Demo/About','_blank');", Click(page, "Link in a frame").Text)
        Assert.Contains("window.location = 'PortalSite.aspx/Default.Demo/About?format=XML';", Click(page, "Download").Text)
        Assert.Contains("window.open('/PortalSite.aspx?Site=Default.Demo&Page=About&format=PageOnly&", Click(page, "Go to About in a popup").Text)
        Assert.Contains("window.open('/PortalSite.aspx?Site=Default.Demo&Page=About&__SELECTORS=", Click(page, "Go to About in a frame").Text)
        Assert.Contains("window.close();", Click(page, "Close the window").Text)
        Dim export As SiteServer.Answer = Click(page, "Export")
        Assert.Equal("text/calendar", export.ContentType)
        Assert.Equal("BEGIN:VCALENDAR" & vbCrLf & "END:VCALENDAR" & vbCrLf, export.Text)

        ' the page's script posts the whole page for a button whose id it finds among the postback controls
        Dim button As String = Regex.Match(page.Text, "name=""([^""]+)"" value=""Export""").Groups(1).Value
        Assert.Contains("name=""" & button & """ value=""Export"" id=""" & button.Replace("$", "_") & """", page.Text)
        Assert.Matches("_updateControls\(\[[^\]]*\], \[[^\]]*\], \[[^\]]*'" & Regex.Escape(button) & "'", page.Text)
        ' other clicks post asynchronously, and the partial answer carries the script that opens or closes a window
        Assert.Contains("|scriptStartupBlock|ScriptContentNoTags|window.open('PortalSite.aspx/Default.Demo/About','_blank','resizable=1", Click(page, "Link in a popup", async:=True).Text)
        Assert.Contains("|scriptBlock|ScriptContentWithTags|{""type"":""text/javascript"",""text"":""window.close();""}", Click(page, "Close the window", async:=True).Text)
    End Sub

    ' J30: the actions that run on the server: set, script (compiled VB), invoke (in process and through
    ' this site's own Portal.asmx) and mail (a file in the run folder's mail directory).
    <Fact>
    Public Sub J30_SetScriptInvokeAndMailActions()
        Dim page As SiteServer.Answer = Open("Actions")
        For Each caption As String In New String() {"Set the greeting", "Run a script", "Reload the site", "Ask the web service", "Send a mail"}
            page = Click(page, caption)
        Next
        Assert.Contains("Results: Hello / 6 x 7 = 42 / True / True", Plain(page))
        Dim mail As String = File.ReadAllText(Directory.GetFiles(m_site.Root & ".run/mail", "*.eml").Single())
        Assert.Contains("To: demo@localhost", mail)
        Assert.Contains("Subject: Greetings from Hello", mail)
        Assert.Contains("Sent by the Actions page.", mail)
        Assert.Contains("filename=note.txt", mail)
        Assert.Contains(Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("An attached note.")), mail)
    End Sub

    ' J30: login with the scripted password (the hash the installer wrote, given as ?pw=), its failure
    ' page; a data command through the ODBC source.
    <Fact>
    Public Sub J30_LoginAndDataCommandActions()
        Dim refused As SiteServer.Answer = Click(m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Actions&pw=wrong"), "Log in as demo")
        Assert.Contains("The user name or the password was not right.", refused.Text)
        Dim domain As String = File.ReadAllText(Path.Combine(m_site.Root, "Sites", "Default.Domain.pi"))
        Dim hash As String = Regex.Match(domain, "<setting name=""UserName"">demo</setting>\s*<setting name=""Password"">([^<]*)<").Groups(1).Value
        Dim signedIn As SiteServer.Answer = Click(m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=Actions&pw=" & Uri.EscapeDataString(hash)), "Log in as demo")
        Assert.Contains("You are currently logged in.", signedIn.Text)

        Dim before As Dictionary(Of String, Integer) = PartsTable()
        Click(Open("Parts"), "Restock")
        Dim after As Dictionary(Of String, Integer) = PartsTable()
        For Each part As String In before.Keys
            Assert.Equal(before(part) + 10, after(part))
        Next
    End Sub

    ' J31: a guest pages and sorts the People grid and selects a row (which stays on its page).
    <Fact>
    Public Sub J31_GridPagesSortsAndSelects()
        Dim page As SiteServer.Answer = Open("People")
        Assert.Contains("[Select] Ann 34 Red [Join Blue] [Select] Bob 27 Blue", Plain(page))
        Assert.DoesNotContain("[Edit]", Plain(page))
        page = Click(page, "Next")
        Assert.Contains("[Select] Dora 19 Green", Plain(page))
        Assert.DoesNotContain("Ann 34", Plain(page))
        page = Click(Click(Click(page, "First"), "Name"), "Name")
        Assert.Contains("[Select] Eve 52 Blue [Join Blue] [Select] Dora 19 Green", Plain(page))
        page = Click(Click(page, "Next"), "Select", 1)
        Assert.Contains("[Select] Bob 27 Blue [Join Blue] [Select] Ann 34 Red", Plain(page))
        Assert.Contains("Selected: Ann", Plain(page))
    End Sub

    ' J31, J33 (simple list): an editor adds a row, edits it, sets a field by action and deletes it; each
    ' step is written into the site's file.
    <Fact>
    Public Sub J31_GridAddsEditsAndDeletesRows()
        m_site.LogIn("designer", "designer")
        ' an admin sees the grid's own handle and its sections' handles around the rows
        Dim people As SiteServer.Answer = Open("People")
        Assert.Matches("<span>Header</span>[\s\S]*<span>Body</span>[\s\S]*>Ann<[\s\S]*<span>Footer</span>", people.Text)
        ' the browser's asynchronous Select refreshes the selectors popup as well
        Assert.Matches("\|updatePanel\|SelectorsUpdatePanel\|[^|]*>SelectedPerson</td><td class=""admin_name"">&quot;Bob&quot;",
                       Click(people, "Select", 1, async:=True).Text)
        Dim page As SiteServer.Answer = Click(people, "Add")
        Dim boxes As String() = Inputs(page)
        page = Click(page, "Save", InRow(page, "Save", boxes(0)), {boxes(0) & "=Zed", boxes(1) & "=30", boxes(2) & "=Red"})
        Assert.Contains("Zed 30 Red", Plain(page))
        Assert.Contains("<setting name=""Name"">Zed</setting>", DemoSite())

        page = Click(page, "Edit", Row(page, "Zed"))
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(1)), {Inputs(page)(1) & "=31"})
        page = Click(page, "Join Blue", Row(page, "Zed"))
        Assert.Contains("Zed 31 Blue", Plain(page))
        Assert.Matches("<setting name=""Age""[^>]*>31</setting>", DemoSite())

        page = Click(page, "Delete", Row(page, "Zed"))
        Assert.DoesNotContain("Zed", Plain(page))
        Assert.DoesNotContain("Zed", DemoSite())
    End Sub

    ' A row that fails the grid's validation (no number, or an empty mandatory field) is not saved and
    ' its field says why.
    <Fact>
    Public Sub GridRefusesAnInvalidRow()
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = Click(Open("People"), "Edit", 1)
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(1)), {Inputs(page)(1) & "=abc"})
        Assert.Contains("title=""&#39;abc&#39; is not a valid value. """, page.Text)
        Assert.Contains("[Save] [Cancel]", Plain(page))
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(0)), {Inputs(page)(0) & "=", Inputs(page)(1) & "=28"})
        Assert.Contains("title=""A value is needed here. """, page.Text)
        Assert.Contains("<setting name=""Name"">Bob</setting>", DemoSite())
        Assert.DoesNotContain(">abc<", DemoSite())
        Assert.DoesNotContain(">28<", DemoSite())
    End Sub

    ' J31: the calendar lays the events out by month and moves between months; the group view groups the
    ' People rows by team (through the shared source, J33).
    <Fact>
    Public Sub J31_CalendarMonthsAndGroupedRows()
        Dim page As SiteServer.Answer = Click(Open("Calendar"), "March 2026")
        Assert.Contains("March 2026: 3 events", Plain(page))
        Assert.Contains(" 14 Spring fair 15 ", Plain(page))
        page = Click(page, "Next month")
        Assert.Contains("April 2026: 3 events", Plain(page))
        Assert.Contains(" 5 Easter walk 6 ", Plain(page))
        Assert.DoesNotContain("Spring fair", Plain(page))
        Assert.Contains("March 2026", Plain(Click(page, "Previous month")))

        Assert.Contains("Team Red (2) Ann, 34 Cid, 45 Team Blue (2) Bob, 27 Eve, 52 Team Green (1) Dora, 19", Plain(Open("Teams")))
    End Sub

    ' J3: the page holding the People grid exports the rows of its page as XML.
    <Fact>
    Public Sub J3_GridRowsExportedAsXml()
        Dim answer As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=People&format=XML")
        Assert.StartsWith("text/xml", answer.ContentType)
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(answer.Text.TrimStart(ChrW(&HFEFF)))
        Assert.Equal("People", doc.DocumentElement.Name)
        Dim names As String() = doc.SelectNodes("/People/Person/Name").Cast(Of System.Xml.XmlNode)().Select(Function(n) n.InnerText).ToArray()
        Assert.Equal(New String() {"Ann", "Bob", "Cid"}, names)
        Assert.Equal("34", doc.SelectSingleNode("/People/Person[Name='Ann']/Age").InnerText)
        ' a value holding the end of a CDATA section is written whole
        Dim text As New StringWriter()
        Dim renderer As New Cybetec.PortalXMLRenderer() With {.Writer = New System.Xml.XmlTextWriter(text)}
        renderer.Writer.WriteStartElement("Name")
        renderer.WriteString("a]]>b")
        renderer.Writer.WriteEndElement()
        doc.LoadXml(text.ToString())
        Assert.Equal("a]]>b", doc.DocumentElement.InnerText)
    End Sub

    ' J33: the XML file and URL, web service, built-in invokable and file area sources list their items.
    <Fact>
    Public Sub J33_SourcesListTheirItems()
        Dim text As String = Plain(Open("Sources"))
        Assert.Matches("Kim Rudyard Kipling \d{4} Dubliners James Joyce 1914.*The Time Machine 1895 Kim \d{4} Dubliners 1914", text)
        Assert.Matches("Dubliners 1914 Books\.xml \d+ Books\.xml \d+ Books\.xml \d+ ", text)
    End Sub

    ' J33: rows written through the XML file and the ODBC (PostgreSQL) sources reach the file and the table.
    <Fact>
    Public Sub J33_XmlFileAndOdbcSourcesWriteRows()
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = Click(Open("Sources"), "Edit", 1)
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(2)), {Inputs(page)(2) & "=1902"})
        Assert.Contains("<Year>1902</Year>", File.ReadAllText(Path.Combine(m_site.Root, "Data", "Books.xml")))

        page = Click(Open("Parts"), "Add")
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(0)), {Inputs(page)(0) & "=Screw", Inputs(page)(1) & "=42"})
        Assert.Equal(42, PartsTable()("Screw"))
        page = Click(page, "Edit", Row(page, "Screw"))
        page = Click(page, "Save", InRow(page, "Save", Inputs(page)(1)), {Inputs(page)(1) & "=43"})
        Assert.Equal(43, PartsTable()("Screw"))
        page = Click(page, "Delete", Row(page, "Screw"))
        Assert.False(PartsTable().ContainsKey("Screw"))
        Assert.DoesNotContain("Screw", Plain(page))
    End Sub

    ' J33: a data source whose connection string names no driver shows the code's notice; the page renders.
    <Fact>
    Public Sub BadConnectionStringShowsTheNotice()
        Dim page As SiteServer.Answer = Open("Parts")
        Assert.Equal(200, page.Status)
        Assert.Contains("The data could not be read.", page.Text)
        Assert.Contains("NoSuchDriver", page.Text)
        Assert.Contains("value=""Restock""", page.Text)
    End Sub
End Class

''' <summary>An installed copy whose People grid always has a row selected, repeats its header over every
''' row ("1,": the later groups as big as the first) and hides the mandatory name while a row is added.</summary>
Public Class GridOptionsSite
    Inherits InstalledSite
    Public Sub New()
        MyBase.New(8207, Sub(root As String)
                             Dim demo As String = Path.Combine(root, "Sites", "Default.Demo.pi")
                             File.WriteAllText(demo, File.ReadAllText(demo) _
                                 .Replace("<setting name=""PageSize"">3</setting>", "<setting name=""PageSize"">3</setting><setting name=""AlwaysSelect"">True</setting><setting name=""HeaderRepeatCount"">1,</setting>") _
                                 .Replace("<setting name=""Mandatory"">True</setting>", "<setting name=""Mandatory"">True</setting><setting name=""Hide"">Add</setting>"))
                         End Sub)
    End Sub
End Class

' J31 with the People grid's options set.
Public Class GridOptionsTests
    Implements IClassFixture(Of GridOptionsSite)

    Private ReadOnly m_site As GridOptionsSite

    Public Sub New(ByVal site As GridOptionsSite)
        m_site = site
        m_site.NewVisitor()
    End Sub

    Private Function Click(ByVal page As SiteServer.Answer, ByVal caption As String, Optional ByVal n As Integer = 0, Optional ByVal fields As String() = Nothing) As SiteServer.Answer
        Dim button As String = Regex.Matches(page.Text, "name=""([^""]+)"" value=""" & caption & """")(n).Groups(1).Value
        Return m_site.PostBack(page, False, New String() {button & "=" & caption}.Concat(If(fields, New String() {})).ToArray())
    End Function

    ' Each row has its header; sorted by age, the next page shows the older rows and stays there while
    ' its first row is selected.
    <Fact>
    Public Sub SortedNextPageStaysWhileARowIsAlwaysSelected()
        Dim page As SiteServer.Answer = m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=People")
        Assert.Equal(3, Regex.Matches(page.Text, "value=""Age""").Count)
        page = Click(Click(page, "Age"), "Next")
        Assert.Contains("Cid 45 Red", DataTests.Plain(page))
        Assert.DoesNotContain("Dora 19", DataTests.Plain(page))
    End Sub

    ' A mandatory field hidden while a row is added takes no part in the save.
    <Fact>
    Public Sub FieldHiddenWhileAddingLeavesTheSaveToTheOthers()
        m_site.LogIn("designer", "designer")
        Dim page As SiteServer.Answer = Click(m_site.Fetch("PortalSite.aspx?Site=Default.Demo&Page=People"), "Add")
        Dim boxes As String() = DataTests.Inputs(page)
        Click(page, "Save", DataTests.InRow(page, "Save", boxes(0)), {boxes(0) & "=60", boxes(1) & "=Red"})
        Assert.Contains("<setting name=""Age"" type=""Double"">60</setting>", File.ReadAllText(Path.Combine(m_site.Root, "Sites", "Default.Demo.pi")))
    End Sub
End Class
