Public Class PortalRoleListConfigPane
    Inherits PortalDomainListConfigPane

    ' data source properties
    Public Shared ReadOnly DataSourceSourceRoleID As New FieldDescriptor(FieldGroups.DataSourceSource, "Role ID", 100)
    Public Shared ReadOnly DataSourceSourceRoleName As New FieldDescriptor(FieldGroups.DataSourceSource, "Role Name", 100)

    ' override the admin field list and add data source setting field choices for an _empty_ collection
    ' so that the user can select them when first configuring the pane
    Default Public Overrides ReadOnly Property Pane_GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList
        Get
            Dim fields As IList = MyBase.Pane_GetAdminFieldList(context)
            ' RepositoryBuildFlags.NoItems builds the collection without loading any items.
            Dim collection As PortalData.DataCollection = PortalData.DataCollection.CreateCollection(context.Item, context, Nothing, Nothing, RepositoryBuildFlags.NoItems, Nothing)
            ' Both role choices share this one collection, and they are appended after the base
            ' class fields, so the base fields keep their order.
            fields.Add(New PortalFieldSettingChoice(context.Item, "RoleIDSetting", DataSourceSourceRoleID, collection, False, True))
            fields.Add(New PortalFieldSettingChoice(context.Item, "RoleNameSetting", DataSourceSourceRoleName, collection, False, True))

            Return fields
        End Get
    End Property

End Class
