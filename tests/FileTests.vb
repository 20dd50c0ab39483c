Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' The demo site's file area "Files" (~/Files/: readme.txt, picture.png, docs/notes.txt) and the
' Default domain's area "Shared" (~/Shared/shared.txt), served by PortalSite.aspx, its FCKeditor connector
' and ServerFileList.aspx.

Public Class FileSite
    Inherits SiteServer
    ''' <summary>
    ''' Runs the demo web root on port 8193 as the fixture of FileAreaTests; a type and port of its
    ''' own keep this server apart from FileListSite's.
    ''' </summary>
    Public Sub New()
        MyBase.New(8193, Nothing)
    End Sub
End Class

Public Class FileListSite
    Inherits SiteServer
    ''' <summary>
    ''' Same kind of server on port 8194, so ServerFileListTests get their own instance rather than
    ''' FileAreaTests' one.
    ''' </summary>
    Public Sub New()
        MyBase.New(8194, Nothing)
    End Sub
End Class

''' <summary>
''' xUnit makes one FileSite for all tests of this class, so folders and files a test creates (made,
''' made/up.txt, docs/notes(1).txt) stay on disk for the other tests.
''' </summary>
Public Class FileAreaTests
    Implements IClassFixture(Of FileSite)

    Private Const Area As String = "PortalSite.aspx/Default.Demo/Files/"
    ''' <summary>
    ''' Ends in "&amp;" so each test only appends Command and CurrentFolder; FileArea picks the
    ''' Files area.
    ''' </summary>
    Private Const Connector As String = "PortalSite.aspx/Default.Demo/$FCKeditorConnector?Type=File&FileArea=Files&"
    Private ReadOnly m_site As FileSite

    Public Sub New(ByVal site As FileSite)
        m_site = site
    End Sub

    ' J5: the file inline and as attachment (the registry has no MIME types under Mono: octet-stream), a
    ' 100x100 PNG thumbnail, a 16x16 icon, the file info; a missing file and a thumbnail of a text are refused.
    <Fact>
    Public Sub J5_FileAreaServesFileAttachmentThumbnailIconAndInfo()
        Dim file As SiteServer.Answer = m_site.Fetch(Area & "readme.txt")
        Assert.Equal("Files of the demo site." & vbLf, file.Text)
        Assert.Equal("application/octet-stream", file.ContentType)
        Assert.Equal("inline; filename=readme.txt", file.Headers("Content-Disposition"))
        ' A file in a subfolder is reached by its path relative to the area, and format=Download
        ' turns the disposition into attachment.
        Dim download As SiteServer.Answer = m_site.Fetch(Area & "docs/notes.txt?format=Download")
        Assert.StartsWith("Notes in a folder", download.Text)
        Assert.Equal("attachment; filename=notes.txt", download.Headers("Content-Disposition"))

        Dim thumb As SiteServer.Answer = m_site.Fetch(Area & "picture.png?format=Thumbnail")
        Assert.Equal("image/png", thumb.ContentType)
        ' In a PNG the IHDR width and height are big-endian four-byte integers at offsets 16 and
        ' 20; only the low two bytes of each are combined, which is enough for 100.
        Assert.Equal(100, thumb.Bytes(18) * 256 + thumb.Bytes(19))
        Assert.Equal(100, thumb.Bytes(22) * 256 + thumb.Bytes(23))
        Dim icon As SiteServer.Answer = m_site.Fetch(Area & "picture.png?format=Icon16")
        Assert.Equal("image/x-icon", icon.ContentType)
        ' Only the first eight bytes of the icon are compared; the image data after them is not
        ' checked.
        Assert.Equal(New Byte() {0, 0, 1, 0, 1, 0, 16, 16}, icon.Bytes.Take(8).ToArray())
        Dim info As SiteServer.Answer = m_site.Fetch(Area & "readme.txt?format=FileInfo")
        Assert.Equal("text/xml", info.ContentType)
        Assert.NotNull(info.Headers("Last-Modified"))

        ' Both refusals answer 403, so a missing file and a format that does not apply to the file
        ' look the same to the caller.
        Assert.Equal(403, m_site.Fetch(Area & "nosuch.txt").Status)
        Assert.Equal(403, m_site.Fetch(Area & "readme.txt?format=Thumbnail").Status)
    End Sub

    ' J6: the folder lists as XML, a new folder, an upload; an unknown command gets 401.
    <Fact>
    Public Sub J6_FckConnectorListsCreatesFolderAndStoresUpload()
        Dim folders As String = m_site.Fetch(Connector & "Command=GetFolders&CurrentFolder=/").Text
        ' GetFolders lists subfolders only, so readme.txt is absent and docs is the one folder at
        ' the root.
        Assert.Contains("<Connector command=""GetFolders"" resourceType=""File""><CurrentFolder path=""/""", folders)
        Assert.Contains("<Folders><Folder name=""docs"" /></Folders></Connector>", folders)
        Dim files As String = m_site.Fetch(Connector & "Command=GetFoldersAndFiles&CurrentFolder=/docs/").Text
        ' GetFoldersAndFiles adds the Files element; docs has no subfolders, hence the empty
        ' Folders.
        Assert.Contains("<Folders /><Files><File name=""notes.txt"" size=""48"" /></Files>", files)

        ' Error number 0 with empty original fields is the connector's success answer to
        ' CreateFolder.
        Assert.Equal("<Error number=""0"" originalNumber=""0"" originalDescription="""" />", m_site.Fetch(Connector & "Command=CreateFolder&CurrentFolder=/&NewFolderName=made").Text)
        ' m_site.Root is the server's web root on disk, so the new folder is checked in the file
        ' system, not through another request.
        Assert.True(Directory.Exists(Path.Combine(m_site.Root, "Files", "made")))

        ' Tuple items are the form field, the uploaded file's name and its content, as the
        ' read-back below confirms.
        Dim upload As New Tuple(Of String, String, String)("NewFile", "up.txt", "uploaded")
        Dim answer As String = m_site.Fetch(Connector & "Command=FileUpload&CurrentFolder=/made/", New Dictionary(Of String, String), False, upload).Text
        ' The upload answer is a script for the editor's upload frame that passes result code 0
        ' and the stored name.
        Assert.Contains("window.parent.frames['frmUpload'].OnUploadCompleted(0,'up.txt') ;", answer)
        Assert.Equal("uploaded", File.ReadAllText(Path.Combine(m_site.Root, "Files", "made", "up.txt")))

        ' An unknown command gets HTTP status 401 rather than an XML error.
        Assert.Equal(401, m_site.Fetch(Connector & "Command=Nosuch&CurrentFolder=/").Status)
    End Sub

    ' The connector's error answers: an existing folder (102), a second upload of a name (201, stored as
    ' name(1)), a post without a file or of a page the server would run (202); a folder outside the area,
    ' also by steps up after a "." step, is refused (403).
    <Fact>
    Public Sub FckConnectorReportsClashesAndRefusesFoldersOutsideTheArea()
        Dim create As String = Connector & "Command=CreateFolder&CurrentFolder=/&NewFolderName=docs"
        ' docs exists already, so CreateFolder reports 102 instead of 0.
        Assert.Contains("<Error number=""102""", m_site.Fetch(create).Text)
        Dim upload As String = Connector & "Command=FileUpload&CurrentFolder=/docs/"
        ' docs/notes.txt is already there, so the upload is kept under a numbered name and
        ' reported with 201.
        Dim twice As String = m_site.Fetch(upload, New Dictionary(Of String, String), False, New Tuple(Of String, String, String)("NewFile", "notes.txt", "again")).Text
        Assert.Contains("OnUploadCompleted(201,'notes(1).txt')", twice)
        Assert.Equal("again", File.ReadAllText(Path.Combine(m_site.Root, "Files", "docs", "notes(1).txt")))
        ' A form field without a file part gets 202 with an empty name.
        Assert.Contains("OnUploadCompleted(202,'')", m_site.Fetch(upload, New Dictionary(Of String, String) From {{"x", "1"}}).Text)
        Dim page As String = m_site.Fetch(upload, New Dictionary(Of String, String), False, New Tuple(Of String, String, String)("NewFile", "page.aspx", "<%@ Page %>")).Text
        Assert.Contains("OnUploadCompleted(202,'page.aspx')", page)
        Assert.False(File.Exists(Path.Combine(m_site.Root, "Files", "docs", "page.aspx")))

        Assert.Equal(403, m_site.Fetch(Connector & "Command=GetFoldersAndFiles&CurrentFolder=/../").Status)
        ' The "." step must not hide the climb: /docs/./../../ resolves above the area root and is
        ' refused like /../.
        Assert.Equal(403, m_site.Fetch(Connector & "Command=GetFoldersAndFiles&CurrentFolder=/docs/./../../").Status)
    End Sub
End Class

Public Class ServerFileListTests
    Implements IClassFixture(Of FileListSite)

    Private Const List As String = "ServerFileList.aspx?Site=Default.Demo"
    Private Const Grid As String = "ServerFileListCtrl$Scroller$FileDataGrid$"
    Private ReadOnly m_site As FileListSite

    Public Sub New(ByVal site As FileListSite)
        m_site = site
    End Sub

    Private Function Post(ByVal page As SiteServer.Answer, ByVal ParamArray fields As String()) As SiteServer.Answer
        ' Posts the form state of the given answer back to the list with extra "name=value"
        ' fields; Nothing is the upload slot, filled only for the upload step of J26.
        Return m_site.PostBackTo(List, page, False, Nothing, fields)
    End Function

    ''' <summary>A click on the image button, with the other fields.</summary>
    Private Function Press(ByVal page As SiteServer.Answer, ByVal button As String, ByVal ParamArray fields As String()) As SiteServer.Answer
        ' ASP.NET recognizes an image button click by its name.x and name.y fields, so both are
        ' added with any coordinate.
        Return Post(page, fields.Concat({"ServerFileListCtrl$" & button & ".x=1", "ServerFileListCtrl$" & button & ".y=1"}).ToArray())
    End Function

    Private Shared Function Names(ByVal page As SiteServer.Answer) As String()
        ' Takes the link text of each anchor whose id ends in _Action_ and a number, e.g.
        ' «_Action_3" href="...">docs</a>» gives "docs".
        Return (From m As Match In Regex.Matches(page.Text, "_Action_\d+"" href=""[^""]*"">([^<]*)</a>") Select m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The grid row (its naming container) that shows the name.</summary>
    Private Shared Function Row(ByVal page As SiteServer.Answer, ByVal name As String) As String
        ' Matches the row's postback link, whose quotes are HTML-encoded as &#39;, e.g.
        ' FileDataGrid$ctl05 gives "ServerFileListCtrl$Scroller$FileDataGrid$ctl05"; for a name
        ' not shown the result is Grid alone.
        Return Grid & Regex.Match(page.Text, "FileDataGrid\$(ctl\d+)\$Action&#39;,&#39;&#39;\)"">" & Regex.Escape(name) & "<").Groups(1).Value
    End Function

    Private Shared Function Status(ByVal page As SiteServer.Answer) As String
        ' Allows one <b>...</b> inside the status span, as in the error texts of the rename test.
        Return Regex.Match(page.Text, "_StatusText"">([^<]*(<b>[^<]*</b>[^<]*)?)</span>").Groups(1).Value
    End Function

    ''' <summary>A click selects the file, a second click opens its name for editing, the tick saves it.</summary>
    Private Function Rename(ByVal page As SiteServer.Answer, ByVal name As String, ByVal newName As String) As SiteServer.Answer
        Dim r As String = Row(page, name)
        page = Post(Post(page, "__EVENTTARGET=" & r & "$Action"), "__EVENTTARGET=" & r & "$Action")
        ' Press adds "ServerFileListCtrl$" again, so it is cut from the row name; ctl05 gives the
        ' field "ServerFileListCtrl$Scroller$FileDataGrid$ctl05$SaveButton.x".
        Return Press(page, r.Substring("ServerFileListCtrl$".Length) & "$SaveButton", r & "$RenameText=" & newName)
    End Function

    ' J26 (the list alone): choose an area, open a folder and go up, create a folder, rename, copy and
    ' paste (again onto the copy: an error), delete, upload.
    <Fact>
    Public Sub J26_ServerFileListManagesTheAreaFiles()
        Dim files As String = Path.Combine(m_site.Root, "Files")
        Dim page As SiteServer.Answer = m_site.Fetch(List)
        Assert.Contains("docs", Names(page))
        ' A drop-down change is posted with the list as __EVENTTARGET and the area's display name
        ' as its value.
        page = Post(page, "__EVENTTARGET=ServerFileListCtrl$AreasDropDownList", "ServerFileListCtrl$AreasDropDownList=Shared Files")
        Assert.Equal({"shared.txt"}, Names(page))
        page = Post(page, "__EVENTTARGET=ServerFileListCtrl$AreasDropDownList", "ServerFileListCtrl$AreasDropDownList=Demo Files")
        page = Post(page, "__EVENTTARGET=" & Row(page, "docs") & "$Action")
        Assert.Contains("notes.txt", Names(page))
        ' The hidden current-folder field now holds /docs, which FolderUpButton leaves again.
        Assert.Contains("value=""/docs""", page.Text)
        page = Press(page, "FolderUpButton")
        Assert.Contains("docs", Names(page))

        page = Post(Press(page, "NewFolderButton"), "ServerFileListCtrl$SetNameTextBox=made", "ServerFileListCtrl$SetNameButton=Create")
        Assert.Equal("Folder 'made' created.", Status(page))
        Assert.True(Directory.Exists(Path.Combine(files, "made")))

        page = Rename(page, "readme.txt", "renamed.txt")
        Assert.Equal("Object renamed to 'renamed.txt'.", Status(page))
        Assert.True(File.Exists(Path.Combine(files, "renamed.txt")))

        ' Ticking a row's Select box picks the object for Copy; the paste happens after opening
        ' made.
        page = Press(page, "CopyButton", Row(page, "renamed.txt") & "$Select=on")
        page = Press(Post(page, "__EVENTTARGET=" & Row(page, "made") & "$Action"), "PasteButton")
        Assert.Equal("1 objects pasted.", Status(page))
        Assert.True(File.Exists(Path.Combine(files, "made", "renamed.txt")))
        ' The same paste again clashes with made/renamed.txt and reports 0 objects pasted.
        page = Press(page, "PasteButton")
        Assert.StartsWith("Error (0 objects pasted): ", Status(page))
        ' The list is still in made, so this deletes the copy there while the original in Files
        ' stays.
        page = Press(page, "DeleteButton", Row(page, "renamed.txt") & "$Select=on")
        Assert.Equal("1 objects deleted.", Status(page))
        Assert.False(File.Exists(Path.Combine(files, "made", "renamed.txt")))
        Assert.True(File.Exists(Path.Combine(files, "renamed.txt")))

        page = Post(page, "__EVENTTARGET=ServerFileListCtrl$UploadButton")
        page = m_site.PostBackTo(List, page, False, New Tuple(Of String, String, String)("ServerFileListCtrl$UploadFile", "up.txt", "uploaded"), "ServerFileListCtrl$BeginUploadButton=Upload")
        ' made now holds only up.txt, because the pasted copy was deleted.
        Assert.Equal({"up.txt"}, Names(page))
        Assert.Equal("uploaded", File.ReadAllText(Path.Combine(files, "made", "up.txt")))
    End Sub

    ' A new name that would leave the folder, or that the server would run, is refused; the file stays.
    <Fact>
    Public Sub RenameOutOfTheFolderIsRefused()
        ' Each Rename starts from a freshly fetched list, so the earlier error does not carry
        ' over.
        Dim page As SiteServer.Answer = Rename(m_site.Fetch(List), "picture.png", "../picture.png")
        Assert.Equal("<b>Error:</b> Permission to rename the file 'picture.png' was denied.", Status(page))
        page = Rename(m_site.Fetch(List), "picture.png", "picture.aspx")
        Assert.Equal("<b>Error:</b> Permission to rename the file 'picture.png' was denied.", Status(page))
        Assert.True(File.Exists(Path.Combine(m_site.Root, "Files", "picture.png")))
        ' The "../" name must not have moved the file up into the web root.
        Assert.False(File.Exists(Path.Combine(m_site.Root, "picture.png")))
    End Sub
End Class
