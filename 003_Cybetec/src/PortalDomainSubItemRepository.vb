' Repositories read a named configuration sub-item, either from the item they are given or from
' the item of a domain chosen by a scripted setting. PortalReferedSubItemRepository finds the
' sub-item of its type and builds from it through the base class. PortalDomainSubItemRepository
' first evaluates SitesDomainName and looks the domain up. It then builds from the domain's item
' and filters the result with link criteria, which it keeps for PrepNewItem. The small subclasses
' fix the sub-item type, and the user-role one also puts the session's $Identity selector into the
' context's data item before building.
Imports System.Web.Caching
Imports System.Web
Imports System.Collections.Generic

Public Class PortalReferedSubItemRepository
    Inherits PortalReferedRepository

    Private m_subItemType As String

    Public Sub New(ByVal subItemType As String)
        m_subItemType = subItemType
    End Sub

    ''' <summary>
    ''' Returns False when paneItem has no sub-item of the configured type; otherwise builds from
    ''' that sub-item with a context whose item is the sub-item while the data item and pane stay
    ''' those of the caller.
    ''' </summary>
    Public Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As Cybetec.PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        Dim user As IPortalItem = PortalItemHelper.GetSubItem(paneItem, m_subItemType, False, Nothing, Nothing)

        If user IsNot Nothing Then
            Dim newContext As New Cybetec.PortalData.DataContext(context, user, context.DataItem, context.Pane)
            Return MyBase.BuildFromReferedItem(user, newContext, options, errorHandler, 0)
        End If
        Return False
    End Function
End Class
Public Class PortalDomainSubItemRepository
    Inherits PortalReferedSubItemRepository

    Sub New(ByVal subItemType As String)
        MyBase.New(subItemType)
    End Sub

    ''' <summary>
    ''' Editor list: the link-test fields followed by a scriptable choice for the domain name
    ''' setting that BuildFromItem evaluates.
    ''' </summary>
    Public Overrides Function GetAdminFieldList(ByVal item As Cybetec.IPortalItem, ByVal context As Cybetec.PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim ar As New ArrayList
        PortalData.DataCollection.DataLinkTest.AdminFieldList(ar, item, context)
        PortalData.DataCollection.CreateScriptableChoice(ar, item, "SitesDomainName", PortalSites.DataSourceSourceDomainName, context, False, Nothing, False)
        Return ar
    End Function

    ''' <summary>
    ''' Replaced by each BuildFromItem call that finds a known domain, and kept afterwards so
    ''' PrepNewItem can copy its link values into new items.
    ''' </summary>
    Private WithEvents m_criteria As Cybetec.PortalData.DataCollection.DataLinkTest = Nothing

    Public Overrides Function BuildFromItem(ByVal paneItem As Cybetec.IPortalItem, ByVal context As Cybetec.PortalData.DataContext, Optional ByVal options As Cybetec.IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As Cybetec.IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        Dim domainName As String = PortalScript.PortalScriptedValue.EvalToString(paneItem.Value("SitesDomainName"), context, AddressOf Me.OnSelectorChanged, Nothing, Nothing)

        ' An empty name, an unknown domain or a domain without an item all return True with
        ' nothing built.
        If domainName <> "" Then
            Dim domain As PortalSites.DomainInfo = PortalSites.Sites.Domains(domainName)

            If domain IsNot Nothing Then
                Dim domainItem As IPortalItem = domain.DomainItem

                ' Created from the incoming context before the domain item is checked, so it is
                ' replaced even when the build is then skipped.
                m_criteria = New PortalData.DataCollection.DataLinkTest(context)

                If domainItem IsNot Nothing Then
                    ' The base call looks for this repository's sub-item type under the domain
                    ' item; Filter runs after it whatever it returned, and that result is what is
                    ' returned.
                    Dim result As Boolean = MyBase.BuildFromItem(domainItem, context, options, errorHandler)
                    Filter(m_criteria)

                    Return result
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Link values are assigned before the base preparation runs; with no criteria yet, only the
    ''' base preparation happens.
    ''' </summary>
    Public Overrides Sub PrepNewItem(ByVal item As Cybetec.IPortalItem)
        If m_criteria IsNot Nothing Then
            m_criteria.AssignLinkValues(item)
        End If
        MyBase.PrepNewItem(item)
    End Sub

End Class

Public Class PortalDomainUserRepository
    Inherits PortalDomainSubItemRepository

    Sub New()
        MyBase.New("UserConfig")
    End Sub
End Class

Public Class PortalDomainRoleRepository
    Inherits PortalDomainSubItemRepository

    Sub New()
        MyBase.New("RoleConfig")
    End Sub
End Class

Public Class PortalDomainUserRoleRepository
    Inherits PortalDomainSubItemRepository

    Sub New()
        MyBase.New("UserRoleConfig")
    End Sub


    ''' <summary>
    ''' Copies the session's $Identity selector value into a new in-memory item and makes it the
    ''' data item. The domain-name script and the criteria created in the base call therefore
    ''' receive this context, while the context's item stays unchanged.
    ''' </summary>
    Public Overrides Function BuildFromItem(ByVal paneItem As Cybetec.IPortalItem, ByVal context As Cybetec.PortalData.DataContext, Optional ByVal options As Cybetec.IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As Cybetec.IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        Dim identityRepository As New PortalItemRepositoryMemory
        Dim userItem As Cybetec.PortalItemSimple = New PortalItemSimple(identityRepository)

        userItem.Value("Identity") = context.SessionContext.Selectors("$Identity").Value
        Dim userContext As New PortalData.DataContext(context, context.Item, userItem, context.Pane)
        Return MyBase.BuildFromItem(paneItem, userContext, options, errorHandler)
    End Function
End Class

Public Class PortalDomainAuthRepository
    Inherits PortalDomainSubItemRepository

    Sub New()
        MyBase.New("AuthConfig")
    End Sub
End Class

Public Class PortalDomainSelectorRepository
    Inherits PortalDomainSubItemRepository

    Sub New()
        MyBase.New("SelectorConfig")
    End Sub
End Class
