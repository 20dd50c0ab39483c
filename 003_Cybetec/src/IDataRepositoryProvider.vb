''' <summary>
''' A repository that reads its data through a named data provider.
''' </summary>
Public Interface IDataRepositoryProvider
    ReadOnly Property ProviderName() As String
End Interface
