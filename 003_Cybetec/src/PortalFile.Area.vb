Imports System.Data.OleDb
Imports System.Data
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions

Partial Public Class PortalFile
    ''' <summary>
    ''' An area ties a name to a directory on disk and to the URLs that serve its files. Path and
    ''' ExternalUrlBase may hold "{selector}" placeholders, which are filled from the data context
    ''' for each comma-separated name in Selectors; LocalPath, the listing and the copy methods all
    ''' build on the resolved path. BuildUrl and BuildResourceUrl turn a path inside the area into a
    ''' URL, and ParseUrl and ExternalUrlToPres go the other way by trying each URL form in turn.
    ''' The settings carry XmlAttribute, so an area serializes with its settings as attributes.
    ''' </summary>
    Public Class Area
        Dim m_name As String
        Dim m_title As String
        Dim m_selectors As String
        Dim m_basePath As String
        Dim m_externalUrlBase As String
        Dim m_internal As Boolean = False
        Dim m_directAccess As Boolean = False
        Protected m_updatePlan As PortalSites.UpdatePlan

        ''' <summary>
        ''' The area appears in lists and text under its Name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        <XmlAttribute()> Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal Value As String)
                m_name = Value
            End Set
        End Property

        <XmlAttribute()> Public Property Title() As String
            Get
                Return m_title
            End Get
            Set(ByVal Value As String)
                m_title = Value
            End Set
        End Property

        <XmlAttribute()> Public Property Selectors() As String
            Get
                Return m_selectors
            End Get
            Set(ByVal Value As String)
                m_selectors = Value
            End Set
        End Property

        <XmlAttribute()> Public Property Path() As String
            Get
                Return m_basePath
            End Get
            Set(ByVal Value As String)
                m_basePath = Value
            End Set
        End Property

        <XmlAttribute()> Public Property ExternalUrlBase() As String
            Get
                Return m_externalUrlBase
            End Get
            Set(ByVal Value As String)
                m_externalUrlBase = Value
            End Set
        End Property

        ''' <summary>
        ''' This is typed String over a Boolean field, so the getter yields "True" or "False". The
        ''' setter takes only text that Visual Basic converts to Boolean, such as "True", "false" or
        ''' a number; any other text raises InvalidCastException.
        ''' </summary>
        <XmlAttribute()> Public Property Internal() As String
            Get
                Return m_internal
            End Get
            Set(ByVal Value As String)
                m_internal = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored and converted like Internal; BuildUrl and ParseUrl read it as a Boolean.
        ''' </summary>
        <XmlAttribute()> Public Property DirectAccess() As String
            Get
                Return m_directAccess
            End Get
            Set(ByVal Value As String)
                m_directAccess = Value
            End Set
        End Property

        Public Property UpdatePlan As PortalSites.UpdatePlan
            Get
                Return m_updatePlan
            End Get
            Set(ByVal Value As PortalSites.UpdatePlan)
                m_updatePlan = Value
            End Set
        End Property


        <XmlIgnore()> Default Public ReadOnly Property BaseResourceUrl(ByVal SiteInfo As PortalSites.SiteInfo) As String
            Get
                Return "pres://" & SiteInfo.QualifiedName(Nothing) & "/" & Name
            End Get
        End Property

        ''' <summary>
        ''' Each selector is evaluated in the context, and its value replaces "{selector}" in Path.
        ''' For Path "~/files/{UserId}" with Selectors "UserId" and a value of "42", the result is
        ''' "~/files/42", which is then mapped to disk. A selector with no value throws
        ''' InvalidPathException instead of leaving the placeholder in place.
        ''' </summary>
        Public Function ResolvedPath(ByVal context As PortalData.DataContext) As String
            Dim res As String = Path
            If m_selectors <> "" Then
                Dim selector As String
                For Each selector In m_selectors.Split(","c)
                    Dim value As String = Nothing
                    If context.Eval(selector, value, Nothing, Nothing) Then
                        res = res.Replace("{" & selector & "}", value)
                    Else
                        Throw New InvalidPathException("Path resolution is based on a missing value.")
                    End If
                Next
            End If
            ' App-relative ("~/") and root-relative ("/") paths are mapped to disk through the
            ' current request's Server.MapPath. Paths starting "//" and paths that are already
            ' absolute, such as "C:\data", are returned as they stand.
            If res.StartsWith("~/") OrElse (res.StartsWith("/") AndAlso Not res.StartsWith("//")) Then
                res = HttpContext.Current.Server.MapPath(res)
            End If
            Return res
        End Function

        ''' <summary>
        ''' The directory is created through LocalPath, so it gets the same containment check that
        ''' every other file access gets.
        ''' </summary>
        Public Function EnsurePathValid(ByVal relpath As String, ByVal context As PortalData.DataContext) As Boolean
            Dim dirPath As String = LocalPath(relpath, context)
            If (Not Directory.Exists(dirPath)) Then Directory.CreateDirectory(dirPath)
        End Function

        ''' <summary>
        ''' The trailing "/" makes the base a directory URI, so MakeRelativeUri returns the part
        ''' below it: for a base of "C:\data\area" and a file "C:\data\area\img\a.png" the result is
        ''' "img/a.png", with forward slashes.
        ''' </summary>
        Public Function RelativePath(ByVal info As System.IO.FileInfo, ByVal context As PortalData.DataContext) As String
            Dim auri As New Uri(ResolvedPath(context) & "/")
            Dim iuri As New Uri(info.FullName)
            Return auri.MakeRelativeUri(iuri).ToString
        End Function
        Public Function BuildResourceUrl(ByVal SiteInfo As PortalSites.SiteInfo, ByVal info As System.IO.FileInfo, ByVal context As PortalData.DataContext) As String
            Return BuildResourceUrl(SiteInfo, RelativePath(info, context))
        End Function

        ''' <summary>
        ''' The two parts are joined with exactly one slash. "#" and "?" are escaped so they stay
        ''' part of the file path and are not read as a fragment or a query: "/docs/a#1.pdf" becomes
        ''' ".../docs/a%231.pdf".
        ''' </summary>
        Public Function BuildResourceUrl(ByVal SiteInfo As PortalSites.SiteInfo, ByVal relpath As String) As String
            Return BaseResourceUrl(SiteInfo).TrimEnd("/"c) & "/" & relpath.TrimStart("/"c).Replace("#", "%23").Replace("?", "%3F")
        End Function

        Public Function BuildUrl(ByVal SiteInfo As PortalSites.SiteInfo, ByVal info As System.IO.FileInfo, ByVal context As PortalData.DataContext, ByVal format As IPortalSite.Format, Optional ByVal fullurl As Boolean = False) As String
            Return BuildUrl(SiteInfo, RelativePath(info, context), context, format, fullurl)
        End Function

        ''' <summary>
        ''' The base URL is chosen in this order. First comes the resolved external base. Failing
        ''' that, when DirectAccess is set and Path is app-relative, the app-relative path itself is
        ''' used. Otherwise the site builds a resource URL.
        ''' </summary>
        Public Function BuildUrl(ByVal SiteInfo As PortalSites.SiteInfo, ByVal relpath As String, ByVal context As PortalData.DataContext, ByVal format As IPortalSite.Format, Optional ByVal fullurl As Boolean = False) As String
            Dim res As String
            Dim bUrl As String = ResolvedExternalUrlBase(context)
            If DirectAccess AndAlso bUrl = "" AndAlso Path.StartsWith("~/") Then
                bUrl = Path.Substring(2)
                If (fullurl) Then
                    Dim fullUri As New Uri(Current.Request.Url, Current.Request.ApplicationPath.TrimEnd("/"c) & "/" & bUrl)
                    bUrl = fullUri.AbsoluteUri
                End If
            End If
            ' Formats other than Content and Normal always go through the site's resource URL,
            ' even when a direct base exists.
            If (bUrl = "") OrElse (format <> IPortalSite.Format.Content AndAlso format <> IPortalSite.Format.Normal) Then
                res = context.Site.BuildUrlToResource(context, SiteInfo, Name, "/" & relpath.TrimStart("/"c), format)
            Else
                res = bUrl.TrimEnd("/"c) & "/" & relpath.TrimStart("/"c).Replace("#", "%23").Replace("?", "%3F")
            End If
            ' A result that is neither root-relative nor absolute gets the adjusted application
            ' path put in front. With Path "~/files" this turns "files/a.png" into an
            ' application-rooted URL.
            If res.StartsWith("/") = False And res.Contains("://") = False Then res = PortalSiteBase.AdjustedApplicationPath(False) & res
            Return res
        End Function

        ''' <summary>
        ''' The substitution works as in ResolvedPath, but it is skipped when no external base is
        ''' set, and the result is a URL, so it is not mapped to disk.
        ''' </summary>
        Public Function ResolvedExternalUrlBase(ByVal context As PortalData.DataContext) As String
            Dim res As String = ExternalUrlBase
            If m_selectors <> "" AndAlso res <> "" Then
                Dim selector As String
                For Each selector In m_selectors.Split(","c)
                    Dim value As String = Nothing
                    If context.Eval(selector, value, Nothing, Nothing) Then
                        res = res.Replace("{" & selector & "}", value)
                    Else
                        Throw New InvalidPathException("Path resolution is based on a missing value.")
                    End If
                Next
            End If
            Return res
        End Function

        ''' <summary>
        ''' The URL forms are tried in order: the external base, then the direct app path (only when
        ''' the context has a pane on a page), then the site's resource URL for the area root. An
        ''' empty url returns False with format left as Normal.
        ''' </summary>
        Public Function ParseUrl(ByVal context As PortalData.DataContext, ByVal url As String, ByRef relpath As String, ByRef format As IPortalSite.Format) As Boolean
            format = IPortalSite.Format.Normal
            If url <> "" Then
                Dim req As System.Web.HttpRequest = Current.Request
                Dim resp As System.Web.HttpServerUtility = Current.Server
                Dim bUrl As String = ResolvedExternalUrlBase(context)
                If bUrl <> "" Then
                    If PortalHelper.GetRelativeUrl(url, bUrl, relpath, format) Then
                        ' A match against the external base always reports the Content format,
                        ' whatever GetRelativeUrl set.
                        format = IPortalSite.Format.Content
                        Return True
                    End If
                End If
                If DirectAccess AndAlso Path.StartsWith("~/") AndAlso Not context.Pane Is Nothing AndAlso Not context.Pane.Page Is Nothing Then
                    ' A failure here is swallowed, so the site resource form is still tried.
                    Try
                        If PortalHelper.GetRelativeUrl(url, Path, relpath, format) Then Return True
                    Catch ex As Exception
                    End Try
                End If
                Try
                    ' Exceptions from building or matching the resource URL make the method return
                    ' False instead of propagating.
                    Dim bresurl As String = context.Site.BuildUrlToResource(context, context.Site.SiteInfo, Name, "/", IPortalSite.Format.Normal)
                    If PortalHelper.GetRelativeUrl(url, bresurl, relpath, format) Then Return True
                Catch ex As Exception
                End Try
            End If
            Return False
        End Function

        ''' <summary>
        ''' The first area, in AvailableAreas order, whose ParseUrl accepts the URL wins, so areas
        ''' whose URLs overlap resolve to the earlier one. When no area accepts it, the result is
        ''' Nothing.
        ''' </summary>
        Public Shared Function ExternalUrlToPres(ByVal context As PortalData.DataContext, ByVal url As String) As ResourceUrl
            Dim relpath As String = Nothing
            Dim format As IPortalSite.Format = IPortalSite.Format.Normal
            For Each are As PortalFile.Area In context.Site.SiteInfo.AvailableAreas
                If are.ParseUrl(context, url, relpath, format) Then
                    Return New ResourceUrl(context.Site.SiteInfo, are, relpath)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The relative path is joined to the resolved base, "segment/.." pairs are collapsed, and
        ''' the result must be the base itself or lie below it, or an exception is thrown. For base
        ''' "C:\a", "x/../y.txt" gives "C:\a\y.txt", while "../b" collapses to "C:\b" and is
        ''' rejected.
        ''' </summary>
        Public ReadOnly Property LocalPath(ByVal relPath As String, ByVal context As PortalData.DataContext) As String
            Get
                Dim basePath As String = ResolvedPath(context)
                ' Leading slashes are trimmed because Path.Combine returns a rooted second
                ' argument on its own and would drop the base.
                relPath = relPath.TrimStart("/"c).Replace(IO.Path.AltDirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
                Dim fullpath As String = IO.Path.Combine(basePath, relPath)
                ' Being Static in an instance member, the regex is built once per Area instance.
                ' It matches a separator, a segment that does not start with a dot, and a
                ' following "..".
                Static directoryCheck As New Regex("[\\/][^.\\/][^\\/]*[\\/]\.\.[\\/]", RegexOptions.Compiled Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                Dim somethingBeenChanged As Boolean = True
                ' This repeats until nothing changes, because one Replace pass handles only
                ' non-overlapping matches: "\a\b\..\..\" needs two passes to become "\".
                While somethingBeenChanged
                    Dim newfullpath As String = directoryCheck.Replace(fullpath, "\")
                    If newfullpath <> fullpath Then
                        fullpath = newfullpath
                    Else
                        somethingBeenChanged = False
                    End If
                End While
                fullpath = IO.Path.GetFullPath(fullpath)
                ' The base loses its trailing separator and the test adds one back, so "C:\a2\f"
                ' is not taken to lie inside "C:\a".
                Dim fullBase As String = IO.Path.GetFullPath(basePath).TrimEnd(IO.Path.DirectorySeparatorChar)
                If Not (fullpath = fullBase OrElse fullpath.StartsWith(fullBase & IO.Path.DirectorySeparatorChar)) Then Throw New Exception("Illegal relative path.")
                Return fullpath
            End Get
        End Property

        ''' <summary>
        ''' The choice gets, in order, an optional "(All Available)" entry at index 0 with an empty
        ''' value, then one entry per available area, shown by Title and valued by Name, at
        ''' consecutive indexes.
        ''' </summary>
        Public Shared Sub CreateAreaChoice(ByVal fieldlist As IList, ByVal paneitem As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, ByVal context As PortalData.DataContext, ByVal allowAll As Boolean)
            Dim c As PortalFieldChoice
            c = PortalData.DataCollection.CreateScriptableChoice(fieldlist, paneitem, settingName, description, context, False, Nothing, False)
            Dim res As Integer = 0
            If allowAll Then
                c.AddItem(0, "(All Available)", "", False)
                res = 1
            End If
            Dim availArea As Area
            For Each availArea In context.Site.SiteInfo.AvailableAreas
                c.AddItem(res, availArea.Title, availArea.Name, False)
                res += 1
            Next
        End Sub

        ''' <summary>
        ''' Each entry that matches filter is appended to infos when its kind (directory or file) is
        ''' requested and it is not hidden, or hidden entries are allowed. FileInfo is used for
        ''' directories too, since its Attributes still carry the Directory flag.
        ''' </summary>
        Public Sub GetFileInfos(ByVal infos As IList, ByVal path As String, ByVal filter As String, ByVal dirs As Boolean, ByVal files As Boolean, ByVal hidden As Boolean, ByVal recursive As Boolean)
            Dim items As String()
            ' All entries are read when files or recursion are wanted, because recursion needs the
            ' directories even when only files are collected.
            If files Or recursive Then
                items = IO.Directory.GetFileSystemEntries(path, filter)
            ElseIf dirs Then
                items = IO.Directory.GetDirectories(path, filter)
            ElseIf files Then
                items = IO.Directory.GetFiles(path, filter)
            Else
                Exit Sub
            End If
            Dim item As String
            For Each item In items
                Dim info As System.IO.FileInfo = New System.IO.FileInfo(item)
                If hidden OrElse ((info.Attributes And FileAttributes.Hidden) = 0) Then
                    If (dirs And ((info.Attributes And FileAttributes.Directory) <> 0)) OrElse (files And ((info.Attributes And FileAttributes.Directory) = 0)) Then
                        infos.Add(info)
                    End If
                End If
                If hidden OrElse ((info.Attributes And FileAttributes.Hidden) = 0) Then
                    ' A matching directory is searched right away, and its contents follow it in
                    ' the list.
                    If (recursive And ((info.Attributes And FileAttributes.Directory) <> 0)) Then GetFileInfos(infos, info.FullName, filter, dirs, files, hidden, recursive)
                End If
            Next
            ' Subdirectories that the filter left out of items are still searched, so the filter
            ' applies to names at every level, not to the directory path. Directories already
            ' searched above are skipped by comparing their full path strings.
            If recursive Then
                For Each item In IO.Directory.GetDirectories(path)
                    If Array.IndexOf(items, item) < 0 Then
                        Dim dirInfo As System.IO.FileInfo = New System.IO.FileInfo(item)
                        If hidden OrElse ((dirInfo.Attributes And FileAttributes.Hidden) = 0) Then GetFileInfos(infos, dirInfo.FullName, filter, dirs, files, hidden, recursive)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The list holds files only, never directories. includeSubDirs turns on recursion through
        ''' GetFileInfos.
        ''' </summary>
        Public Function GetFileList(ByVal relPath As String, ByVal context As PortalData.DataContext, ByVal filter As String, ByVal includeSubDirs As Boolean, ByVal includeHidden As Boolean) As System.IO.FileInfo()
            Dim res As New ArrayList
            GetFileInfos(res, LocalPath(relPath, context), filter, False, True, includeHidden, includeSubDirs)
            Return DirectCast(res.ToArray(GetType(FileInfo)), FileInfo())
        End Function

        ''' <summary>
        ''' RelPath is the full name with the base cut off, so it keeps a leading separator: for a
        ''' base of "C:\a\docs", the file "C:\a\docs\x\y.txt" gives "\x\y.txt".
        ''' </summary>
        Public Function GetRelFileList(ByVal relPath As String, ByVal context As PortalData.DataContext, ByVal filter As String, ByVal includeSubDirs As Boolean, ByVal includeHidden As Boolean) As RelFileInfo()
            Dim basePath As String = LocalPath(relPath, context)
            Dim files() As FileInfo = GetFileList(relPath, context, filter, includeSubDirs, includeHidden)
            Dim res(files.Length - 1) As RelFileInfo
            Dim i As Integer
            For i = 0 To files.Length - 1
                res(i) = New RelFileInfo(files(i).FullName.Substring(basePath.Length), files(i).Length, files(i).LastWriteTime)
            Next
            Return res
        End Function

        ''' <summary>
        ''' Each file becomes one row of table "FileList" in data set "FileSet". Path holds the
        ''' file's full directory, not a path relative to the area.
        ''' </summary>
        Public Function GetRelFileDataSet(ByVal relPath As String, ByVal context As PortalData.DataContext, ByVal filter As String, ByVal includeSubDirs As Boolean, ByVal includeHidden As Boolean) As DataSet
            Dim basePath As String = LocalPath(relPath, context)
            Dim files() As FileInfo = GetFileList(relPath, context, filter, includeSubDirs, includeHidden)
            Dim ds As New DataSet("FileSet")
            Dim dt As New DataTable("FileList")
            ds.Tables.Add(dt)
            dt.Columns.AddRange(New DataColumn() {New DataColumn("Filename", GetType(String)), _
                                                  New DataColumn("Path", GetType(String)), _
                                                  New DataColumn("Length", GetType(Long)), _
                                                  New DataColumn("LastModified", GetType(Date))})
            Dim i As Integer
            Dim dr As DataRow
            For i = 0 To files.Length - 1
                dr = dt.NewRow
                dt.Rows.Add(dr)
                dr("Filename") = files(i).Name
                dr("Path") = files(i).DirectoryName
                dr("Length") = files(i).Length
                dr("LastModified") = files(i).LastWriteTime
            Next
            Return ds
        End Function

        ''' <summary>
        ''' Every non-hidden file below the source path, including those in subdirectories, is
        ''' copied to the same relative place under the destination. Missing directories are created
        ''' first, and dn remembers the last one created to save repeated checks. When replace is
        ''' False, an existing destination file makes CopyTo throw IOException.
        ''' </summary>
        Public Sub CopyToArea(ByVal destArea As Area, ByVal destRelPath As String, ByVal srcRelPath As String, ByVal overwrite As Boolean, ByVal replace As Boolean, ByVal context As PortalData.DataContext)
            Dim destPath As String = destArea.LocalPath(destRelPath, context)
            Dim srcPath As String = Me.LocalPath(srcRelPath, context)
            Dim infos As IList = Me.GetFileList(srcRelPath, context, "*", True, False)
            Dim dn As String = Nothing
            For Each info As IO.FileInfo In infos
                Dim destfn As String = destPath & info.FullName.Substring(srcPath.Length)
                Dim infodn As String = IO.Path.GetDirectoryName(destfn)
                If Not (infodn = dn) And Not Directory.Exists(infodn) Then
                    dn = infodn
                    IO.Directory.CreateDirectory(infodn)
                End If
                info.CopyTo(destfn, replace)
            Next
        End Sub

        Public Sub CopyFromArea(ByVal srcSrvcUrl As String, ByVal srcUserName As String, ByVal srcPassword As String, ByVal srcResUrl As String, ByVal destRelPath As String, ByVal overwrite As Boolean, ByVal replace As Boolean, ByVal context As PortalData.DataContext)
        End Sub

        ''' <summary>
        ''' This is thrown when a selector needed for path or URL resolution has no value in the
        ''' context.
        ''' </summary>
        Public Class InvalidPathException
            Inherits Exception
            Public Sub New(ByVal message As String, Optional ByVal innerException As Exception = Nothing)
                MyBase.New(message, innerException)
            End Sub
        End Class

        ''' <summary>
        ''' One row of GetRelFileList: the path below the listed directory, the size in bytes and
        ''' the last write time.
        ''' </summary>
        Public Class RelFileInfo
            Dim m_relPath As String
            Dim m_length As Long
            Dim m_lastModified As Date
            Public Sub New(ByVal relPath As String, ByVal length As Long, ByVal lastModified As Date)
                Me.RelPath = relPath
                Me.Length = length
                Me.LastModified = lastModified
            End Sub
            Public Property RelPath() As String
                Get
                    Return m_relPath
                End Get
                Set(ByVal Value As String)
                    m_relPath = Value
                End Set
            End Property
            Public Property Length() As Long
                Get
                    Return m_length
                End Get
                Set(ByVal Value As Long)
                    m_length = Value
                End Set
            End Property
            Public Property LastModified() As Date
                Get
                    Return m_lastModified
                End Get
                Set(ByVal Value As Date)
                    m_lastModified = Value
                End Set
            End Property
        End Class

    End Class

End Class
