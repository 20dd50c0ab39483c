''' <summary>
''' Supplies the ODBC provider to the shared dataset repository: the factory and provider name it
''' reports, and a fill-data context whose adapter setter connects the ODBC adapter's row-update
''' events to the common handlers in the base context. The base class obtains that context through
''' CreateFillDataContext, so ODBC row updates reach shared code.
''' </summary>
Public Class PortalItemRepositoryDatasetODBC
	Inherits PortalItemRepositoryDatasetCommon

	#Region "New"

	Public Sub New()
		MyBase.New()
	End Sub

	#End Region

	#Region "ProviderFactory"

	Public Overrides ReadOnly Property ProviderFactory() As System.Data.Common.DbProviderFactory
		Get
			Return System.Data.Odbc.OdbcFactory.Instance
		End Get
	End Property

	#End Region

	#Region "ProviderName"
	Public Overrides ReadOnly Property ProviderName() As String
		Get
			Return "System.Data.Odbc"
		End Get
	End Property
	#End Region

	Protected Overrides Function CreateFillDataContext() As FillDataContext
		Return New OdbcFillDataContext(Me)
	End Function

	Protected Class OdbcFillDataContext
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
				' The value must be an OdbcDataAdapter or the cast throws. The typed events accept
				' only handlers with Odbc argument types, which is why the overloads below exist.
				AddHandler CType(value, System.Data.Odbc.OdbcDataAdapter).RowUpdated, AddressOf OnRowUpdated
				AddHandler CType(value, System.Data.Odbc.OdbcDataAdapter).RowUpdating, AddressOf OnRowUpdating
				m_adapter = value
			End Set
		End Property
		#End Region


		Protected Overloads Sub OnRowUpdating(ByVal sender As Object, ByVal args As System.Data.Odbc.OdbcRowUpdatingEventArgs)
			MyBase.OnRowUpdating(sender, args)
		End Sub
		Protected Overloads Sub OnRowUpdated(ByVal sender As Object, ByVal args As System.Data.Odbc.OdbcRowUpdatedEventArgs)
			MyBase.OnRowUpdated(sender, args)
		End Sub
	End Class
End Class
