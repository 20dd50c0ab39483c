Imports System.IO

Partial Public Class ServerFileList

#Region "ASP.NET page events"
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        ' A file input posts no file in an UpdatePanel's async postback (the Filename wizard's popup), and
        ' the form takes the multipart encoding only when the whole page shows the input: both go as pages.
        Dim scripts As System.Web.UI.ScriptManager = System.Web.UI.ScriptManager.GetCurrent(Page)
        ' GetCurrent returns Nothing on a page without a ScriptManager; every postback there is
        ' already a full page, so nothing needs registering.
        If scripts IsNot Nothing Then
            scripts.RegisterPostBackControl(UploadButton)
            scripts.RegisterPostBackControl(BeginUploadButton)
        End If
    End Sub
#End Region

#Region "DataBinding"
    ''' <summary>
    ''' Binds the area drop-down to the parameter areas, then runs the base binding, then selects
    ''' the current area in the list.
    ''' </summary>
    Public Overrides Sub DataBind()
        ' areas drop down
        AreasDropDownList.DataSource = m_params.Areas
        AreasDropDownList.DataTextField = "Title"
        MyBase.DataBind()
        ' The selection is set only after the base binding has rebuilt the list items, otherwise
        ' it would be lost.
        AreasDropDownList.SelectedIndex = m_params.Areas.IndexOf(CurrentArea)
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Opens the folder typed in the path box, but only if it lies under the current area's root.
    ''' If there is no area, or either LocalPath call returns Nothing, the check is skipped and the
    ''' typed path is accepted.
    ''' </summary>
    Private Sub GoButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles GoButton.Click
        Dim area As PortalFile.Area = CurrentArea
        If area IsNot Nothing Then
            Dim rootPath As String = area.LocalPath("", Params.Context)
            Dim targetPath As String = area.LocalPath(PathTextBox.Text, Params.Context)
            ' Example: root C:\site\files with typed "../other" resolves outside the root, so a
            ' failure status is shown and CurrentPath keeps its old value.
            If rootPath IsNot Nothing AndAlso targetPath IsNot Nothing AndAlso Not IsInsideFolder(rootPath, targetPath) Then
                SetStatus(Status.FAILURE, "The folder could not be opened.")
                Return
            End If
        End If
        ' The grid is rebound so the listing shows the new folder.
        CurrentPath = PathTextBox.Text
        FileDataGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Marks that a handler set an explicit status during this request, so that SetDefaultStatus in
    ''' OnPreRender does not overwrite it.
    ''' </summary>
    Protected m_statusSet As Boolean = False

    Protected Enum Status
        FAILURE
        WARNING
        INFORMATION
        IDLE
    End Enum

    ''' <summary>
    ''' Picks the icon that matches the severity, shows the message and raises the flag for the rest
    ''' of the request.
    ''' </summary>
    Protected Sub SetStatus(ByVal statusValue As Status, ByVal message As String)
        Select Case statusValue
            Case Status.FAILURE
                StatusIcon.ImageUrl = "~/Icons/File/error.gif"
            Case Status.IDLE
                StatusIcon.ImageUrl = "~/Icons/File/check.gif"
            Case Status.INFORMATION
                StatusIcon.ImageUrl = "~/Icons/File/information.gif"
            Case Status.WARNING
                StatusIcon.ImageUrl = "~/Icons/File/warning.gif"
        End Select

        StatusText.Text = message

        m_statusSet = True
    End Sub

    ''' <summary>
    ''' Falls back to the idle icon and the entry count. FileListCount is refreshed whenever
    ''' FileList enumerates the folder, and is otherwise restored from view state.
    ''' </summary>
    Protected Sub SetDefaultStatus()
        If Not m_statusSet Then SetStatus(Status.IDLE, String.Format("{0} objects.", FileListCount))
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Not written to view state, so its values come from whoever sets Params on each request, or
    ''' else from this new default instance.
    ''' </summary>
    Private m_params As FileListParams = New FileListParams()
    Public Property Params() As FileListParams
        Get
            Return m_params
        End Get
        Set(ByVal Value As FileListParams)
            m_params = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the AllowSelectFile bit is set in Options.
    ''' </summary>
    Protected Overloads ReadOnly Property CheckBoxesNeeded() As Boolean
        Get
            Return CBool(CInt(Params.Options) And FileListOptions.AllowSelectFile)
        End Get
    End Property

    ''' <summary>
    ''' Joins the current folder and a name with exactly one slash. "docs/" with "a.txt" gives
    ''' "docs/a.txt", and the root "" gives "/a.txt".
    ''' </summary>
    Private Function GetFullPath(ByVal relpath As String) As String
        Return CurrentPath.TrimEnd("/"c) & "/" & relpath
    End Function

    ''' <summary>
    ''' Default indexer that maps a name in the current folder to its local path through the area.
    ''' It returns Nothing when no area is resolved, and PerformActionForSelected uses it for each
    ''' checked row.
    ''' </summary>
    Default Public ReadOnly Property [GetFullLocalPath](ByVal relpath As String) As String
        Get
            Dim fullPath As String = Nothing
            Dim area As PortalFile.Area = CurrentArea
            If area IsNot Nothing Then
                fullPath = area.LocalPath(GetFullPath(relpath), Params.Context)
            End If

            Return fullPath
        End Get
    End Property

    ''' <summary>
    ''' Requires a resolved CurrentArea, because it is dereferenced without a check.
    ''' </summary>
    Private Function GetResourceUrl(ByVal relpath As String) As String
        Return CurrentArea.BuildResourceUrl(m_params.SiteInfo, GetFullPath(relpath))
    End Function


#Region "Current Area"
    ' current area & path
    Protected m_areaName As String
    ''' <summary>
    ''' The only area data kept in view state; CurrentArea is looked up from this name on every
    ''' read.
    ''' </summary>
    Public Property AreaName() As String
        Get
            Return m_areaName
        End Get
        Set(ByVal Value As String)
            m_areaName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter searches the parameter areas by the stored name each time. The setter keeps only
    ''' the name and resets the path to the area root.
    ''' </summary>
    Public Property CurrentArea() As PortalFile.Area
        Get
            Dim nm As String = m_areaName
            Return m_params.Areas.Item(nm)
        End Get
        Set(ByVal Value As PortalFile.Area)
            If Value Is Nothing Then
                m_areaName = Nothing
            Else
                m_areaName = Value.Name
            End If
            ' Stops a folder path from the previous area being applied to the new one. Callers
            ' that want a specific path must therefore set CurrentPath after CurrentArea.
            CurrentPath = ""
        End Set
    End Property

    Protected m_baseResourceUrl As String
    Public Property BaseResourceUrl() As String
        Get
            Return m_baseResourceUrl
        End Get
        Set(ByVal Value As String)
            m_baseResourceUrl = Value
        End Set
    End Property

    ''' <summary>
    ''' A slash-separated path relative to the area root, where "" is the root. Subfolders below the
    ''' root look like "/docs" because GetFullPath adds a leading slash.
    ''' </summary>
    Protected m_currentPath As String
    Public Property CurrentPath() As String
        Get
            Return m_currentPath
        End Get
        Set(ByVal Value As String)
            m_currentPath = Value
        End Set
    End Property

    Protected m_setNameMode As SetNameModeTypes
    Public Enum SetNameModeTypes
        Rename
        NewFolder
    End Enum

    Public Property SetNameMode() As SetNameModeTypes
        Get
            Return CType(CType(m_setNameMode, String), SetNameModeTypes)
        End Get
        Set(ByVal Value As SetNameModeTypes)
            m_setNameMode = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Nothing when no area resolves; otherwise the area's local mapping of CurrentPath. Rename,
    ''' new folder, upload and clipboard work all build on it.
    ''' </summary>
    Public ReadOnly Property CurrentLocalPath() As String
        Get
            Dim area As PortalFile.Area
            Dim path As String

            area = CurrentArea
            If area Is Nothing Then Return Nothing

            path = area.LocalPath(CurrentPath, Params.Context)
            Return path
        End Get
    End Property

    Protected m_currentFileName As String
    Public Property CurrentFileName() As String
        Get
            Return m_currentFileName
        End Get
        Set(ByVal Value As String)
            m_currentFileName = Value
            ' Keeps the text box showing the selected name, including when the value is restored
            ' from view state.
            FilenameText.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies edits the user makes in the text box back into the field without writing to the text
    ''' box again.
    ''' </summary>
    Protected Sub FilenameText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilenameText.TextChanged
        m_currentFileName = FilenameText.Text
    End Sub

    ''' <summary>
    ''' The getter gives the URL of the current file in the current folder. The setter parses a URL
    ''' into area, path and file name.
    ''' </summary>
    Public Property ResourceUrl() As String
        Get
            Return GetResourceUrl(CurrentFileName)
        End Get
        Set(ByVal Value As String)
            Dim resurl As PortalFile.ResourceUrl
            ' If parsing throws, any assignments made before the failure stay in effect. For
            ' example, the file name keeps its previous value when the constructor itself fails.
            Try
                resurl = New PortalFile.ResourceUrl(m_params.SiteInfo, Value, Nothing)
                CurrentArea = resurl.Area
                CurrentPath = resurl.Path
                CurrentFileName = resurl.FileName
            Catch
                ' ignore parsing errors
            End Try
            ' Also covers a URL that parsed but named no known area. Navigation then falls back to
            ' the first area's root, or to no area when the list is empty.
            If CurrentArea Is Nothing Then
                If m_params.Areas.Count > 0 Then
                    CurrentArea = m_params.Areas(0)
                Else
                    CurrentArea = Nothing
                End If
                CurrentPath = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Full local paths of the top-level items chosen by the last cut or copy. It survives
    ''' postbacks through view state and is Nothing until the first cut or copy.
    ''' </summary>
    Protected m_clipboard() As String = Nothing
    Public Property Clipboard() As String()
        Get
            Return m_clipboard
        End Get
        Set(ByVal Value As String())
            m_clipboard = Value
        End Set
    End Property

    ''' <summary>
    ''' The local folder the clipboard items came from. GetDestFileName strips this prefix to
    ''' rebuild the relative layout under the paste target.
    ''' </summary>
    Protected m_clipboardBase As String
    Public Property ClipboardBase() As String
        Get
            Return m_clipboardBase
        End Get
        Set(ByVal Value As String)
            m_clipboardBase = Value
        End Set
    End Property

    ''' <summary>
    ''' True means paste moves the items; False means paste copies them recursively.
    ''' </summary>
    Protected m_cutting As Boolean = False
    Public Property Cutting() As Boolean
        Get
            Return m_cutting
        End Get
        Set(ByVal Value As Boolean)
            m_cutting = Value
        End Set
    End Property

#End Region

End Class
