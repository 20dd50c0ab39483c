Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web
Imports System.Xml
Imports Microsoft.Win32
Imports Cybetec.ShellTools

''' <summary>
''' Shared helpers that turn "pres:" resource URLs into local files and back, stream those files or
''' generated images and XML listings to a page response, answer FCK editor folder-creation and
''' upload requests, and rewrite resource links inside HTML in both directions.
''' </summary>
Public Class PortalFile
    Public Enum DispositionType
        inline = 0
        attachment = 1
    End Enum
    ''' <summary>
    ''' Names one file as a site, an area, a folder path and a file name. LocalPath, ExternalUrl and
    ''' ToString all hand the work to the Area and give Nothing (or the bare relative path) when no
    ''' area was resolved.
    ''' </summary>
    Public Class ResourceUrl
        Protected m_site As PortalSites.SiteInfo
        Protected m_path As String
        Protected m_filename As String
        Protected m_area As Area

        Public Sub New()
        End Sub

        Public Property SiteInfo() As PortalSites.SiteInfo
            Get
                Return m_site
            End Get
            Set(ByVal Value As PortalSites.SiteInfo)
                m_site = Value
            End Set
        End Property
        Public Property Path() As String
            Get
                Return m_path
            End Get
            Set(ByVal Value As String)
                m_path = Value
            End Set
        End Property
        Public Property FileName() As String
            Get
                Return m_filename
            End Get
            Set(ByVal Value As String)
                m_filename = Value
            End Set
        End Property
        ''' <summary>
        ''' The "/" is always inserted, so an empty path gives a leading slash: path "/docs" with
        ''' "a.txt" gives "/docs/a.txt", and path "" with "a.txt" gives "/a.txt".
        ''' </summary>
        Public ReadOnly Property PathFilename() As String
            Get
                Return m_path & "/" & m_filename
            End Get
        End Property
        Public Property Area() As Area
            Get
                Return m_area
            End Get
            Set(ByVal Value As Area)
                m_area = Value
            End Set
        End Property

        ''' <summary>
        ''' The test is a plain prefix check on "pres:", and Nothing yields False. No return type is
        ''' declared, so the Boolean comes back as an Object.
        ''' </summary>
        Public Shared Function IsResourceUrl(ByVal resurl As String)
            Try
                If Not resurl Is Nothing Then
                    If resurl.StartsWith("pres:") Then Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        Public Sub New(ByVal site As PortalSites.SiteInfo, ByVal textURI As String, Optional ByVal relativeURI As String = Nothing)
            If textURI <> "" Then
                Dim resUri As New Uri(textURI)
                If Not relativeURI Is Nothing Then
                    resUri = New Uri(resUri, relativeURI)
                End If
                Dim pathandfilename As String
                If resUri.Scheme = "" Then
                    pathandfilename = textURI
                ElseIf resUri.Scheme = "pres" Then
                    pathandfilename = HttpUtility.UrlDecode(resUri.AbsolutePath)
                Else
                    Throw New InvalidResourceUrlException()
                End If
                ' The URI's host selects the site. When that lookup yields Nothing, the site
                ' passed in is used instead.
                m_site = PortalSites.Sites(resUri.Host)
                If m_site Is Nothing Then m_site = site
                Dim startpos As Integer = 0
                ' The leading slash is skipped so that the first segment can be taken as the area
                ' name. For "/files/docs/a.txt", startpos is 1, the next "/" is found at 6, and so
                ' the area name is "files".
                If pathandfilename(0) = "/" Then startpos = 1
                Dim idx As Integer = pathandfilename.IndexOf("/"c, startpos)
                ' A path with only one segment, such as "/a.txt", has no further "/" (idx is -1).
                ' It keeps no area and becomes a file name with an empty path.
                If idx > startpos Then
                    ' The area segment is removed from the path even when there is no site to look
                    ' it up in. In that case m_area stays Nothing.
                    If Not m_site Is Nothing Then m_area = m_site.AvailableAreas(pathandfilename.Substring(startpos, idx - startpos))
                    pathandfilename = pathandfilename.Substring(idx)
                End If
                m_path = pathandfilename
                idx = pathandfilename.LastIndexOf("/"c)
                If idx >= 0 Then
                    m_path = pathandfilename.Substring(0, idx)
                    m_filename = pathandfilename.Substring(idx + 1)
                Else
                    m_filename = pathandfilename
                    m_path = ""
                End If
            End If
        End Sub
        Public Sub New(ByVal site As PortalSites.SiteInfo, ByVal area As Area, ByVal path As String, ByVal filename As String)
            m_area = area
            m_path = path
            m_site = site
            m_filename = filename
        End Sub
        ''' <summary>
        ''' The whole string goes into the file name with an empty path. PathFilename therefore
        ''' becomes "/" followed by the given value.
        ''' </summary>
        Public Sub New(ByVal site As PortalSites.SiteInfo, ByVal area As Area, ByVal pathandfilename As String)
            m_area = area
            m_path = String.Empty
            m_site = site
            m_filename = pathandfilename
        End Sub
        ''' <summary>
        ''' With no area, relpath comes back unchanged. Otherwise the area builds the resource URL
        ''' for this URL's site.
        ''' </summary>
        Public Function BuildResourceUrl(ByVal relpath As String) As String
            If m_area Is Nothing Then Return relpath
            Return m_area.BuildResourceUrl(SiteInfo, relpath)
        End Function

        ''' <summary>
        ''' This is the default property, so resurl(context) and resurl.LocalPath(context) are the
        ''' same call. It maps PathFilename through the area and gives Nothing when the URL has no
        ''' area.
        ''' </summary>
        Default Public ReadOnly Property LocalPath(ByVal context As PortalData.DataContext) As String
            Get
                If Not m_area Is Nothing Then Return m_area.LocalPath(PathFilename, context)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Resolves to the area's public URL in the requested format. This is Nothing when no area
        ''' was resolved, and callers then write an empty value.
        ''' </summary>
        Public ReadOnly Property ExternalUrl(ByVal context As PortalData.DataContext, ByVal format As IPortalSite.Format, Optional ByVal fullurl As Boolean = False) As String
            Get
                If Not m_area Is Nothing Then Return m_area.BuildUrl(SiteInfo, PathFilename, context, format, fullurl)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the resource form of this URL. HtmlHttpToPres writes this result back into HTML
        ''' attributes.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return BuildResourceUrl(m_path & "/" & m_filename)
        End Function

        Public Class InvalidResourceUrlException
            Inherits Exception
            Public Sub New()
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' One entry in the extension table: the extension, its icon image path, and flags for media,
    ''' image, movie and audio kinds.
    ''' </summary>
    Public Class FileType
        Public m_ext As String
        Public m_icon As String
        Public m_isMedia As Boolean
        Public m_isImage As Boolean
        Public m_isMovie As Boolean
        Public m_isAudio As Boolean
        Public Sub New(ByVal ext As String, ByVal icon As String, ByVal isMedia As Boolean, ByVal isImage As Boolean, ByVal isMovie As Boolean, ByVal isAudio As Boolean)
            m_ext = ext : m_icon = icon : m_isMedia = isMedia : m_isImage = isImage : m_isMovie = isMovie : m_isAudio = isAudio
        End Sub
    End Class

    ''' <summary>
    ''' IconPath searches this table in order. Entry 0 (".") supplies the icon for any extension
    ''' that is not listed.
    ''' </summary>
    Public Shared FileTypes As FileType() = New FileType() {New FileType(".", "FileType/FileType_NONE.gif", False, False, False, False), _
        New FileType(".txt", "FileType/FileType_TXT.gif", False, False, False, False), _
                                                            New FileType(".doc", "FileType/FileType_TXT.gif", False, False, False, False), _
                                                            New FileType(".pdf", "FileType/FileType_PDF.gif", False, False, False, False), _
                                                            New FileType(".zip", "FileType/FileType_ZIP.gif", False, False, False, False), _
                                                            New FileType(".mpg", "FileType/FileType_AVI.gif", True, False, True, False), _
                                                            New FileType(".mpeg", "FileType/FileType_AVI.gif", True, False, True, False), _
                                                            New FileType(".jpg", "FileType/FileType_IMG.gif", True, True, False, False), _
                                                            New FileType(".jpeg", "FileType/FileType_IMG.gif", True, True, False, False), _
                                                            New FileType(".gif", "FileType/FileType_IMG.gif", True, True, False, False), _
                                                            New FileType(".png", "FileType/FileType_IMG.gif", True, True, False, False), _
                                                            New FileType(".mp3", "FileType/FileType_AVI.gif", True, False, False, True), _
                                                            New FileType(".avi", "FileType/FileType_AVI.gif", True, False, True, False), _
                                                            New FileType(".htm", "FileType/FileType_HTM.gif", True, True, False, False), _
                                                            New FileType(".html", "FileType/FileType_HTM.gif", True, True, False, False), _
                                                            New FileType(".mov", "FileType/FileType_QT.gif", True, False, True, False)}
    ''' <summary>
    ''' Icon entry used for directories. Its extension is empty and is never matched against a file.
    ''' </summary>
    Public Shared DirFileType As FileType = New FileType("", "FileType/FileType_DIR.gif", False, False, False, False)

    ''' <summary>
    ''' The argument is untyped and is inspected at run time; a FileInfo or a path string is
    ''' expected. Nothing, an empty string, a DirectoryInfo, or a string ending in a separator (such
    ''' as "docs/") all yield Nothing. Any other file falls back to "application/octet-stream".
    ''' </summary>
    Public Shared Function ContentType(ByVal info) As String
        If info Is Nothing OrElse (TypeOf (info) Is String AndAlso info.Length = 0) Then Return Nothing
        Dim fileext As String = ""
        If TypeOf (info) Is System.IO.DirectoryInfo Then Return Nothing
        If TypeOf (info) Is System.IO.FileInfo Then
            fileext = CType(info, System.IO.FileInfo).Extension
        ElseIf TypeOf (info) Is String Then
            If IO.Path.GetFileName(CStr(info)) = "" And info.Length > 0 Then Return Nothing
            fileext = IO.Path.GetExtension(info)
        End If
        ' The MIME type is read from the "Content Type" value of the HKEY_CLASSES_ROOT key named
        ' after the extension, for example ".pdf". A missing key or value gives the octet-stream
        ' default, and the key is closed once it has been read.
        Dim currentKey As RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(fileext)
        If currentKey Is Nothing Then
        Else
            Dim value As String = CStr(currentKey.GetValue("Content Type", "application/octet-stream"))
            currentKey.Close()
            Return value
        End If
        Return "application/octet-stream"
    End Function
    ''' <summary>
    ''' The name is quoted when it contains a space, semicolon, comma or double quote, and inner
    ''' quotes are backslash-escaped. The enum's member name is used as the disposition word.
    ''' Example: "my file.pdf" with attachment gives: attachment; filename="my file.pdf".
    ''' </summary>
    Public Shared Function ContentDisposition(ByVal filename As String, ByVal dispositionType As DispositionType) As String
        If filename.IndexOfAny(" ;,""".ToCharArray) >= 0 Then filename = """" & filename.Replace("""", "\""") & """"
        Return dispositionType.ToString & "; " & "filename=" & filename
    End Function

    ''' <summary>
    ''' Input rules match ContentType, but empty input gives "spacer.gif" and directories give the
    ''' folder icon. Extensions are compared case-insensitively, so ".JPG" finds the ".jpg" entry.
    ''' </summary>
    Public Shared Function IconPath(ByVal info) As String
        If info Is Nothing OrElse (TypeOf (info) Is String AndAlso info.Length = 0) Then Return "spacer.gif"
        Dim fileext As String = ""
        If TypeOf (info) Is System.IO.DirectoryInfo Then Return DirFileType.m_icon
        If TypeOf (info) Is System.IO.FileInfo Then
            fileext = CType(info, System.IO.FileInfo).Extension
        ElseIf TypeOf (info) Is String Then
            If IO.Path.GetFileName(CStr(info)) = "" And info.Length > 0 Then Return DirFileType.m_icon
            fileext = IO.Path.GetExtension(info)
        End If
        For Each type As FileType In FileTypes
            If String.Compare(type.m_ext, fileext, True) = 0 Then Return type.m_icon
        Next
        Return FileTypes(0).m_icon
    End Function

    Public Shared Function ThumbPath(ByVal info) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the raw file at the area's local path without setting any headers. The Normal,
    ''' Content and Download cases below set content type and disposition before calling this. A URL
    ''' without an area throws here.
    ''' </summary>
    Public Shared Sub SendFileData(ByVal Page As Page, ByVal resurl As ResourceUrl, ByVal context As PortalData.DataContext)
        Dim pathandfilename As String = resurl.PathFilename
        Dim path As String = resurl.Area.LocalPath(pathandfilename, context)
        Page.Response.WriteFile(path)
    End Sub

    ''' <summary>
    ''' Chooses the response body by format. The response is marked private-cacheable first.
    ''' Response.End stops the page by raising ThreadAbortException, which is rethrown so that it
    ''' does not become a 403. Any other exception clears the output and answers 403 with no body.
    ''' </summary>
    Public Shared Sub SendFileData(ByVal Page As Page, ByVal resurl As ResourceUrl, ByVal context As PortalData.DataContext, ByVal resDataType As IPortalSite.Format)
        Page.Response.Cache.SetCacheability(HttpCacheability.Private)
        Try
            Dim pathandfilename As String = resurl.PathFilename
            Dim path As String = resurl.Area.LocalPath(pathandfilename, context)
            Page.Response.Clear()
            Select Case resDataType
                Case IPortalSite.Format.Thumbnail
                    ' Last-Modified comes from the source file's write time, not from the time the
                    ' thumbnail is rendered.
                    Page.Response.Cache.SetLastModified(IO.File.GetLastWriteTime(path))
                    Dim tc As ThumbnailCreator = New ThumbnailCreator
                    ' The thumbnail is rendered at 100x100, encoded as PNG into memory, and then
                    ' written as bytes. The bitmap is disposed before the write.
                    tc.DesiredSize = New System.Drawing.Size(100, 100)
                    Page.Response.ContentType = "image/png"
                    Dim bmp As Bitmap = tc.GetThumbNail(path)
                    Dim ms As New MemoryStream
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    bmp.Dispose()
                    Page.Response.BinaryWrite(ms.ToArray)
                Case IPortalSite.Format.Icon16, IPortalSite.Format.Icon32, IPortalSite.Format.Icon48, IPortalSite.Format.Icon64
                    Page.Response.Cache.SetLastModified(IO.File.GetLastWriteTime(path))
                    Dim tc As ThumbnailCreator = New ThumbnailCreator
                    ' Every icon size starts from the same 100x100 thumbnail. PortalImage.GetIcon
                    ' then produces the 16, 32, 48 or 64 pixel icon bytes.
                    tc.DesiredSize = New System.Drawing.Size(100, 100)
                    Page.Response.ContentType = "image/x-icon"
                    Dim bmp As Bitmap = tc.GetThumbNail(path)
                    Dim ms As New MemoryStream
                    Dim buf() As Byte = Nothing
                    ' The outer Case admits only these four formats, so one of these branches
                    ' always fills buf.
                    Select Case resDataType
                        Case IPortalSite.Format.Icon16
                            buf = PortalImage.GetIcon(bmp, 16)
                        Case IPortalSite.Format.Icon32
                            buf = PortalImage.GetIcon(bmp, 32)
                        Case IPortalSite.Format.Icon48
                            buf = PortalImage.GetIcon(bmp, 48)
                        Case IPortalSite.Format.Icon64
                            buf = PortalImage.GetIcon(bmp, 64)
                    End Select
                    bmp.Dispose()
                    Page.Response.BinaryWrite(buf)
                ' Normal and Content display in the browser (inline), while Download asks for a
                ' save (attachment). Both headers are set before the file body is written by the
                ' simple overload.
                Case IPortalSite.Format.Normal, IPortalSite.Format.Content
                    Page.Response.ContentType = ContentType(resurl.FileName)
                    Page.Response.AddHeader("Content-Disposition", ContentDisposition(resurl.FileName, DispositionType.inline))
                    SendFileData(Page, resurl, context)
                Case IPortalSite.Format.Download
                    Page.Response.ContentType = ContentType(resurl.FileName)
                    Page.Response.AddHeader("Content-Disposition", ContentDisposition(resurl.FileName, DispositionType.attachment))
                    SendFileData(Page, resurl, context)
                ' Sets only Last-Modified and the XML content type on the response. No body is
                ' written.
                Case IPortalSite.Format.FileInfo
                    SendFileInfo(Page.Response, path)
                ' Builds the FCK editor's GetFoldersAndFiles reply: a Connector root carrying the
                ' "Type" request parameter, a CurrentFolder element with the folder path and its
                ' Content URL, then the Folders and Files lists.
                Case IPortalSite.Format.FCKConnectorFiles
                    Dim xmlDoc As New XmlDocument()
                    xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                    Dim Root As XmlElement = xmlDoc.CreateElement("Connector")
                    Root.SetAttribute("command", "GetFoldersAndFiles")
                    Root.SetAttribute("resourceType", Page.Request.Params("Type"))
                    xmlDoc.AppendChild(Root)
                    Dim CurrentFolderNode As XmlElement = xmlDoc.CreateElement("CurrentFolder")
                    CurrentFolderNode.SetAttribute("path", resurl.Path)
                    CurrentFolderNode.SetAttribute("url", resurl.ExternalUrl(context, IPortalSite.Format.Content, False))
                    Root.AppendChild(CurrentFolderNode)
                    SendFilesInfo(Root, path, True, True, True)
                    Page.Response.ContentType = "text/xml"
                    Page.Response.Write(xmlDoc.OuterXml)
                ' Same reply as above for GetFolders, with file listing turned off.
                Case IPortalSite.Format.FCKConnectorFolders
                    Dim xmlDoc As New XmlDocument()
                    xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                    Dim Root As XmlElement = xmlDoc.CreateElement("Connector")
                    Root.SetAttribute("command", "GetFolders")
                    Root.SetAttribute("resourceType", Page.Request.Params("Type"))
                    xmlDoc.AppendChild(Root)
                    Dim CurrentFolderNode As XmlElement = xmlDoc.CreateElement("CurrentFolder")
                    CurrentFolderNode.SetAttribute("path", resurl.Path)
                    CurrentFolderNode.SetAttribute("url", resurl.ExternalUrl(context, IPortalSite.Format.Content, False))
                    Root.AppendChild(CurrentFolderNode)
                    SendFilesInfo(Root, path, False, True, True)
                    Page.Response.ContentType = "text/xml"
                    Page.Response.Write(xmlDoc.OuterXml)
            End Select
            ' Response.End raises the ThreadAbortException handled below, so nothing after this
            ' line in the Try runs.
            Page.Response.Flush()
            Page.Response.End()
        Catch ex As Threading.ThreadAbortException
            ' Response.End's abort ends the page; Mono does not always raise it again after this block
            Throw
        Catch ex As Exception
            ' This covers any failure other than the abort, such as a URL without an area or an
            ' image that cannot be thumbnailed. The client sees only a 403.
            Page.Response.Clear()
            Page.Response.StatusCode = 403
            Page.Response.End()
        End Try
    End Sub

    Public Shared Sub SendFileInfo(ByVal response As HttpResponse, ByVal localfilename As String)
        response.Cache.SetLastModified(IO.File.GetLastWriteTime(localfilename))
        response.ContentType = "text/xml"
    End Sub

    ''' <summary>
    ''' Appends a Folders element holding one Folder per subdirectory (name only), then a Files
    ''' element holding one File per file with its name and its size in bytes. On an exception,
    ''' elements already appended stay in place and an Error element with number 1 and the exception
    ''' message is added after them.
    ''' </summary>
    Public Shared Sub SendFilesInfo(ByVal node As XmlElement, ByVal localpathname As String, ByVal includeFiles As Boolean, ByVal includeDirs As Boolean, ByVal fckConnector As Boolean)
        Dim items As String()
        Try
            If includeDirs Then
                Dim dirnode As XmlElement = node.OwnerDocument.CreateElement("Folders")
                node.AppendChild(dirnode)
                items = Directory.GetDirectories(localpathname)
                Dim item As String
                For Each item In items
                    ' FileInfo is used on a directory path only to get its last segment as the
                    ' Name.
                    Dim info As New FileInfo(item)
                    Dim path As XmlElement = node.OwnerDocument.CreateElement("Folder")
                    path.SetAttribute("name", info.Name)
                    dirnode.AppendChild(path)
                Next
            End If
            If includeFiles Then
                Dim filesnode As XmlElement = node.OwnerDocument.CreateElement("Files")
                node.AppendChild(filesnode)
                items = Directory.GetFiles(localpathname)
                Dim item As String
                For Each item In items
                    Dim info As New FileInfo(item)
                    Dim path As XmlElement = node.OwnerDocument.CreateElement("File")
                    path.SetAttribute("name", info.Name)
                    path.SetAttribute("size", info.Length.ToString)
                    filesnode.AppendChild(path)
                Next
            End If
        Catch ex As Exception
            Dim errnode As XmlElement = node.OwnerDocument.CreateElement("Error")
            node.AppendChild(errnode)
            errnode.SetAttribute("number", "1")
            errnode.SetAttribute("text", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Creates the named subfolder under the URL's local folder and answers with a single FCK-style
    ''' Error element. The codes are 0 for success, 102 for a bad name or an existing folder, 101
    ''' for an I/O error, 103 for a security error and 110 for anything else.
    ''' </summary>
    Public Shared Sub CreateFolder(ByVal resurl As ResourceUrl, ByVal newFolderName As String, ByVal context As PortalData.DataContext)
        Dim iErrorNumber As String = "0"
        Dim sErrorMsg As String = ""
        Dim OriginalErrorNumber As Integer = 0
        Dim OriginalErrorDescription As String = String.Empty

        ' Invalid file-name characters include the path separators, so the name must be a single
        ' segment. The literal ".." is rejected separately.
        If newFolderName <> "" AndAlso newFolderName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 AndAlso newFolderName <> ".." Then
            Dim localpath As String = resurl.LocalPath(context)
            Dim newFolderPath As String = Path.Combine(localpath, newFolderName)
            If Directory.Exists(newFolderPath) Then
                iErrorNumber = "102"
            Else
                ' The inner handler records the exception message and rethrows it so that the
                ' outer handlers can map its type to a code. PathTooLongException derives from
                ' IOException, so it must be caught first to get 102 instead of 101.
                Try
                    Try
                        Directory.CreateDirectory(newFolderPath)
                    Catch ex As Exception
                        OriginalErrorDescription = ex.Message
                        Throw ex
                    End Try
                Catch ex As ArgumentException
                    iErrorNumber = "102"
                Catch ex As IO.PathTooLongException
                    iErrorNumber = "102"
                Catch ex As IO.IOException
                    iErrorNumber = "101"
                Catch ex As System.Security.SecurityException
                    iErrorNumber = "103"
                Catch ex As Exception
                    iErrorNumber = "110"
                End Try
            End If

        Else
            iErrorNumber = "102"
        End If

        ' Current is HttpContext.Current, reached through the Imports of System.Web.HttpContext.
        ' The description is attribute-encoded because it is placed inside a quoted XML attribute.
        Current.Response.Clear()
        Current.Response.Write("<Error number=""" & iErrorNumber & _
                                """ originalNumber=""" & OriginalErrorNumber & _
                                """ originalDescription=""" & HttpUtility.HtmlAttributeEncode(OriginalErrorDescription) & """ />")
        Current.Response.End()
    End Sub

    ''' <summary>True for a file name whose extension the web server runs as code, such as .aspx.</summary>
    Public Shared Function IsServerScript(ByVal filename As String) As Boolean
        ' Trailing dots and spaces are trimmed before the extension is taken, and the extension is
        ' lowercased. This means "page.ASPX. " still matches ".aspx".
        Return Array.IndexOf(New String() {".aspx", ".asp", ".ashx", ".asmx", ".asax", ".ascx", ".axd", ".svc", ".config", ".cshtml", ".vbhtml", ".shtml", ".shtm", ".stm", ".cer", ".asa", ".php"}, Path.GetExtension(filename.TrimEnd("."c, " "c)).ToLowerInvariant()) >= 0
    End Function

    ''' <summary>
    ''' Saves the posted "NewFile" into the URL's local folder and replies with a script that calls
    ''' the parent frame's OnUploadCompleted with a code and the final file name. The codes are 0
    ''' for saved, 201 for saved under a new name, 202 for no file or a server-script name, and the
    ''' same I/O codes as CreateFolder.
    ''' </summary>
    Public Shared Sub FCKUpload(ByVal resurl As ResourceUrl, ByVal context As PortalData.DataContext)
        Dim oFile As HttpPostedFile = Current.Request.Files("NewFile")
        Dim sErrorNumber As String = "0"
        Dim sFileName As String = ""
        If Not oFile Is Nothing Then
            Dim localpath As String = resurl.LocalPath(context)
            ' Only the file-name part of the client-supplied name is kept, so any client directory
            ' path is dropped.
            sFileName = System.IO.Path.GetFileName(oFile.FileName)
            Dim dups As Integer = 0
            ' Each pass either stops on a script name, saves the file, or tries the next numbered
            ' name. Example: if "a.pdf" and "a(1).pdf" exist, the third pass saves "a(2).pdf" with
            ' code 201.
            Do
                Dim newfullpath As String = System.IO.Path.Combine(localpath, sFileName)
                If IsServerScript(sFileName) Then
                    sErrorNumber = "202"
                    Exit Do
                ElseIf System.IO.File.Exists(newfullpath) Then
                    dups += 1
                    ' The numbered name is rebuilt from the original upload name each time, so
                    ' suffixes never stack as "a(1)(2)". A later save error overwrites the 201.
                    sFileName = Path.GetFileNameWithoutExtension(oFile.FileName) & "(" & dups & ")" & Path.GetExtension(oFile.FileName)
                    sErrorNumber = "201"
                Else
                    Try
                        oFile.SaveAs(newfullpath)
                    Catch ex As ArgumentException
                        sErrorNumber = "102"
                    Catch ex As IO.PathTooLongException
                        sErrorNumber = "102"
                    Catch ex As IO.IOException
                        sErrorNumber = "101"
                    Catch ex As System.Security.SecurityException
                        sErrorNumber = "103"
                    Catch ex As Exception
                        sErrorNumber = "110"
                    End Try
                    Exit Do
                End If
            Loop
        Else
            ' A request without a "NewFile" part gets the same 202 code as a rejected script name.
            sErrorNumber = "202"
        End If
        Current.Response.Clear()
        Current.Response.Write("<script type=""text/javascript"">")
        Current.Response.Write("window.parent.frames['frmUpload'].OnUploadCompleted(" & _
            sErrorNumber & ",'" & sFileName.Replace("\", "\\").Replace("'", "\'") & "') ;")
        Current.Response.Write("</script>")
        Current.Response.End()
    End Sub

    Shared Function HtmlPresToHttp(ByVal html As String, ByVal context As PortalData.DataContext, Optional ByVal fullUrl As Boolean = False) As String
        If html Is Nothing OrElse html = String.Empty Then Return html
        Try
            Static presregex As Regex = New Regex("\""(?<1>pres://[^/]*/[^/]*/[^""]*)\""", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            Dim res As StringBuilder = Nothing
            Dim i As Integer = 0
            Dim m As Match
            For Each m In presregex.Matches(html)
                If res Is Nothing Then res = New StringBuilder
                res.Append(html.Substring(i, m.Index - i))
                ' The current site is the fallback when the link's host names no known site. If
                ' the URL resolves to no area, ExternalUrl is Nothing and the link becomes an
                ' empty quoted string.
                Dim url As New ResourceUrl(context.Site.SiteInfo, m.Groups(1).Value)
                res.Append(""""c)
                res.Append(url.ExternalUrl(context, IPortalSite.Format.Normal, fullUrl))
                res.Append(""""c)
                i = m.Index + m.Length
            Next
            If res Is Nothing Then Return html
            res.Append(html.Substring(i, html.Length - i))
            Return res.ToString
        Catch ex As Exception
        End Try
        Return html
    End Function
    ''' <summary>
    ''' Finds src="..." and href="..." values and replaces those that Area.ExternalUrlToPres
    ''' recognises with their resource form. Unrecognised values are copied back unchanged.
    ''' Whitespace is allowed only before the "=", so href= "x" is left as it is.
    ''' </summary>
    Shared Function HtmlHttpToPres(ByVal html As String, ByVal context As PortalData.DataContext) As String
        If html Is Nothing OrElse html = String.Empty Then Return html
        Try
            Static httpregex As Regex = New Regex("(?<1>(src|href)\s*=\"")(?<2>[^""]*)\""", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
            Dim res As StringBuilder = Nothing
            Dim i As Integer = 0
            Dim m As Match
            For Each m In httpregex.Matches(html)
                If res Is Nothing Then res = New StringBuilder
                res.Append(html.Substring(i, m.Index - i))
                Dim url As ResourceUrl = Area.ExternalUrlToPres(context, m.Groups(2).Value)
                ' Group 1 keeps the attribute name, the original spacing and the opening quote, so
                ' only the value between the quotes changes.
                res.Append(m.Groups(1).Value)
                If Not url Is Nothing Then
                    res.Append(url.ToString)
                Else
                    res.Append(m.Groups(2).Value)
                End If
                res.Append(""""c)
                i = m.Index + m.Length
            Next
            If res Is Nothing Then Return html
            res.Append(html.Substring(i, html.Length - i))
            Return res.ToString
        Catch ex As Exception
        End Try
        Return html
    End Function
    ''' <summary>
    ''' "~/x" and root-relative "/x" are mapped through Server.MapPath. Values starting with "//" or
    ''' with the application's physical root are left as they are, as is any other absolute path
    ''' such as "C:\data\x". With createPath set, the parent directory is created when it is
    ''' missing.
    ''' </summary>
    Public Shared Function ResolveFilename(ByVal fname As String, ByVal createPath As Boolean) As String
        If fname <> "" Then
            ' A physical path under the web root (which on Linux starts with "/" too) is mapped already.
            If fname.StartsWith("~/") OrElse (fname.StartsWith("/") AndAlso Not fname.StartsWith("//") AndAlso Not fname.StartsWith(HttpRuntime.AppDomainAppPath)) Then
                fname = HttpContext.Current.Server.MapPath(fname)
            End If
        End If
        If (createPath) Then
            Dim dirPath As String = Path.GetDirectoryName(fname)
            If dirPath <> "" AndAlso Not Directory.Exists(dirPath) Then Directory.CreateDirectory(dirPath)
        End If
        Return fname
    End Function
End Class
