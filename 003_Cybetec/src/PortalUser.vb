Imports System.Web
Imports System.Web.Security
Imports System.Security.Principal
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data.SqlClient

Public Class PortalUser
    ''' <summary>
    ''' Identity name GetEntryIdentity returns when the security domain supplies no other starting
    ''' identity; IsInRole treats it as a guest because its lowercased form equals "guest".
    ''' </summary>
    Const GuestAccountName As String = "Guest"

    ''' <summary>
    ''' Decides one role token against the current request user. Matching against the identity and
    ''' the keywords "user", "guest" and "everyone" is case-insensitive, while the "owner" check and
    ''' the final principal lookup use the role as passed. recurseCheck is 0 on a top-level call and
    ''' 1 while an item's owner list is being expanded.
    ''' </summary>
    Private Shared Function IsInRole(ByVal role As String, ByVal item As IPortalItem, _
            ByVal recurseCheck As Integer) As Boolean
        Dim lRole As String = role.ToLower
        Dim lIdentity As String = HttpContext.Current.User.Identity.Name.ToLower

        ' "user" is the inverse of guest. Identity "Guest" lowercases to "guest", so the inner
        ' guest check matches and "user" is False; identity "alice" without a guest role gives
        ' True.
        If lRole = "user" Then
            Return Not IsInRole("guest", item, recurseCheck)
        ElseIf lRole = lIdentity OrElse _
            (lRole = "guest" And lIdentity = "") OrElse _
            lRole = "everyone" Then
            Return True
        End If

        ' in this case we will break the recursion check since the value should be numerical
        If role = "owner" Then
            ' The item's "owner" value is itself a semicolon-separated role list such as
            ' "alice;editors". It is checked through IsInRoles with recurseCheck raised to 1, so
            ' an "owner" token inside it is not expanded again. An owner value of "owner" is
            ' skipped outright.
            Dim owner As String = item.Value("owner")
            If recurseCheck = 0 AndAlso owner IsNot Nothing AndAlso Not owner = "" AndAlso owner <> "owner" AndAlso IsInRoles(owner, item, recurseCheck + 1) Then
                Return True
            End If
        End If

        ' Last resort is the role list on HttpContext.Current.User, which Authenticate sets as a
        ' GenericPrincipal built from the resolved roles.
        If role IsNot Nothing AndAlso role <> "" AndAlso HttpContext.Current.User.IsInRole(role) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True as soon as any token matches. Tokens are split on ";" and trimmed, so "admin; editors"
    ''' tests "admin" and then "editors". An empty string yields one empty token, which matches only
    ''' when the current identity name is also empty.
    ''' </summary>
    Shared Function IsInRoles(ByVal roles As String, ByVal item As IPortalItem, _
            Optional ByVal recurseCheck As Integer = 0) As Boolean
        Dim role As String

        For Each role In roles.Split(";")
            If IsInRole(role.Trim, item, recurseCheck) Then
                Return True
            End If
        Next

        Return False
    End Function

    ' Refactoring: these methods were added to the PortalUser class as part of security refactoring (to change scope from global to security domain)
    Private Shared ReadOnly Property CybetecCookieName() As String
        Get
            ' Prefix for the auth cookie, scoped by application path. ApplicationPath "/Portal"
            ' gives "cybetecauth_portal_", and callers append the security domain name, for
            ' example "cybetecauth_portal_Main". At the site root, "/" gives "cybetecauth__".
            Return "cybetecauth_" & HttpContext.Current.Request.ApplicationPath.Substring(1).ToLower() & "_"
        End Get
    End Property

    Private Shared ReadOnly Property CybetecRolesCookieName() As String
        Get
            ' Same scheme for the roles cookie, so the two cookies for one application and domain
            ' differ only in their prefix.
            Return "cybetecroles_" & HttpContext.Current.Request.ApplicationPath.Substring(1).ToLower() & "_"
        End Get
    End Property

    ''' <summary>
    ''' Writes the identity ticket that Authenticate reads back. Ticket lifetime is in minutes:
    ''' 525600 is 365 days for a remembered login, and 10000 is about 6.9 days otherwise. Only the
    ''' persistent case gives the cookie an expiry, so the other lasts for the browser session.
    ''' </summary>
    Public Shared Sub SetAuthCookie(ByVal context As PortalData.DataContext, ByVal identityName As String, ByVal persist As Boolean)
        Dim authCookie As New HttpCookie(CybetecCookieName & context.SessionContext.SecurityDomain.Name)
        Dim authTicket As New FormsAuthenticationTicket(identityName, persist, If(persist, 525600, 10000))
        Dim strEncryptedTicket As String = FormsAuthentication.Encrypt(authTicket)

        ' Logout sets the same "/" path, so its expired cookie replaces this one.
        authCookie.Path = "/"
        authCookie.Value = strEncryptedTicket
        If persist Then authCookie.Expires = Now.AddYears(1)

        HttpContext.Current.Response.Cookies.Add(authCookie)
    End Sub

    ''' <summary>
    ''' Caches role names in an encrypted ticket so later requests can skip GetRoles. Authenticate
    ''' discards this ticket once it expires or once its name differs from the current identity.
    ''' </summary>
    Public Shared Sub SetRolesCookie(ByVal context As PortalData.DataContext, ByVal identityName As String, ByVal roles As String())
        Dim userData As String = ""

        If Not roles Is Nothing Then
            ' Roles are joined with ";" and Authenticate splits on the same character, so a role
            ' name containing ";" comes back as two roles.
            userData = Join(roles, ";")
        End If

        ' Version 1 ticket, valid one hour from now, non-persistent, with the role list as user
        ' data. The cookie gets no Expires, so it also ends with the browser session.
        Dim authTicket As New _
           FormsAuthenticationTicket(1, _
                                     identityName, _
                                     DateTime.Now, _
                                     DateTime.Now.AddHours(1), _
                                     False, _
                                     userData)
        Dim strEncryptedTicket As String = _
           FormsAuthentication.Encrypt(authTicket)
        Dim faCookie As HttpCookie = _
           New HttpCookie(CybetecRolesCookieName & context.SessionContext.SecurityDomain.Name)

        faCookie.Value = strEncryptedTicket
        faCookie.Path = "/"
        System.Web.HttpContext.Current.Response.Cookies.Add(faCookie)
    End Sub

    ' Refactoring: used only as a default in CosmoAuthModule (will be removed)
    Public Shared Sub Authenticate(ByVal context As PortalData.DataContext)
        ' Starts from whatever identity the host already placed on the request. It reads the auth
        ' cookie (forceIdentity False) and writes a new one when none is valid (createCookie
        ' True).
        If HttpContext.Current.User IsNot Nothing Then
            Authenticate(context, HttpContext.Current.User.Identity, False, True)
        Else
            Authenticate(context, Nothing, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Resolves the identity for a visitor without a valid auth ticket, using the security domain's
    ''' "AuthConfig" subitem. Without a domain, a domain item or that subitem, or when every
    ''' configured option yields nothing, the result is "Guest".
    ''' </summary>
    Public Shared Function GetEntryIdentity(ByVal context As PortalData.DataContext) As String
        ' check for a login entry page configuration (definitive by domain)
        Dim domain As PortalSites.DomainInfo = context.SessionContext.SecurityDomain

        If domain IsNot Nothing Then
            Dim domainItem As IPortalItem = domain.DomainItem

            If domainItem IsNot Nothing Then
                Dim entryAuthItem As IPortalItem = PortalItemHelper.GetSubItem(domainItem, "AuthConfig", False, Nothing, Nothing)

                ' When IdentityUseWindows is set and the host has already authenticated a named
                ' user, that name wins over IdentityStarting.
                If entryAuthItem IsNot Nothing Then
                    ' check for a windows identity
                    If HttpContext.Current.User IsNot Nothing AndAlso HttpContext.Current.User.Identity IsNot Nothing AndAlso HttpContext.Current.User.Identity.Name <> "" _
                            AndAlso entryAuthItem.ItemSettings.GetBooleanSetting("IdentityUseWindows", False) Then
                        Return HttpContext.Current.User.Identity.Name
                    End If

                    ' IdentityStarting is a portal script expression evaluated in the caller's
                    ' context; an empty result falls through to the Guest account.
                    Dim entryIdentity As String = entryAuthItem.Value("IdentityStarting")

                    If entryIdentity <> "" Then
                        entryIdentity = PortalScript.PortalScriptedValue.EvalToString(entryIdentity, context, Nothing, Nothing, Nothing)
                        If entryIdentity <> "" Then Return entryIdentity
                    End If
                End If
            End If
        End If

        Return GuestAccountName
    End Function

    ' this method gets identity/role info to a user; the base of the determination is the presence of a cookie info associated with an HttpContext
    Public Shared Sub Authenticate(ByVal context As PortalData.DataContext, _
                                ByVal identity As IIdentity, _
                                ByVal forceIdentity As Boolean, ByVal createCookie As Boolean)

        ' Builds the request principal in two stages. The identity comes from the domain auth
        ' cookie, or else from the given identity or GetEntryIdentity. The roles come from the
        ' roles cookie while it still matches that identity, or else from GetRoles.
        Dim authTicket As FormsAuthenticationTicket = Nothing
        Dim authValue As String
        Dim resetRoles As Boolean = False
        Dim authCookie As HttpCookie = Nothing

        ' With forceIdentity, authCookie stays Nothing, so the passed identity is used even when
        ' the request still carries an older ticket for someone else.
        If Not forceIdentity Then authCookie = HttpContext.Current.Request.Cookies(CybetecCookieName & context.SessionContext.SecurityDomain.Name)

        If authCookie Is Nothing OrElse authCookie.Value = "" Then
            ' if no login status info is present, set or create an authentication status
            If Not identity Is Nothing AndAlso identity.Name <> "" Then
                authValue = identity.Name
            Else
                authValue = GetEntryIdentity(context)
            End If

            ' Clearing authCookie marks that no valid ticket was read, which the cookie-writing
            ' check below relies on.
            authCookie = Nothing

        Else
            ' if there is an authentication status, validate the ticket/cookie
            ' check for signed identity

            Try
                ' get the identity from the cookie
                authTicket = FormsAuthentication.Decrypt(authCookie.Value)
                ' An expired ticket is handled like an undecryptable one: the thrown exception
                ' lands in the catch, which falls back to the entry identity.
                If authTicket.Expired Then Throw New HttpException("Ticket expired")

                authValue = authTicket.Name
            Catch
                ' if the ticket doesn't decrypt or has expired, then set directly to a guest account
                authTicket = Nothing

                authValue = GetEntryIdentity(context)

                ' so we don't assume an auth cookie was created
                authCookie = Nothing
            End Try
        End If

        ' A new non-persistent ticket is written only when no valid one was read. A valid incoming
        ' cookie is left alone, so its original lifetime is kept.
        If authCookie Is Nothing And createCookie Then SetAuthCookie(context, authValue, False)

        ' The caller's identity object is kept only when its name already equals the resolved
        ' name; otherwise a GenericIdentity replaces it, so the principal always carries
        ' authValue.
        If identity Is Nothing OrElse identity.Name <> authValue Then
            identity = New GenericIdentity(authValue)
        End If
        resetRoles = False
        ' authTicket is reused below for the roles ticket, so the auth ticket is dropped here.
        authTicket = Nothing

        Dim rolesList As String() = Nothing
        Dim rolesCookie As HttpCookie = HttpContext.Current.Request.Cookies(CybetecRolesCookieName & context.SessionContext.SecurityDomain.Name)

        ' A missing or empty roles cookie forces a fresh lookup.
        If rolesCookie Is Nothing Then
            resetRoles = True
        ElseIf rolesCookie.Value = "" Then
            resetRoles = True
        End If

        If Not resetRoles Then
            Try
                authTicket = FormsAuthentication.Decrypt(rolesCookie.Value)

                ' Cached roles are reused only while the ticket is unexpired and, for a named
                ' identity, was issued to that same name. Signing in as a different user therefore
                ' reloads roles.
                resetRoles = authTicket.Expired OrElse ((Not identity Is Nothing AndAlso identity.Name <> "") AndAlso authTicket.Name <> identity.Name)
            Catch
                resetRoles = True
            End Try
        End If

        If resetRoles Then
            ' GetRoles returns Nothing on any failure and may return an empty array. Neither is
            ' cached, so the lookup repeats on the next request.
            rolesList = GetRoles(context, authValue)
            If rolesList IsNot Nothing AndAlso rolesList.Length > 0 Then SetRolesCookie(context, authValue, rolesList)
        Else
            If Not authTicket Is Nothing Then
                ' Splitting on ";" reverses the Join in SetRolesCookie; empty user data gives a
                ' single empty role.
                rolesList = authTicket.UserData.Split(";")
            End If
        End If

        HttpContext.Current.User = New GenericPrincipal(identity, rolesList)

        ' The same list is also published in the per-request Items under "Roles".
        HttpContext.Current.Items("Roles") = rolesList

    End Sub

    ''' <summary>
    ''' Builds the user repository for the current security domain. A throwaway in-memory item
    ''' carries the domain name as SitesDomainName and is used both as the source item and as the
    ''' context item for an all-items build.
    ''' </summary>
    Shared Function GetUsers(ByVal context As PortalData.DataContext) As PortalDomainUserRepository
        Dim userRepository As New PortalDomainUserRepository
        Dim userItem As IPortalItem = New PortalItemRepositoryMemory().CreateItem("Temp")

        userItem.Value("SitesDomainName") = context.SessionContext.SecurityDomain.Name

        Dim userContext As New PortalData.DataContext(context, userItem, Nothing, Nothing)

        userRepository.BuildFromItem(userItem, userContext, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems), Nothing)

        Return userRepository
    End Function

    ''' <summary>
    ''' Resolves role names in priority order: the built-in superadmin list, then the domain's
    ''' RoleConfig and UserRoleConfig subitems, then LoginRolesQuery from app settings. Any
    ''' exception makes the result Nothing.
    ''' </summary>
    Shared Function GetRoles(ByVal context As PortalData.DataContext, ByVal identityName As String) As String()
        Try
            ' Matched case-insensitively; returns a fixed list with no lookup.
            If identityName.ToLower = "superadmin" Then
                Return New String() {"superadmin", "admin", "usersadmin", "rolesadmin", "securityadmin", "author"}
            End If

            Dim domain As PortalSites.DomainInfo = context.SessionContext.SecurityDomain

            If domain IsNot Nothing Then
                Dim domainItem As IPortalItem = domain.DomainItem

                If domainItem IsNot Nothing Then
                    Dim rolesItem As IPortalItem = PortalItemHelper.GetSubItem(domainItem, "RoleConfig", False, Nothing, Nothing)
                    Dim userRolesItem As IPortalItem = PortalItemHelper.GetSubItem(domainItem, "UserRoleConfig", False, Nothing, Nothing)

                    ' Both config subitems must exist. If either is missing, or either repository
                    ' fails to build, control falls through to the configured SQL query.
                    If Not rolesItem Is Nothing AndAlso Not userRolesItem Is Nothing Then
                        Dim userRolesRepo As New PortalItemRepositoryMemory
                        Dim userItem As New PortalItemSimple(userRolesRepo)

                        ' The identity reaches the repository build through a separate item passed
                        ' as the data context's third argument.
                        userItem.ItemSettings.SetSetting("Identity", identityName)

                        Dim userContext As PortalData.DataContext = New PortalData.DataContext(context, userRolesItem, userItem, Nothing)
                        Dim repoUserRoles As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(userRolesItem, userContext, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems))

                        If Not repoUserRoles Is Nothing Then
                            Dim authorizedRoles As New ArrayList
                            ' UserRoleConfig defaults to the ID field "RoleID" and to no role-name
                            ' field.
                            Dim userRoleSetting As String = userRolesItem.Value("RoleIDSetting", "RoleID")
                            Dim userRoleNameSetting As String = userRolesItem.Value("RoleNameSetting", "")

                            ' When a role-name field is configured and listed in the repository's
                            ' common settings, names are read straight from each user-role row
                            ' with no join. This path adds no "guest" default, so a user without
                            ' rows gets an empty array.
                            If userRoleNameSetting <> "" AndAlso repoUserRoles.GetCommonSettings.Contains(userRoleNameSetting) Then
                                Dim userRoleItem As IPortalItem

                                For Each userRoleItem In repoUserRoles
                                    authorizedRoles.Add(userRoleItem.Value(userRoleNameSetting))
                                Next
                                Return CType(authorizedRoles.ToArray(GetType(String)), String())
                            End If

                            ' Otherwise role names come from joining user-role rows to RoleConfig
                            ' rows on ID. A user-role row with RoleID 3 adds the RoleName of every
                            ' role row whose RoleID is also 3.
                            Dim roleContext As PortalData.DataContext = New PortalData.DataContext(context, rolesItem)
                            Dim repoRoles As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(rolesItem, roleContext, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems))
                            Dim roleIDSetting As String = rolesItem.Value("RoleIDSetting", "RoleID")
                            Dim roleNameSetting As String = rolesItem.Value("RoleNameSetting", "RoleName")

                            If Not repoRoles Is Nothing Then
                                Dim userRoleItem As IPortalItem

                                For Each userRoleItem In repoUserRoles
                                    Dim roleItem As IPortalItem

                                    For Each roleItem In repoRoles
                                        If roleItem.Value(roleIDSetting) = userRoleItem.Value(userRoleSetting) Then
                                            authorizedRoles.Add(roleItem.Value(roleNameSetting))
                                        End If
                                    Next
                                Next

                                ' Unlike the direct path, an empty join result becomes {"guest"}.
                                If authorizedRoles.Count = 0 Then authorizedRoles.Add("guest")
                                Return CType(authorizedRoles.ToArray(GetType(String)), String())
                            End If
                        End If
                    End If
                End If
            End If

            ' Fallback query from app settings. The {identity} placeholder receives the name with
            ' single quotes doubled, so a'b becomes a''b. A missing query setting makes Replace
            ' throw, which ends in the catch and returns Nothing.
            Dim query As String = ConfigurationManager.AppSettings("LoginRolesQuery")
            Dim connString As String = ConfigurationManager.AppSettings("LoginRolesConnection")
            query = query.Replace("{identity}", Replace(identityName, "'", "''"))

            Dim reader As PortalDB.PortalDBReader = New PortalDB.PortalDBReader(query, connString)

            Dim result As New ArrayList

            Try
                ' Each row contributes its first column as a role name; the reader is closed even
                ' if reading throws.
                While reader.reader.Read
                    result.Add(reader.reader.Item(0))
                End While
            Finally
                reader.Close()
            End Try

            ' No rows gives {"guest"}.
            If result.Count = 0 Then result.Add("guest")
            Return CType(result.ToArray(GetType(String)), String())

        Catch SQLx As SqlException

        Catch x As Exception
        End Try

        ' Reached only through one of the catches, since every path inside the Try returns.
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the session selectors for an identity and reports page or site redirects through
    ''' redirSite and redirPage, which stay untouched when nothing sets them. The source is the
    ''' domain's SelectorConfig subitem, or else LoginSelectorsQuery. Returns False only on an
    ''' exception.
    ''' </summary>
    Shared Function GetSelectors(ByVal context As PortalData.DataContext, ByVal identityName As String, ByVal selectors As PortalSelectorList, ByRef redirSite As String, ByRef redirPage As String) As Boolean
        Try
            ' Culture is cleared first and stays empty unless a selector source sets it again.
            selectors("Culture").Value = ""

            ' resolve any configuration for selectors; if not configured go to the database

            ' check for a login entry page configuration (definitive by domain)
            Dim domain As PortalSites.DomainInfo = context.SessionContext.SecurityDomain

            If domain IsNot Nothing Then
                Dim domainItem As IPortalItem = domain.DomainItem

                If domainItem IsNot Nothing Then
                    Dim selectorsConfig As IPortalItem = PortalItemHelper.GetSubItem(domainItem, "SelectorConfig", False, Nothing, Nothing)

                    If selectorsConfig IsNot Nothing Then
                        Dim userItemRepo As New PortalItemRepositoryMemory
                        Dim teUserItem As New PortalItemSimple(userItemRepo)

                        teUserItem.ItemSettings.SetSetting("Identity", identityName)

                        ' As in GetRoles, the identity is carried by a separate item in the
                        ' context used to build the selector repository.
                        Dim userContext As PortalData.DataContext = New PortalData.DataContext(context, selectorsConfig, teUserItem, Nothing)
                        Dim repoSubitems As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(selectorsConfig, userContext, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems))
                        Dim selectorList As String = selectorsConfig.Value("SelectorList")

                        If Not repoSubitems Is Nothing Then
                            Dim selectorDescriptor As New List(Of NameValue)
                            Dim entry As String

                            ' An empty or "*" SelectorList maps each common setting to the
                            ' expression "{name}".
                            If selectorList = "" OrElse selectorList = "*" Then
                                For Each entry In repoSubitems.GetCommonSettings
                                    selectorDescriptor.Add(New NameValue(entry, "{" & entry & "}"))
                                Next
                            Else
                                ' now we process the selector list
                                Dim entrySettings As String()

                                ' A comma list of "name" or "name=expression" entries:
                                ' "page={StartPage},Region" yields ("page","{StartPage}") and
                                ' ("Region","{Region}"). Only the first two parts of an "=" split
                                ' are used, and entries are not trimmed.
                                For Each entry In selectorList.Split(",")
                                    If entry.Contains("=") Then
                                        entrySettings = entry.Split("=")
                                        selectorDescriptor.Add(New NameValue(entrySettings(0), entrySettings(1)))
                                    Else
                                        selectorDescriptor.Add(New NameValue(entry, "{" & entry & "}"))
                                    End If
                                Next
                            End If

                            Dim item As IPortalItem

                            ' Rows are evaluated in order, each in its own context, so a later row
                            ' overwrites a selector or redirect that an earlier row set.
                            For Each item In repoSubitems
                                Dim selectorContext As PortalData.DataContext = New PortalData.DataContext(userContext, userContext.Item, item)
                                Dim selectorDescriptorItem As NameValue

                                For Each selectorDescriptorItem In selectorDescriptor
                                    Dim entryName As String
                                    Dim entryValue As Object = Nothing
                                    Dim evalValue As String = selectorDescriptorItem.Value

                                    ' Selector names are evaluated as script too, so a name can be
                                    ' computed from the row.
                                    entryName = PortalScript.PortalScriptedValue.EvalToString(selectorDescriptorItem.Name, selectorContext, Nothing, Nothing, Nothing)
                                    entryValue = PortalScript.PortalScriptedValue.Eval(evalValue, selectorContext, Nothing, Nothing, Nothing)

                                    ' A leading "!" on the evaluated name switches back to the raw
                                    ' descriptor name without the "!", discarding the evaluated
                                    ' form.
                                    If entryName.StartsWith("!") Then entryName = selectorDescriptorItem.Name.Substring(1)

                                    ' "page" and "site", in any case, go to the ByRef redirect
                                    ' outputs instead of the selectors. An empty name is ignored,
                                    ' and a DBNull value clears the selector.
                                    Select Case entryName.ToLower
                                        Case "page"
                                            redirPage = entryValue
                                        Case "site"
                                            redirSite = entryValue
                                        Case ""
                                        Case Else
                                            If TypeOf entryValue Is DBNull Then
                                                selectors(entryName).Value = Nothing
                                            Else
                                                selectors(entryName).Value = entryValue
                                            End If
                                    End Select
                                Next
                            Next

                            ' True even when the repository had no rows; the SQL fallback is then
                            ' not consulted.
                            Return True
                        End If
                    End If
                End If
            End If

            ' get the selector info to use to populate selectors
            Dim query As String = ConfigurationManager.AppSettings("LoginSelectorsQuery")
            Dim connString As String = ConfigurationManager.AppSettings("LoginSelectorsConnection")

            ' With no selector query configured, the method returns True having changed only
            ' Culture.
            If query <> "" Then
                query = query.Replace("{identity}", Replace(identityName, "'", "''"))

                Dim reader As PortalDB.PortalDBReader

                reader = New PortalDB.PortalDBReader(query, connString)

                Try
                    ' Only the first row is read. Each column name becomes a selector name and the
                    ' column's value becomes its value.
                    If reader.reader.Read() Then
                        Dim i As Integer

                        For i = 0 To reader.reader.FieldCount - 1
                            selectors(reader.reader.GetName(i)).Value = reader.reader.Item(i)
                        Next
                    End If

                    Return True
                Finally
                    reader.Close()
                End Try
            End If
        Catch SQLx As SqlException
            Return False
        Catch x As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Creates the scriptable choice field for a hash-expression setting. Its evaluation item
    ''' exposes the same four fields that HashPassword sets (Password, SiteName, DomainName, Salt),
    ''' so an expression chosen here evaluates against the same names.
    ''' </summary>
    Public Shared Function AddHashPasswordFields(ByVal fieldlist As IList, ByVal context As PortalData.DataContext, ByVal settingname As String, ByVal descriptor As FieldDescriptor) As PortalFieldBase
        Dim repo As New PortalItemRepositoryMemory("Password", "SiteName", "DomainName", "Salt")
        Dim emptyItem As New PortalItemSimple(repo)

        emptyItem("Password") = "[Password]"
        emptyItem("SiteName") = context.Site.SiteInfo.Name
        emptyItem("DomainName") = context.Site.SiteInfo.Domain.Name
        emptyItem("Salt") = "[Salt]"

        Dim evalContext As New PortalData.DataContext(context, context.Item, emptyItem)

        Return PortalData.DataCollection.CreateScriptableChoice(fieldlist, context.Item, settingname, descriptor, evalContext, False, Nothing, True)
    End Function

    ''' <summary>
    ''' Hashes a password by evaluating a portal script expression over an item holding the
    ''' password, the current site and domain names, and the configured salt. An empty
    ''' hashExpression falls back to the configured HashExpression; the result is whatever string
    ''' the expression yields.
    ''' </summary>
    Public Shared Function HashPassword(ByVal context As PortalData.DataContext, ByVal hashExpression As String, ByVal password As String) As String
        Dim emptyItem As New PortalItemSimple(New PortalItemRepositoryMemory)

        emptyItem("Password") = password
        emptyItem("SiteName") = context.Site.SiteInfo.Name
        emptyItem("DomainName") = context.Site.SiteInfo.Domain.Name
        emptyItem("Salt") = CybetecConfigSection.Current(HttpContext.Current).PasswordSalt

        If hashExpression = "" Then
            hashExpression = CybetecConfigSection.Current(HttpContext.Current).HashExpression
        End If

        Dim evalContext As New PortalData.DataContext(context, context.Item, emptyItem)

        Return PortalScript.PortalScriptedValue.EvalToString(hashExpression, evalContext)


    End Function

    Public Shared Function Login(ByVal context As PortalData.DataContext, ByVal UserName As String, ByVal Password As String, ByVal Remember As Boolean) As Boolean

        Dim result As String = Nothing

        Dim Domain As PortalSites.DomainInfo

        ' This flag is never changed, so the query path always runs when the provider gave no
        ' result.
        Dim behaviorIfNoUserResultFromProvider As Boolean = True

        ' this is a safeguard on accidental lockouts (as well as preload DB tests)
        If UserName.ToLower = "_wfdesigner" Then Return False

        ' "_wfdesigner" has just been refused in any letter case. The superadmin name also matches
        ' in any case, but its password must match exactly; success signs in as "superadmin",
        ' which GetRoles maps to its fixed role list.
        If UserName.ToLower = "superadmin" AndAlso Password = CybetecConfigSection.Current(HttpContext.Current).SuperadminPassword Then
            Dim adminUser As New PortalUser
            Return adminUser.Signin(context, "superadmin", Remember)
        End If

        Domain = context.SessionContext.SecurityDomain

        If Not Domain Is Nothing Then
            Dim domainItem As IPortalItem = Domain.DomainItem

            If Not domainItem Is Nothing Then
                Dim entryAuthItem As IPortalItem = PortalItemHelper.GetSubItem(domainItem, "AuthConfig", False, Nothing, Nothing)
                Dim providerObj As Object

                If Not entryAuthItem Is Nothing Then
                    Dim authContext As New PortalData.DataContext(context, entryAuthItem)

                    ' The provider is whatever control the AuthConfig item loads; anything that
                    ' does not implement IPortalAuthProvider is ignored.
                    providerObj = entryAuthItem.LoadControl(authContext)

                    If Not providerObj Is Nothing AndAlso TypeOf providerObj Is IPortalAuthProvider Then
                        Dim providerResult As Object = CType(providerObj, IPortalAuthProvider).Login(authContext, UserName, Password, Remember)

                        If Not providerResult Is Nothing Then result = providerResult.ToString
                    End If

                    ' A non-null provider result returns True at once, without Signin or a cookie
                    ' from this method. A null result falls through to the query.
                    If Not result Is Nothing Then Return True
                End If
            End If
        End If

        If behaviorIfNoUserResultFromProvider Then
            Try
                Dim query As String = ConfigurationManager.AppSettings("LoginQuery")
                Dim connString As String = ConfigurationManager.AppSettings("LoginConnection")

                If query <> "" Then
                    ' Both placeholders receive their values with single quotes doubled.
                    query = query.Replace("{username}", Replace(UserName, "'", "''")).Replace("{password}", Replace(Password, "'", "''"))

                    Dim reader As PortalDB.PortalDBReader = New PortalDB.PortalDBReader(query, connString)

                    Try
                        ' The first column of the first row becomes the identity passed to Signin;
                        ' no row rejects the login.
                        If reader.reader.Read Then
                            result = reader.reader.Item(0).ToString
                        Else
                            Return False
                        End If
                    Finally
                        reader.Close()
                    End Try
                End If

            Catch SQLx As SqlException

            Catch x As Exception
                Return False
            End Try
        End If

        ' After a swallowed SqlException, or when LoginQuery is empty, result can still be
        ' Nothing. Signin then returns False, because Visual Basic compares Nothing equal to "".
        Dim user As New PortalUser
        Return user.Signin(context, result, Remember) ' sign the person in
    End Function

    ''' <summary>
    ''' Signs in an identity: writes the auth cookie according to Remember, rebuilds the principal
    ''' and roles, applies selectors and any redirect, and records the identity in session for
    ''' SessionTimeout. An empty or Nothing identity returns False with no side effects.
    ''' </summary>
    <PortalAction.Invokable()> _
    Function Signin(ByVal context As PortalData.DataContext, ByVal Identity As String, ByVal Remember As Boolean) As Boolean
        If Identity <> "" Then
            SetAuthCookie(context, Identity, Remember)

            ' The following Authenticate call uses forceIdentity True, so the request's old auth
            ' cookie is ignored, and createCookie False, because the cookie was just written. A
            ' roles cookie issued to another name fails the name check there, so roles are
            ' reloaded.
            Dim newId As New GenericIdentity(Identity)

            ' generate authorization information
            Authenticate(context, newId, True, False)

            ' check that the selectors are set(needed here? need to evaluate with time.)
            Dim desiredSite As String = Nothing
            Dim desiredPage As String = Nothing

            ' The name read back from the new principal equals Identity here, since Authenticate
            ' kept newId.
            GetSelectors(context, HttpContext.Current.User.Identity.Name, context.SessionContext.Selectors, desiredSite, desiredPage)

            If Not desiredSite Is Nothing OrElse Not desiredPage Is Nothing Then
                context.Site.ChangePage(desiredPage, desiredSite, PortalNavigateOptions.Normal)
            End If

            ' Stored so SessionTimeout can report the sign-out without a request user.
            HttpContext.Current.Session("UserIdentity") = Identity
        Else
            Return False
        End If
        Return True
    End Function

    Public Shared Sub Logout(ByVal context As HttpContext)
        ' Only runs the configured logout query, with cause "timeout" because forced is False;
        ' cookies are left untouched.
        ExecuteSignout(context.User.Identity.Name, False)
    End Sub

    Public Shared Sub SessionTimeout(ByVal session As Web.SessionState.HttpSessionState)
        ' Reads the identity that Signin stored; a session without it passes Nothing.
        ExecuteSignout(CStr(session("UserIdentity")), False)
    End Sub

    ''' <summary>
    ''' Ends a sign-in. It calls FormsAuthentication.SignOut, replaces both domain-scoped cookies
    ''' with empty ones dated in the past on the same "/" path so the browser drops them, then runs
    ''' the logout query with cause "forced". Always returns True.
    ''' </summary>
    Public Shared Function Logout(ByVal context As PortalData.DataContext) As Object
        Dim identity As String = HttpContext.Current.User.Identity.Name

        FormsAuthentication.SignOut()

        ' remove the authentication cookie
        Dim cookieName As String = CybetecCookieName & context.SessionContext.SecurityDomain.Name
        HttpContext.Current.Response.Cookies(cookieName).Value = Nothing
        HttpContext.Current.Response.Cookies(cookieName).Expires = New Date(1999, 10, 12)
        HttpContext.Current.Response.Cookies(cookieName).Path = "/"

        ' remove the roles cookie
        cookieName = CybetecRolesCookieName & context.SessionContext.SecurityDomain.Name
        HttpContext.Current.Response.Cookies(cookieName).Value = Nothing
        HttpContext.Current.Response.Cookies(cookieName).Expires = New Date(1999, 10, 12)
        HttpContext.Current.Response.Cookies(cookieName).Path = "/"

        ExecuteSignout(identity, True)

        Return True
    End Function

    ''' <summary>
    ''' Runs LogoutQuery from app settings with {identity}, single quotes doubled, and {cause} set
    ''' to "forced" or "timeout". Nothing runs when no query is configured, and any exception is
    ''' swallowed.
    ''' </summary>
    Public Shared Sub ExecuteSignout(ByVal identity As String, ByVal forced As Boolean)
        ' based on the identity last being logged in, we will delete the first most application hit and force it out of logged in
        Try
            Dim query As String = ConfigurationManager.AppSettings("LogoutQuery")
            Dim connString As String = ConfigurationManager.AppSettings("LogoutConnection")

            If query <> "" Then
                query = query.Replace("{identity}", Replace(identity, "'", "''")).Replace("{cause}", IIf(forced, "forced", "timeout"))
                PortalDB.ExecuteDBCommand(query, connString)
            End If

        Catch SQLx As SqlException

        Catch x As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any non-empty name counts. After Authenticate, a visitor resolved by GetEntryIdentity,
    ''' including the "Guest" fallback, has a non-empty name and also returns True.
    ''' </summary>
    Public Shared Function IsLoggedIn() As Boolean
        Return (HttpContext.Current.User.Identity.Name <> "")
    End Function

End Class

''' <summary>
''' Meets the RoleProvider contract with members that change nothing and report no users or roles.
''' Role checks in this file go through the GenericPrincipal that PortalUser.Authenticate builds.
''' </summary>
Public Class PortalUserRoleProvider
    Inherits RoleProvider

    ''' <summary>
    ''' Backing field for ApplicationName, read by no other member.
    ''' </summary>
    Private m_applicationName As String

    Public Overrides Sub AddUsersToRoles(ByVal usernames() As String, ByVal roleNames() As String)

    End Sub

    Public Overrides Property ApplicationName() As String
        Get
            Return m_applicationName
        End Get
        Set(ByVal value As String)
            m_applicationName = value
        End Set
    End Property

    Public Overrides Sub CreateRole(ByVal roleName As String)

    End Sub

    Public Overrides Function DeleteRole(ByVal roleName As String, ByVal throwOnPopulatedRole As Boolean) As Boolean
        Return False
    End Function

    Public Overrides Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()
        Return New String() {}
    End Function

    Public Overrides Function GetAllRoles() As String()
        Return New String() {}
    End Function

    Public Overrides Function GetRolesForUser(ByVal username As String) As String()
        Return New String() {}
    End Function

    Public Overrides Function GetUsersInRole(ByVal roleName As String) As String()
        Return New String() {}
    End Function

    Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean
        Return False
    End Function

    Public Overrides Sub RemoveUsersFromRoles(ByVal usernames() As String, ByVal roleNames() As String)

    End Sub

    Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
        Return False
    End Function
End Class
