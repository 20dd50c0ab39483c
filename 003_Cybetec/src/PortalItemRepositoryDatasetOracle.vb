Imports System.Data.OracleClient

Public Class PortalItemRepositoryDatasetOracle
	Inherits PortalItemRepositoryDatasetCommon

	#Region "New"

	Public Sub New()
		MyBase.New()
	End Sub

	#End Region

	#Region "ProviderFactory"

	Public Overrides ReadOnly Property ProviderFactory() As System.Data.Common.DbProviderFactory
		Get
			Return System.Data.OracleClient.OracleClientFactory.Instance
		End Get
	End Property
	#End Region

	#Region "ProviderName"
	Public Overrides ReadOnly Property ProviderName() As String
		Get
			Return "System.Data.OracleClient"
		End Get
	End Property
	#End Region

	#Region "QuoteIdentifier"

	''' <summary>
	''' Returns the identifier inquotes according to the spces of the default DBMS
	''' </summary>
	''' <param name="identifier">Identfier to be convert in quotes.</param>
	''' <returns></returns>
	''' <remarks>No known quotecahr on Oracle > Return original</remarks>
	Public Overrides Function QuoteIdentifier(ByVal identifier As String) As String
		' Identifiers go into SQL unchanged, so table and column names must be valid as
		' unquoted Oracle names. Oracle folds those to upper case, so mixed-case names will
		' not match.
		Return identifier
	End Function

	''' <summary>
	''' returns the non quoted identifier (":true" removes quotes) according to the spces of the default DBMS
	''' </summary>
	''' <param name="identifier">Identfier to be unquoted.</param>
	''' <returns></returns>
	''' <remarks>No known quotechar on Oracle > Return original</remarks>
	Public Overrides Function UnQuoteIdentifier(ByVal identifier As String) As String
		Return identifier
	End Function
	#End Region

	''' <summary>
	''' Returns the currents schema that is definied by the given Item settings.
	''' </summary>
	''' <param name="item">Current portalitem requesting access to the table.</param>
	''' <param name="context">DataContext that holds the possible adaptconfig parameters.</param>
	''' <returns>Plain Parameter that should be passed to the ActivateSchema Method of the given adapter.</returns>
	Public Overrides Function CurrentSchema(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As String
		' The schema is the User Id of the connection string. For example, "User
		' Id=APP;Password=x" gives "APP". Any failure to build or parse the string returns
		' Nothing instead of throwing.
		Dim res As String
		Dim userName As String

		Try
			Dim constr As String
			' The empty prefix reads the item's unprefixed connection settings, not those of a
			' prefixed secondary connection.
			constr = ConnectionString(ProviderName, item, context, "")
			Dim builder As New OracleConnectionStringBuilder(constr)
			userName = builder.UserID
			res = userName

		Catch ex As Exception
			res = Nothing
		End Try

		Return res
	End Function

	Protected Overrides Function CreateFillDataContext() As FillDataContext
		Return New OracleFillDataContext(Me)
	End Function

	Protected Class OracleFillDataContext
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
				' The cast makes a non-Oracle adapter throw here, before it is stored.
				' Handlers are added on every assignment.
				AddHandler CType(value, System.Data.OracleClient.OracleDataAdapter).RowUpdated, AddressOf OnRowUpdated
				AddHandler CType(value, System.Data.OracleClient.OracleDataAdapter).RowUpdating, AddressOf OnRowUpdating
				m_adapter = value
			End Set
		End Property
		#End Region


		''' <summary>
		''' Typed overloads let AddressOf bind to the OracleClient event signatures; both only
		''' forward to the base handlers.
		''' </summary>
		Protected Overloads Sub OnRowUpdating(ByVal sender As Object, ByVal args As System.Data.OracleClient.OracleRowUpdatingEventArgs)
			MyBase.OnRowUpdating(sender, args)
		End Sub
		Protected Overloads Sub OnRowUpdated(ByVal sender As Object, ByVal args As System.Data.OracleClient.OracleRowUpdatedEventArgs)
			MyBase.OnRowUpdated(sender, args)
		End Sub
	End Class
End Class
