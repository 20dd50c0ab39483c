''' <summary>
''' Options for building a repository from a pane item (IPortalItemRepository.BuildOptions).
''' </summary>
<Flags()> _
Public Enum RepositoryBuildFlags As Integer
    AllItems = 0
    ''' <summary>
    ''' Only the setting names (the schema) are read, no items.
    ''' </summary>
    NoItems = 1
    Cachable = 2
    ResetCache = 4
    ReadOnlyItems = 8
    EnsureUniqueIDs = 16
End Enum
