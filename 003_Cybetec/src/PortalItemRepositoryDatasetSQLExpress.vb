' Builds a SQL Server Express connection string for a dataset repository from settings stored on a
' portal item, and supplies the admin fields that edit those settings. The property turns the
' stored data-file setting into a local path and attaches that file to a user instance on the
' local SQLEXPRESS server. The field list adds editors under the same prefix that the property
' reads from.
Imports System.Data.SqlClient

Public Class PortalItemRepositoryDatasetSQLExpress
  Inherits PortalItemRepositoryDatasetSQL


  ''' <summary>
  ''' Returns an empty connection string when no data file is set, because every builder property is
  ''' assigned only inside the check. The provider argument is not read.
  ''' </summary>
  Protected Overrides ReadOnly Property ConnectionString(ByVal provider As String, ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String) As String
    Get
      Dim builder As New SqlConnectionStringBuilder()

      Dim dataFile As String = paneItem.Value(settingPrefix & "DataFile")
      If dataFile <> "" Then
        ' The stored value is a site resource URL, so it is resolved to a file path on this server
        ' before it can be attached.
        Dim rurl As New PortalFile.ResourceUrl(context.Site.SiteInfo, dataFile, Nothing)
        dataFile = rurl.LocalPath(context)

        Dim username As String = paneItem.Value(settingPrefix & "DataUserName")
        Dim password As String = paneItem.Value(settingPrefix & "DataPassword")

        builder.AttachDBFilename = dataFile

        builder.DataSource = ".\SQLEXPRESS"
        ' A non-empty user name switches to SQL authentication with the stored password; otherwise
        ' the Windows identity of the running process is used.
        If username <> "" Then
          builder.UserID = username
          builder.Password = password
        Else
          builder.IntegratedSecurity = True
        End If

        builder.UserInstance = True
      End If

      Return builder.ConnectionString
    End Get
  End Property

  Public Overrides Sub AddConnectionFieldList(ByVal fieldlist As IList, ByVal provider As String, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, Optional ByVal fieldIndexStart As Integer = 0)
    ' Field positions are offset from fieldIndexStart, so with the default of 0 they take slots 10
    ' to 13 within the subgroup.
    Dim ftSQLExpressDataFile As New FieldDescriptor(fieldsubgroup, "SQL Express Filename", fieldIndexStart + 10)
    Dim ftSQLExpressError As New FieldDescriptor(fieldsubgroup, "SQL Express Error", fieldIndexStart + 11)
    Dim ftSQLExpressUserName As New FieldDescriptor(fieldsubgroup, "SQL Express Username", fieldIndexStart + 12)
    Dim ftSQLExpressPassword As New FieldDescriptor(fieldsubgroup, "SQL Express Password", fieldIndexStart + 13)

    Dim filearea As PortalFile.Area = context.Site.SiteInfo.AvailableAreas("Data")
    ' Without a 'Data' area the file picker cannot be offered, so only an explanatory label is
    ' added and no credential fields appear.
    If Not filearea Is Nothing Then
      Dim fileType As New PortalFieldFilename(item, settingPrefix & "DataFile", ftSQLExpressDataFile, context, 0, False, True)
      fileType.FileListParams.Options = FileListOptions.FullPath Or FileListOptions.FullUrl Or FileListOptions.HideRoot Or FileListOptions.HideMenu Or FileListOptions.ShowFilename
      fileType.FileListParams.Areas.Clear()
      fileType.FileListParams.Areas.Add(context.Site.SiteInfo.AvailableAreas("Data"))
      fileType.Options = PortalFieldFilename.DisplayOptions.InputOnLeft Or PortalFieldFilename.DisplayOptions.Scriptable Or PortalFieldFilename.DisplayOptions.Scripted Or PortalFieldFilename.DisplayOptions.TargetName Or PortalFieldFilename.DisplayOptions.URL

      fieldlist.Add(New PortalField(item, settingPrefix & "DataUsername", ftSQLExpressUserName, -1, False, False))
      fieldlist.Add(New PortalField(item, settingPrefix & "DataPassword", ftSQLExpressPassword, -1, False, False))
      fieldlist.Add(fileType)
    Else
      fieldlist.Add(New PortalFieldLabel(item, settingPrefix & "MissingArea", "File choose unavailable: Missing 'Data' area for the current site.", ftSQLExpressError, False, 0))
    End If
  End Sub

End Class
