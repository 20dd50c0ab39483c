' Configuration panes for a domain keep the context they are given in PaneContext and answer
' GetAdminFieldList with field editors for their item, while AdminChanged returns False in each.
' The first pane also signs users in. Login puts the supplied credentials into a temporary
' in-memory item and builds the repository configured on the pane item against it. When that finds
' a match, Login runs the shared sign-in action on a copy of the match. Its admin list builds the
' same repository from bracketed tokens, so the sign-in action can add editors for the login
' fields.
Imports System.Web.HttpApplication

Public Class PortalDomainAuthConfigPane
    Implements IPortalItemControl, IPortalAdminableControl, IPortalAuthProvider

    ''' <summary>
    ''' Backing field for PaneContext; only the property setter assigns it, and AdminControls reads
    ''' its Item.
    ''' </summary>
    Private m_context As PortalData.DataContext

    ''' <summary>
    ''' Shared descriptors for the two admin fields this pane adds; both sit in the GeneralStarting
    ''' group with distinct third arguments, 100 and 101.
    ''' </summary>
    Public Shared GeneralStartingUseWindows As New FieldDescriptor(FieldGroups.GeneralStarting, "Use Windows Client Identity ", 100)
    Public Shared GeneralStartingIdentity As New FieldDescriptor(FieldGroups.GeneralStarting, "Starting Identity ", 101)

    ''' <summary>
    ''' One sign-in action shared by every instance; Login performs it and AdminControls asks it for
    ''' its field editors, so both paths go through the same action.
    ''' </summary>
    Private Shared m_signinAction As New PortalAction("Signin", FieldGroups.ActionSignin)

    ''' <summary>
    ''' Returns the user name passed in when the configured repository yields at least one item for
    ''' these credentials, otherwise Nothing; the sign-in action only runs in the success case.
    ''' </summary>
    Public Function Login(ByVal context As Cybetec.PortalData.DataContext, ByVal UserName As String, ByVal Password As String, ByVal Remember As Boolean) Implements Cybetec.IPortalAuthProvider.Login

        ' The credentials and the site and domain names go into a throwaway in-memory item that
        ' becomes the data item of the lookup context, so the repository built from the pane item
        ' is evaluated against them.
        Dim LoginMemory As New PortalItemRepositoryMemory
        Dim LoginSimple As New PortalItemSimple(loginMemory)

        LoginSimple("UserName") = UserName
        LoginSimple("Password") = Password
        LoginSimple("SiteName") = context.Site.SiteInfo.Name
        LoginSimple("DomainName") = context.Site.SiteInfo.Domain.Name
        ' Remember is stored as text here, e.g. True becomes "True"; after a match it is set again
        ' as a Boolean on the cloned item.
        LoginSimple("Remember") = CStr(Remember)

        Dim LoginContext As PortalData.DataContext

        ' The lookup context passes Nothing for the pane, unlike the sign-in context built later,
        ' which passes context.Pane.
        LoginContext = New Cybetec.PortalData.DataContext(context, context.Item, LoginSimple, Nothing)
        Dim LoginRepository As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(context.Item, LoginContext)

        ' A repository that can't be built and an empty result both fall through to return
        ' Nothing.
        If LoginRepository IsNot Nothing Then
            Dim CommonSettings As IList = LoginRepository.GetCommonSettings

            If LoginRepository.Count > 0 Then
                ' Only the first found item is used; a fresh item on the same memory repository
                ' receives a copy of its settings and replaces the credentials item.
                LoginSimple = New PortalItemSimple(loginMemory)
                'Step One: Clone user settings from found item
                PortalItemHelper.CloneSettings(LoginSimple, LoginRepository.Item(0))
                LoginSimple.ItemSettings.SetSetting("Remember", Remember)
                'Step Two: Create context and item for admin work
                LoginContext = New Cybetec.PortalData.DataContext(context, context.Item, LoginSimple, context.Pane)
                'Step Three: Authenticate
                m_signinAction.PerformAction(LoginContext, Nothing, False, False)
                ' Returns the name as typed, not a value read from the found item.
                Return UserName
            End If
        End If

        Return Nothing
    End Function

    Public Property PaneContext() As Cybetec.PortalData.DataContext Implements Cybetec.IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As Cybetec.PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    ''' <summary>
    ''' Assembles, in order: the Windows-identity flag, the scriptable starting-identity choice, the
    ''' editors for the pane item evaluated against a token login item, and finally the sign-in
    ''' action's editors when the login repository can be built.
    ''' </summary>
    Default Public ReadOnly Property AdminControls(ByVal context As Cybetec.PortalData.DataContext) As System.Collections.ArrayList Implements Cybetec.IPortalAdminableControl.GetAdminFieldList
        Get
            Dim result As New ArrayList
            result.add(New PortalFieldBoolean(context.Item, "IdentityUseWindows", GeneralStartingUseWindows))
            PortalData.DataCollection.CreateScriptableChoice(result, context.Item, "IdentityStarting", GeneralStartingIdentity, context)

            'Create FieldEditors for signin action
            Dim LoginMemory As New PortalItemRepositoryMemory("UserName", "Password", "SiteName", "DomainName", "Remember")
            Dim LoginSimple As New PortalItemSimple(loginMemory)

            ' Each value is its own field name in brackets, e.g. UserName holds "[UserName]", so
            ' editors built against this item see tokens rather than real credentials.
            LoginSimple("UserName") = "[UserName]"
            LoginSimple("Password") = "[Password]"
            LoginSimple("SiteName") = "[SiteName]"
            LoginSimple("DomainName") = "[DomainName]"
            LoginSimple("Remember") = "[Remember]"

            Dim LoginContext As PortalData.DataContext
            LoginContext = New Cybetec.PortalData.DataContext(context, context.Item, LoginSimple, context.Pane)
            ' Reads the item from the stored PaneContext, not from the context argument, so
            ' PaneContext must be assigned before the list is requested.
            result.AddRange(PortalData.DataCollection.GetAdminFieldList(PaneContext.Item, LoginContext))

            'Create signin actions FieldEditors for login fields
            LoginContext = New Cybetec.PortalData.DataContext(context, context.Item, LoginSimple, Nothing)
            Dim LoginRepository As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(context.Item, LoginContext)

            If LoginRepository IsNot Nothing Then
                ' The repository's common setting names plus Remember become the fields of a new
                ' in-memory repository, e.g. common settings UserName and Password give fields
                ' UserName, Password and Remember.
                Dim CommonSettings As New ArrayList(LoginRepository.GetCommonSettings)

                CommonSettings.Add("Remember")

                LoginMemory = New PortalItemRepositoryMemory(CommonSettings.ToArray(GetType(String)))
                Dim LoginCollection As PortalData.DataCollection = PortalData.DataCollection.CreateCollection(LoginMemory, context.Item)

                ' The dummy item gives the sign-in action a data item whose fields match that
                ' collection; when the repository can't be built no sign-in editors are added.
                Dim LoginDummyItem As IPortalItem = LoginMemory.CreateItem("_DummyItem")

                LoginContext = New Cybetec.PortalData.DataContext(context, context.Item, LoginDummyItem, context.Pane)
                m_signinAction.GetAdminFieldList(result, LoginContext, LoginCollection)
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Always reports no change.
    ''' </summary>
    Public Function AdminChanged() As Boolean Implements Cybetec.IPortalAdminableControl.AdminChanged
        Return False
    End Function
End Class

''' <summary>
''' Admin-only pane: a selector list field plus the pane item's editors evaluated against a token
''' Identity item.
''' </summary>
Public Class PortalDomainSelectorConfigPane
    Implements IPortalItemControl, IPortalAdminableControl

    Private m_context As PortalData.DataContext

    Public Shared DataSourceSourceSelectors As New FieldDescriptor(FieldGroups.DataSourceSource, "Selector Fields", 100)

    Public Property PaneContext() As PortalData.DataContext Implements Cybetec.IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Default Public ReadOnly Property AdminControls(ByVal context As Cybetec.PortalData.DataContext) As System.Collections.ArrayList Implements Cybetec.IPortalAdminableControl.GetAdminFieldList

        Get
            Dim result As New ArrayList
            result.add(New PortalField(context.Item, "SelectorList", DataSourceSourceSelectors))

            Dim IdentityMemory As New PortalItemRepositoryMemory("Identity")
            Dim IdentitySimple As New PortalItemSimple(identityMemory)

            ' Identity holds the token "[Identity]" while the editors are built, rather than a
            ' real identity.
            IdentitySimple.ItemSettings.SetSetting("Identity", "[Identity]")
            Dim IdentityContext As New PortalData.DataContext(context, context.Item, IdentitySimple, context.Pane)
            ' Like the first pane, this reads PaneContext.Item, so PaneContext must be set before
            ' the list is requested.
            result.AddRange(PortalData.DataCollection.GetAdminFieldList(PaneContext.Item, IdentityContext))

            Return result
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements Cybetec.IPortalAdminableControl.AdminChanged
        Return False
    End Function

End Class

''' <summary>
''' Adds the Identity-token editors first, then two choices that pick which settings hold the role
''' ID and the role name.
''' </summary>
Public Class PortalDomainUserRoleConfigPane
    Implements IPortalItemControl, IPortalAdminableControl

    Private m_context As PortalData.DataContext

    Public Shared DataSourceSourceRoleID As New FieldDescriptor(FieldGroups.DataSourceSource, "Role ID", 100)
    Public Shared DataSourceSourceRoleName As New FieldDescriptor(FieldGroups.DataSourceSource, "Role Name", 100)

    Public Property PaneContext() As PortalData.DataContext Implements Cybetec.IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Default Public ReadOnly Property AdminControls(ByVal context As Cybetec.PortalData.DataContext) As System.Collections.ArrayList Implements Cybetec.IPortalAdminableControl.GetAdminFieldList
        Get
            Dim result As New ArrayList

            'Create FieldEditors for local Item
            Dim IdentityMemory As New PortalItemRepositoryMemory("Identity")
            Dim IdentitySimple As New PortalItemSimple(identityMemory)

            IdentitySimple.ItemSettings.SetSetting("Identity", "[Identity]")
            Dim IdentityContext As New PortalData.DataContext(context, context.Item, IdentitySimple, context.Pane)
            result.AddRange(PortalData.DataCollection.GetAdminFieldList(PaneContext.Item, IdentityContext))

            'Create FieldEditors for Selectable Roles (in Domain)
            Dim RoleCollection As PortalData.DataCollection = PortalData.DataCollection.CreateCollection(context.Item, context)
            result.add(New PortalFieldSettingChoice(context.Item, "RoleIDSetting", DataSourceSourceRoleID, RoleCollection))
            result.add(New PortalFieldSettingChoice(context.Item, "RoleNameSetting", DataSourceSourceRoleName, RoleCollection))

            Return result
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements Cybetec.IPortalAdminableControl.AdminChanged
        Return False
    End Function
End Class

''' <summary>
''' Returns an empty admin list, so this pane contributes no editors.
''' </summary>
Public Class PortalDomainSitePane
    Implements IPortalItemControl, IPortalAdminableControl

    Private m_context As PortalData.DataContext

    Public Property PaneContext() As PortalData.DataContext Implements Cybetec.IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property

    Default Public ReadOnly Property AdminControls(ByVal context As Cybetec.PortalData.DataContext) As System.Collections.ArrayList Implements Cybetec.IPortalAdminableControl.GetAdminFieldList
        Get
            Dim result As New ArrayList

            Return result
        End Get
    End Property

    Public Function AdminChanged() As Boolean Implements Cybetec.IPortalAdminableControl.AdminChanged
        Return False
    End Function

End Class
