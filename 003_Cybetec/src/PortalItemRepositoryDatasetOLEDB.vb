''' <summary>
''' Provides the OLE DB provider for the shared dataset repository and, through a subclass,
''' Microsoft Access databases over Jet. The OLE DB class reports its factory and provider name and
''' routes OleDbDataAdapter row-update events through its own fill-data context to the common
''' handlers. The Access subclass inherits that wiring, brackets identifiers in generated commands,
''' builds a Jet connection string from the item's file, credential and optional workgroup settings,
''' and adds matching editor fields. Both sides use settingPrefix plus the same fixed key names, so
''' they must stay in step.
''' </summary>
Public Class PortalItemRepositoryDatasetOLEDB
	Inherits PortalItemRepositoryDatasetCommon
	''' <summary>
	''' ProviderName returns this constant, so the two cannot drift apart.
	''' </summary>
	Public Const PROVIDER_NAME As String = "System.Data.OleDb"

	#Region "New"

	Public Sub New()
		MyBase.New()
	End Sub

	#End Region

	#Region "ProviderFactory"

	Public Overrides ReadOnly Property ProviderFactory() As System.Data.Common.DbProviderFactory
		Get
			Return System.Data.OleDb.OleDbFactory.Instance
		End Get
	End Property
	#End Region

	#Region "ProviderName"
	Public Overrides ReadOnly Property ProviderName() As String
		Get
               Return PROVIDER_NAME
		End Get
	End Property
	#End Region

	Protected Overrides Function CreateFillDataContext() As FillDataContext
		Return New OledbFillDataContext(Me)
	End Function

	Protected Class OledbFillDataContext
		Inherits FillDataContext

		Sub New(ByVal rep As PortalItemRepositoryDatasetCommon)
			MyBase.New(rep)
		End Sub

		#Region "Adapter"

		Public Overrides Property Adapter() As System.Data.Common.DbDataAdapter
			Get
				Return m_adapter
			End Get
			Set(ByVal value As System.Data.Common.DbDataAdapter)
				' The assigned adapter must be an OleDbDataAdapter, or the cast throws before the
				' field is stored. The overloads below match the OleDb argument types and forward
				' to the base handlers.
				AddHandler CType(value, System.Data.OleDb.OleDbDataAdapter).RowUpdated, AddressOf OnRowUpdated
				AddHandler CType(value, System.Data.OleDb.OleDbDataAdapter).RowUpdating, AddressOf OnRowUpdating
				m_adapter = value
			End Set
		End Property
		#End Region


		Protected Overloads Sub OnRowUpdating(ByVal sender As Object, ByVal args As System.Data.OleDb.OleDbRowUpdatingEventArgs)
			MyBase.OnRowUpdating(sender, args)
		End Sub
		Protected Overloads Sub OnRowUpdated(ByVal sender As Object, ByVal args As System.Data.OleDb.OleDbRowUpdatedEventArgs)
			MyBase.OnRowUpdated(sender, args)
		End Sub
	End Class
End Class

   ''' <summary>
   ''' Adapter event wiring and the provider factory come unchanged from the OLE DB class.
   ''' </summary>
   Public Class PortalItemRepositoryDatasetMSAccess
       Inherits PortalItemRepositoryDatasetOLEDB

#Region "New"

       Public Sub New()
           MyBase.New()
       End Sub

#End Region

#Region "Command Builder"

       ''' <summary>
       ''' Starting from the base builder, square-bracket quoting is added, so a column named Order
       ''' Date appears as [Order Date] in generated commands.
       ''' </summary>
       Protected Overrides Function CreateCommandBuilder() As System.Data.Common.DbCommandBuilder
           Dim commandBuilder As System.Data.Common.DbCommandBuilder = MyBase.CreateCommandBuilder
           commandBuilder.QuotePrefix = "["
           commandBuilder.QuoteSuffix = "]"
           Return commandBuilder
       End Function

#End Region

#Region "Provider ConnectionString"

       ''' <summary>
       ''' 	Returns the ConnectionString based on the provided parameters.
       ''' </summary>
       Protected Overrides ReadOnly Property ConnectionString(ByVal provider As String, ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String) As String
           Get
               ' res stays empty until the final step. On any failure the caller gets an empty
               ' string, and the exception goes to OnError instead.
               Dim res As String
               res = ""
               Try
                   Dim filename As String
                   Dim password, username As String
                   Dim params As PortalFile.ResourceUrl
                   Dim acc As String

                   ' The DataFile setting is resolved against the site into a file path. Any
                   ' exception thrown during resolution lands in the Catch.
                   params = New PortalFile.ResourceUrl(context.Site.SiteInfo, paneItem.Value(settingPrefix & "DataFile"), Nothing)
                   filename = params(context)
                   username = paneItem.Value(settingPrefix & "DataUsername")
                   password = paneItem.Value(settingPrefix & "DataPassword")

                   Dim csBuilder As New System.Data.OleDb.OleDbConnectionStringBuilder
                   csBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
                   csBuilder.DataSource = filename

                   ' User Id and Password are added even when their settings are empty.
                   csBuilder.Add("User Id", username)
                   csBuilder.Add("Password", password)

                   acc = paneItem.Value(settingPrefix & "WGSystemDB")
                   ' The workgroup system database is optional. An empty setting leaves the Jet
                   ' System Database key out, and any other value is resolved to a file the same
                   ' way as DataFile.
                   If acc <> "" Then
                       Dim wgfilename As String
                       Dim wgparams As PortalFile.ResourceUrl

                       wgparams = New PortalFile.ResourceUrl(context.Site.SiteInfo, paneItem.Value(settingPrefix & "WGSystemDB"), Nothing)
                       wgfilename = wgparams(context)

                       csBuilder.Add("Jet OLEDB:System Database", wgfilename)
                   End If

                   res = csBuilder.ConnectionString
               Catch ex As Exception
                   OnError(New PortalItemErrorEventArgs("Invalid Data Filename.", paneItem, ex))
               End Try

               Return res
           End Get
       End Property

#End Region

#Region "AddConnectionFieldList"

       ''' <summary>
       ''' Indexes count up from fieldIndexStart. For example, a start of 5 places the file picker
       ''' at 5, the workgroup DB at 6, the username at 7 and the password at 8.
       ''' </summary>
       Public Overrides Sub AddConnectionFieldList(ByVal fieldlist As System.Collections.IList, ByVal provider As String, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, Optional ByVal fieldIndexStart As Integer = 0)
           Dim dataArea As PortalFile.Area
           dataArea = context.Site.SiteInfo.AvailableAreas.Item("Data")
           ' Without a Data area there is nothing to pick files from. Only an error label is
           ' added, at fieldIndexStart + 1, and no settings fields appear.
           If dataArea IsNot Nothing Then
               Dim fn As PortalFieldFilename
               fn = New PortalFieldFilename(item, settingPrefix & "DataFile", New FieldDescriptor(fieldsubgroup, "MSAccess Filename", fieldIndexStart), context, 0, False, True)
               fn.FileListParams.Options = FileListOptions.AllowCreateFolder Or FileListOptions.AllowDeleteFile Or FileListOptions.AllowMakeCommonMedia _
                                                   Or FileListOptions.AllowMakeShared Or FileListOptions.AllowNewFolder Or FileListOptions.AllowRenameFile
               ' The area list is cleared first, so the picker offers only the site's Data area.
               ' The workgroup picker below repeats the same permissions and display options.
               fn.FileListParams.Areas.Clear()
               fn.FileListParams.Areas.Add(context.Site.SiteInfo.AvailableAreas.Item("Data"))
               fn.Options = PortalFieldFilename.DisplayOptions.ShowFileName Or PortalFieldFilename.DisplayOptions.ShowExtension Or PortalFieldFilename.DisplayOptions.OptionalField Or PortalFieldFilename.DisplayOptions.ShowFolderName Or PortalFieldFilename.DisplayOptions.ShowPath Or PortalFieldFilename.DisplayOptions.ShowAreaName
               fieldlist.Add(fn)

               Dim wgsystemdb As PortalFieldFilename
               wgsystemdb = New PortalFieldFilename(item, settingPrefix & "WGSystemDB", New FieldDescriptor(fieldsubgroup, "Workgroup System DB", fieldIndexStart + 1), context, 0, False, True)
               wgsystemdb.FileListParams.Options = FileListOptions.AllowCreateFolder Or FileListOptions.AllowDeleteFile Or FileListOptions.AllowMakeCommonMedia _
                                                   Or FileListOptions.AllowMakeShared Or FileListOptions.AllowNewFolder Or FileListOptions.AllowRenameFile
               wgsystemdb.FileListParams.Areas.Clear()
               wgsystemdb.FileListParams.Areas.Add(context.Site.SiteInfo.AvailableAreas.Item("Data"))
               wgsystemdb.Options = PortalFieldFilename.DisplayOptions.ShowFileName Or PortalFieldFilename.DisplayOptions.ShowExtension Or PortalFieldFilename.DisplayOptions.OptionalField Or PortalFieldFilename.DisplayOptions.ShowFolderName Or PortalFieldFilename.DisplayOptions.ShowPath Or PortalFieldFilename.DisplayOptions.ShowAreaName
               fieldlist.Add(wgsystemdb)
               fieldlist.Add(New PortalField(item, settingPrefix & "DataUsername", New FieldDescriptor(fieldsubgroup, "MSAccess Username", fieldIndexStart + 2), -1, False, False))
               fieldlist.Add(New PortalField(item, settingPrefix & "DataPassword", New FieldDescriptor(fieldsubgroup, "MSAccess Password", fieldIndexStart + 3), -1, False, False))
           Else
               fieldlist.Add(New PortalFieldLabel(item, "MissingArea", "File choose unavailable: Missing 'Data' area for the current site.", New FieldDescriptor(fieldsubgroup, "MSAccess Error", fieldIndexStart + 1), False, 0))
           End If

       End Sub

#End Region
   End Class
