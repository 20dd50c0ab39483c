Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class ServerFileList


#Region "Utility methods"
    ''' <summary>
    ''' Returns the command name for a row's link: CHANGEDIR for folders and SELECT for files,
    ''' matching the ItemCommand cases. Anything else gets the first file type's icon field.
    ''' </summary>
    Protected Function FileCommand(ByVal info As Object) As String
        If TypeOf info Is DirectoryInfo Then
            Return "CHANGEDIR"
        ElseIf TypeOf info Is FileInfo Then
            Return "SELECT"
        Else
            Return PortalFile.FileTypes(0).m_icon
        End If
    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." and separators on both paths before comparing them
    ''' case-insensitively. The candidate passes when it equals the base or starts with the base
    ''' plus a separator. Example: base C:\files and candidate C:\files\..\x resolve to C:\x, which
    ''' is outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(baseFolder).TrimEnd(slashes)
        Dim candidateFull As String = Path.GetFullPath(candidate).TrimEnd(slashes)
        ' Appending the separator stops C:\files2 from counting as inside C:\files.
        Return candidateFull.Equals(baseFull, StringComparison.OrdinalIgnoreCase) OrElse _
            candidateFull.StartsWith(baseFull & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region "DataGrid file commands"
    Private Sub FileDataGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles FileDataGrid.ItemCommand
        Select Case e.CommandName
            Case "CHANGEDIR"
                ' The link text is the folder name, which is appended to the current path.
                ' Selection, edit index and scroll position are reset because row indexes from the
                ' old folder mean nothing in the new listing.
                CurrentPath = GetFullPath(CType(e.CommandSource, LinkButton).Text)
                FileDataGrid.SelectedIndex = -1
                FileDataGrid.EditItemIndex = -1
                ' changing directory
                Scroller.ScrollValueY = 0
                FileDataGrid.DataBind()

            ' A click on a row that is already selected puts it into edit (rename) mode. A click
            ' on any other row selects it and records its name as the current file.
            Case "SELECT"
                ' selecting file
                If FileDataGrid.SelectedIndex = e.Item.ItemIndex Then
                    FileDataGrid.EditItemIndex = e.Item.ItemIndex
                Else
                    FileDataGrid.SelectedIndex = e.Item.ItemIndex
                    FileDataGrid.EditItemIndex = -1
                    CurrentFileName = CType(e.Item.FindControl("Action"), LinkButton).Text
                End If
                FileDataGrid.DataBind()

            ' Confirms the file choice and hands its resource URL to FileClick subscribers.
            Case "SELECTDONE"
                CurrentFileName = CType(e.Item.FindControl("Action"), LinkButton).Text
                Dim args As New FileEventArgs()
                args.Path = GetResourceUrl(CurrentFileName)
                RaiseEvent FileClick(Me, args)

            Case "CANCEL"
                ' cancel renaming
                ' switch back to list mode
                FileDataGrid.EditItemIndex = -1
                FileDataGrid.DataBind()

            ' Renames an entry inside the current folder. Both the old and the new path must
            ' resolve inside that folder, and the new name must not be a server script; otherwise
            ' the rename is reported as a permission denial.
            Case "SAVE"
                ' truly renaming - we need to rename the file here
                ' switch back to list mode
                Dim oldName As String = CType(e.Item.FindControl("OldName"), Label).Text
                Dim newName As String = CType(e.Item.FindControl("RenameText"), TextBox).Text
                Dim oldPath As String
                Dim newPath As String
                Try
                    oldPath = CurrentLocalPath + "/" + oldName
                    newPath = CurrentLocalPath + "/" + newName
                    ' Example: a new name of "..\x.txt" resolves outside the folder and gets the
                    ' permission message.
                    If Not IsInsideFolder(CurrentLocalPath, oldPath) OrElse Not IsInsideFolder(CurrentLocalPath, newPath) OrElse PortalFile.IsServerScript(newName) Then
                        Throw New UnauthorizedAccessException()
                    End If
                    File.Move(oldPath, newPath)
                    SetStatus(Status.INFORMATION, String.Format("Object renamed to '{0}'.", newName))
                Catch Ex As Exception
                    If TypeOf Ex Is UnauthorizedAccessException Then
                        SetStatus(Status.INFORMATION, String.Format("<b>Error:</b> Permission to rename the file '{0}' was denied.", oldName))
                    Else
                        SetStatus(Status.INFORMATION, String.Format("<b>Error:</b> The file '{0}' could not be renamed to '{1}'.", oldName, newName))
                    End If
                End Try

                ' Runs whether the rename succeeded or not, so the row returns to list mode and
                ' the listing shows the current names.
                FileDataGrid.EditItemIndex = -1
                FileDataGrid.DataBind()
        End Select
    End Sub

    Private Sub FileDataGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles FileDataGrid.ItemDataBound
        ' if file matches current file, highlight it
        If TypeOf e.Item.DataItem Is FileInfo Then
            ' Only file rows are highlighted. The row that is both current and selected gets its
            ' own style.
            If CType(e.Item.DataItem, FileInfo).Name = CurrentFileName Then
                If e.Item.ItemIndex = FileDataGrid.SelectedIndex Then
                    e.Item.CssClass = "SimpleListSelectedCurrent"
                Else
                    e.Item.CssClass = "SimpleListCurrent"
                End If
            End If

            ' make the line clickable
            Dim action As WebControl = CType(e.Item.FindControl("ActionDbl"), WebControl)
            ' Double-clicking a file row posts back as if the row's ActionDbl control had been
            ' clicked.
            If action IsNot Nothing Then
                e.Item.Attributes.Add("ondblclick", Page.ClientScript.GetPostBackClientHyperlink(action, ""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The entry count from the last enumeration, kept in view state so the idle status can show it
    ''' on postbacks that do not rebind.
    ''' </summary>
    Protected m_fileListCount As Integer
    Protected Property FileListCount() As Integer
        Get
            Return m_fileListCount
        End Get
        Set(ByVal Value As Integer)
            m_fileListCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Lists the folders and files of the current local folder for the grid, and stores the count
    ''' as a side effect.
    ''' </summary>
    Protected ReadOnly Property FileList() As ArrayList
        Get
            Dim arrList As ArrayList = New ArrayList()
            Dim dirinf As DirectoryInfo
            Dim path As String

            ' Any failure, such as a missing folder or denied access, silently leaves the list
            ' empty.
            Try
                path = CurrentLocalPath
                ' In VB, a Nothing string compares equal to "", so an unresolved area also yields
                ' an empty list.
                If path <> "" Then
                    dirinf = New DirectoryInfo(path)
                    arrList.AddRange(dirinf.GetFileSystemInfos)

                    Dim info As Object
                    For Each info In arrList
                        If Not TypeOf info Is DirectoryInfo And Not TypeOf info Is FileInfo Then
                            arrList.Remove(info)
                        End If
                    Next
                End If
            Catch ex As Exception
                ' ignore
            End Try

            ' Set even after an error, in which case the count is 0.
            FileListCount = arrList.Count()

            Return arrList
        End Get
    End Property
#End Region

#Region "DataGrid file actions"
    ''' <summary>
    ''' Reads the attribute flags. File.GetAttributes throws when the path does not exist.
    ''' </summary>
    Private Shared Function IsDirectory(ByVal path As Object) As Boolean
        Return (File.GetAttributes(CStr(path)) And FileAttributes.Directory) <> 0
    End Function

    ''' <summary>
    ''' A handler receives a full local path and whether it is a folder, and returns False to stop
    ''' the batch.
    ''' </summary>
    Public Delegate Function PerformActionDelegate(ByVal path As String, ByVal isDirectory As Boolean) As Boolean
    ''' <summary>
    ''' A boxed counter that callers reset before each batch; each handler call adds one through
    ''' late binding. The status messages report its value.
    ''' </summary>
    Private m_actionCount As Object = 0

    ' returns True when successful (if control should continue with the action), 
    ' False if the action is broken due to an error
    Public Function PerformActionForSelected(ByVal handler As PerformActionDelegate, ByVal recursive As Boolean) As Boolean
        ' Visits each grid row whose checkbox in cell 0 is checked, and maps the Action link text
        ' in cell 2 to a local path. It stops at the first False, leaving earlier items already
        ' processed, and returns True only if every item succeeded.
        Dim Row As DataGridItem
        For Each Row In Me.FileDataGrid.Items
            If CType(Row.Cells(0).FindControl("Select"), CheckBox).Checked Then
                Dim path As String
                path = Me.GetFullLocalPath(CType(Row.Cells(2).FindControl("Action"), LinkButton).Text)

                Dim deleteResult As Boolean
                If recursive Then
                    deleteResult = PerformActionRecursive(path, handler)
                Else
                    deleteResult = handler.Invoke(path, IsDirectory(path))
                    m_actionCount += 1
                End If
                If Not deleteResult Then Return deleteResult
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Depth-first: a folder's contents are handled before the folder itself. Example: folder A
    ''' holding a.txt calls the handler for A\a.txt, then for A, and adds 2 to the count.
    ''' </summary>
    Private Function PerformActionRecursive(ByVal path As String, ByVal handler As PerformActionDelegate) As Boolean
        Dim result As Boolean = True
        If IsDirectory(path) Then
            Dim dirinf As DirectoryInfo = New DirectoryInfo(path)
            Dim cont As Object
            For Each cont In dirinf.GetFileSystemInfos()
                result = PerformActionRecursive(CType(cont, FileSystemInfo).FullName, handler)
                If Not result Then Return result
            Next
            ' Handling the folder last is what lets DeleteItem remove it, because the folder is
            ' empty by then.
            result = handler.Invoke(path, True)
            m_actionCount += 1
        Else
            result = handler.Invoke(path, False)
            m_actionCount += 1
        End If
        Return result
    End Function

    Private Sub FolderUpButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles FolderUpButton.Click
        Dim index As Integer
        ' Drops the last segment of the path: "/docs/img" becomes "/docs", and "/docs" becomes ""
        ' (the root). At the root there is no slash, so nothing changes.
        index = CurrentPath.LastIndexOf("/"c)
        If index >= 0 Then
            CurrentPath = CurrentPath.Substring(0, index)
            ' going up the directory tree
            Scroller.ScrollValueY = 0
            FileDataGrid.DataBind()
        End If
    End Sub

#End Region

#Region "Preview"
    ''' <summary>
    ''' Applies the Options bits to the visible controls on every request, just before rendering.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)

        ' Overwrites whatever was typed in the path box with the folder actually shown, including
        ' after a rejected Go.
        PathTextBox.Text = CurrentPath

        AreaRow.Visible = CBool(CInt(m_params.Options) And &H1000)
        PathRow.Visible = CBool(CInt(m_params.Options) And &H2000)
        UploadButton.Visible = CBool(CInt(m_params.Options) And &H8)
        UploadImage.Visible = UploadButton.Visible
        ' Cut is shown only when both the bit that shows Delete and the bit that shows Copy and
        ' Paste are set.
        CutButton.Visible = CBool(CInt(m_params.Options) And &H10) And CBool(CInt(m_params.Options) And &H20)
        CopyButton.Visible = CBool(CInt(m_params.Options) And &H20)
        DeleteButton.Visible = CBool(CInt(m_params.Options) And &H10)
        SearchButton.Visible = CBool(CInt(m_params.Options) And &H40)
        PasteButton.Visible = CBool(CInt(m_params.Options) And &H20)
        BackToFolderButton.Visible = CBool(CInt(m_params.Options) And &H4000)
        ' Without this bit, the control stays on the upload form with the folder list hidden,
        ' which is the upload-only mode.
        If Not CBool(CInt(m_params.Options) And &H4000) Then
            FileListRow.Visible = False
            UploadRow.Visible = True
        End If

        ' Called last, so a status set by an earlier event handler in this request is kept.
        SetDefaultStatus()
    End Sub
#End Region

#Region "Area selection"
    ''' <summary>
    ''' The CurrentArea setter also resets the path to the area root. The rebind then refreshes the
    ''' drop-down through the DataBind override.
    ''' </summary>
    Private Sub AreasDropDownList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AreasDropDownList.SelectedIndexChanged
        CurrentArea = m_params.Areas(AreasDropDownList.SelectedIndex)
        Me.DataBind()
    End Sub

#End Region

#Region "Upload"
    ''' <summary>
    ''' Only switches to the upload form; BeginUploadButton saves the file.
    ''' </summary>
    Private Sub UploadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UploadButton.Click
        FileListRow.Visible = False
        UploadRow.Visible = True
    End Sub

#End Region

#Region "Other buttons"

    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles DeleteButton.Click
        m_actionCount = 0
        ' The success message appears only if every item was deleted. On failure, DeleteItem has
        ' already set a failure status with the count so far. The grid is rebound either way to
        ' show what remains.
        If PerformActionForSelected(AddressOf DeleteItem, True) Then
            SetStatus(Status.INFORMATION, String.Format("{0} objects deleted.", m_actionCount))
        End If
        FileDataGrid.DataBind()
    End Sub

    ''' <summary>
    ''' Directory.Delete without the recursive flag removes only empty folders. It works here
    ''' because PerformActionRecursive empties each folder first. Any exception becomes a failure
    ''' status and a False return, which stops the batch.
    ''' </summary>
    Private Function DeleteItem(ByVal path As String, ByVal isDir As Boolean) As Boolean
        Try
            If isDir Then
                Directory.Delete(path)
            Else
                File.Delete(path)
            End If
        Catch Ex As Exception
            SetStatus(Status.FAILURE, String.Format("Error: ({0} objects deleted.): ", m_actionCount) + Ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Filled by AddToTempClipboard during one cut or copy, then turned into the String array
    ''' stored in Clipboard.
    ''' </summary>
    Private m_tempClipboard As ArrayList
    ''' <summary>
    ''' Non-recursive, so only the checked top-level paths are stored; a folder's contents travel
    ''' with it when pasted.
    ''' </summary>
    Private Sub CutButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles CutButton.Click
        m_actionCount = 0
        Cutting = True
        ClipboardBase = CurrentLocalPath
        m_tempClipboard = New ArrayList()
        PerformActionForSelected(AddressOf AddToTempClipboard, False)
        Clipboard = m_tempClipboard.ToArray(GetType(String))
        SetStatus(Status.INFORMATION, String.Format("{0} objects are in the clipboard.", m_actionCount))
    End Sub

    ''' <summary>
    ''' Same as cut but with Cutting off. The recursive walk happens at paste time, so folder
    ''' contents are read when pasting.
    ''' </summary>
    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles CopyButton.Click
        m_actionCount = 0
        Cutting = False
        ClipboardBase = CurrentLocalPath
        m_tempClipboard = New ArrayList()
        PerformActionForSelected(AddressOf AddToTempClipboard, False)
        Clipboard = m_tempClipboard.ToArray(GetType(String))
        SetStatus(Status.INFORMATION, String.Format("{0} objects are copied in the clipboard.", m_actionCount))
    End Sub

    ''' <summary>
    ''' Strips the ClipboardBase prefix from the source path and appends the rest to the current
    ''' folder, creating its parent folder if missing. Example: base C:\f\a, source
    ''' C:\f\a\pics\x.jpg and current folder C:\f\b give C:\f\b\pics\x.jpg, creating C:\f\b\pics.
    ''' </summary>
    Private Function GetDestFileName(ByVal sourcePath As String) As String
        ' Assumes the source path begins with ClipboardBase, which holds for the collected paths
        ' and their descendants.
        Dim dest As String = CurrentLocalPath.TrimEnd(slashes) & "\" & sourcePath.Substring(ClipboardBase.Length).TrimStart(slashes)
        Dim basePath As String = Path.GetDirectoryName(dest)
        If Not Directory.Exists(basePath) Then Directory.CreateDirectory(basePath)
        Return dest
    End Function

    Private Function AddToTempClipboard(ByVal path As String, ByVal isDir As Boolean) As Boolean
        m_tempClipboard.Add(path)
        Return True
    End Function

    ''' <summary>
    ''' Recreates folders empty and copies files. It never returns False; errors surface as
    ''' exceptions caught by PasteButton_Click.
    ''' </summary>
    Private Function ClipboardCopyFile(ByVal path As String, ByVal isDir As Boolean) As Boolean
        Dim dest As String = GetDestFileName(path)
        If isDir Then
            Directory.CreateDirectory(dest)
        Else
            ' File.Copy without overwrite throws when the destination already exists.
            File.Copy(path, dest)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clipboard and Cutting are left unchanged after pasting.
    ''' </summary>
    Private Sub PasteButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles PasteButton.Click
        If Not Clipboard Is Nothing Then
            Dim count As Integer = 0

            Try
                Dim path As String
                For Each path In Clipboard
                    ' A move transfers each top-level entry in one step and counts it once. A copy
                    ' walks the entry recursively and counts each folder and file it creates.
                    If Cutting Then
                        Dim dest As String = GetDestFileName(path)
                        If IsDirectory(path) Then
                            Directory.Move(path, dest)
                        Else
                            File.Move(path, dest)
                        End If
                        count += 1
                    Else
                        ' Reset for each entry so that only this entry's copies are added to the
                        ' total.
                        m_actionCount = 0
                        PerformActionRecursive(path, AddressOf ClipboardCopyFile)
                        count += m_actionCount
                    End If
                Next
            Catch Ex As Exception
                ' The first failure stops the paste, reports how many objects were done, and exits
                ' before rebinding.
                SetStatus(Status.FAILURE, String.Format("Error ({0} objects pasted): ", count) + Ex.Message)
                Exit Sub
            End Try

            SetStatus(Status.INFORMATION, String.Format("{0} objects pasted.", count))
        Else
            SetStatus(Status.INFORMATION, String.Format("No objects to paste."))

        End If

        FileDataGrid.DataBind()
    End Sub

    Private Sub SettingsButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SettingsButton.Click

    End Sub

    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SearchButton.Click

    End Sub

#End Region

#Region "Jumping back from file upload - back button"
    ''' <summary>
    ''' Returns from the upload form to the folder list.
    ''' </summary>
    Private Sub BackToFolderButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackToFolderButton.Click
        FileListRow.Visible = True
        UploadRow.Visible = False
    End Sub

#End Region

#Region "Perform an actual file upload"
    Private Sub BeginUploadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BeginUploadButton.Click
        Dim filenameSource As String = UploadFile.PostedFile.FileName
        ' Keeps only the name part of the posted client file name, so "C:\docs\a.png" becomes
        ' "a.png".
        Dim filename As String = Path.GetFileName(filenameSource)

        Try
            ' get current local path
            Dim localpath As String = Me.CurrentLocalPath
            ' Runs before saving, so any exception it raises ends in one of the catches below.
            CurrentArea.EnsurePathValid(CurrentPath, Params.Context)
            ' A server-script name is reported as a permission denial.
            If PortalFile.IsServerScript(filename) Then Throw New UnauthorizedAccessException()
            UploadFile.PostedFile.SaveAs(localpath + "/" + filename)
            CurrentFileName = filename

            ' With the folder list enabled, the view returns to the list showing the new file. In
            ' upload-only mode, FileClick is raised with the new file's URL instead.
            If CBool(CInt(m_params.Options) And &H4000) Then
                FileDataGrid.DataBind()
                FileListRow.Visible = True
                UploadRow.Visible = False
            Else
                ' throw the file handle events
                Dim args As FileEventArgs = New FileEventArgs()
                args.Path = GetResourceUrl(CurrentFileName)
                RaiseEvent FileClick(Me, args)
            End If
        Catch dnfEx As DirectoryNotFoundException
            UploadMessage.InnerHtml = "<b>Error:</b> The server directory does not exist."
            UploadMessage.EnableViewState = False
            UploadErrorIndicator.Visible = True
            UploadErrorIndicator.EnableViewState = False
        Catch uaEx As UnauthorizedAccessException
            UploadMessage.InnerHtml = "<b>Error:</b> Permission to create the file was denied."
            UploadMessage.EnableViewState = False
            UploadErrorIndicator.Visible = True
            UploadErrorIndicator.EnableViewState = False
        Catch fcEx As Exception
            ' InnerText encodes the exception text rather than treating it as markup.
            UploadMessage.InnerText = "Error: " + fcEx.Message
            UploadMessage.EnableViewState = False
            UploadErrorIndicator.Visible = True
            UploadErrorIndicator.EnableViewState = False
        End Try
    End Sub

#End Region

#Region "Setting name"
    Private Sub NewFolderButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewFolderButton.Click
        ' turning off file navigation
        SetNameMode = SetNameModeTypes.NewFolder
        ' Sets up the shared set-name panel for creating a folder, clears any earlier error and
        ' hides the list.
        SetNameTitleLabel.Text = "Create New Folder"
        SetNameInstructionsLabel.Text = "Enter the name of the new folder.  Click the 'Create' button to continue."
        SetNameButton.Text = "Create"

        SetNameMessage.InnerText = ""
        SetNameMessage.EnableViewState = False
        SetNameErrorIndicator.Visible = False

        SetNameRow.Visible = True
        FileListRow.Visible = False
    End Sub

    ''' <summary>
    ''' The mode saved in view state decides what the shared set-name button does.
    ''' </summary>
    Private Sub SetNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetNameButton.Click
        Select Case SetNameMode
        Case SetNameModeTypes.NewFolder
            Try
                Dim localRoot As String = CurrentLocalPath
                Dim relPath As String = localRoot + "/" + SetNameTextBox.Text
                ' Rejects names that resolve outside the current folder, such as "../x".
                If Not IsInsideFolder(localRoot, relPath) Then
                    Throw New UnauthorizedAccessException()
                End If
                Directory.CreateDirectory(relPath)
                FileDataGrid.DataBind()
                ' On success the mode goes back to Rename, and the view returns to the refreshed
                ' list.
                SetNameMode = SetNameModeTypes.Rename
                SetNameRow.Visible = False
                FileListRow.Visible = True
                SetStatus(Status.INFORMATION, String.Format("Folder '{0}' created.", SetNameTextBox.Text))
            Catch Ex As Exception
                If TypeOf Ex Is UnauthorizedAccessException Then
                    SetNameMessage.InnerHtml = "<b>Error:</b> Permission to create the directory was denied."
                Else
                    SetNameMessage.InnerHtml = "<b>Error:</b> The folder could not be created."
                End If
                SetNameErrorIndicator.Visible = True
            End Try
        ' This branch makes no file-system call. It only restores the list view and sets the
        ' status; renaming on disk happens in the grid's SAVE command.
        Case SetNameModeTypes.Rename
            Try
                SetNameMode = SetNameModeTypes.Rename
                SetNameRow.Visible = False
                FileListRow.Visible = True
                SetStatus(Status.INFORMATION, String.Format("Object renamed to '{0}'.", SetNameTextBox.Text))
            Catch Ex As Exception
                If TypeOf Ex Is UnauthorizedAccessException Then
                    SetNameMessage.InnerHtml = "<b>Error:</b> Permission to rename the file was denied."
                Else
                    SetNameMessage.InnerHtml = "<b>Error:</b> The file could not be renamed."
                End If
                SetNameErrorIndicator.Visible = True
            End Try
        End Select
    End Sub

    ''' <summary>
    ''' Enumerates the folder again, so changes made elsewhere appear.
    ''' </summary>
    Private Sub RefreshButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles RefreshButton.Click
        FileDataGrid.DataBind()
    End Sub

#End Region

End Class
