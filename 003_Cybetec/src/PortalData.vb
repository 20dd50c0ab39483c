' Resolves names used in portal expressions and builds, caches and describes item repositories
' that back data-bound panes. DataContext carries the site, session context, pane, pane item and
' current data item, and parent contexts chain together so "parent." prefixes can climb to outer
' data rows. DataContext.Eval and SetValue parse expressions of the shape
' "!selector.sub:format/xpath" or "parent.field/xpath", reading or writing a selector value or a
' data-item setting and optionally an XML node inside it. DataCollection turns a pane item's
' "DataProvider" setting into a repository, keeps built repositories in the site instance cache
' keyed by context and build options, and exposes the union of setting names and types. Its
' DataLinkTest reads numbered link settings to filter child rows by evaluated parent values, and
' the shared admin helpers build the choice lists an editor shows for these settings.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Text
Imports System.Xml
Imports System.Reflection
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports Cybetec.ExpressionEvaluator

''' <summary>
''' Groups the shared field descriptors, the expression context and the data collection helpers
''' under one outer class; it holds no instance state of its own.
''' </summary>
Public Class PortalData
#Region "Data Fields Definitions"
    ''' <summary>
    ''' Shared descriptors that admin field lists reference when adding fields, each pairing a field
    ''' group with a display label and a number; GetAdminFieldList below uses
    ''' DataSourceSourceProvider, DataSourceSourceItemName and the two status descriptors.
    ''' </summary>
    Public Shared DataSourceSchemaFieldList As New FieldDescriptor(FieldGroups.DataSourceSchema, "Field List", 10)
    Public Shared DataSourceSchemaPrimaryKey As New FieldDescriptor(FieldGroups.DataSourceSchema, "Generated ID", 20)
    Public Shared DataSourceSourceProvider As New FieldDescriptor(FieldGroups.DataSourceSource, "Provider", 0)
    Public Shared DataSourceSourceConnectionString As New FieldDescriptor(FieldGroups.DataSourceSource, "Connection String", 1)
    Public Shared DataSourceSourceItemName As New FieldDescriptor(FieldGroups.DataSourceSource, "Item Name", 10)
    ''' <summary>
    ''' Filter and Filter Optimization belong to the select group, while Filter Pattern, with the
    ''' same number 150, belongs to the separate filter group.
    ''' </summary>
    Public Shared DataSourceSourceFilter As New FieldDescriptor(FieldGroups.DataSourceSelect, "Filter", 150)
    Public Shared DataSourceSourceFilterOptimize As New FieldDescriptor(FieldGroups.DataSourceSelect, "Filter Optimization", 151)
    Public Shared DataSourceSourceFilterPattern As New FieldDescriptor(FieldGroups.DataSourceFilter, "Filter Pattern", 150)
    Public Shared DataSourceSourceArea As New FieldDescriptor(FieldGroups.DataSourceSource, "Area", 100)
    Public Shared DataSourceSourcePath As New FieldDescriptor(FieldGroups.DataSourceSource, "Path", 100)
    Public Shared DataSourceSelectTable As New FieldDescriptor(FieldGroups.DataSourceSelect, "Table", 10)
    Public Shared DataSourceSelectTableMsg As New FieldDescriptor(FieldGroups.DataSourceSelect, "Table Enumeration", 10)
    Public Shared DataSourceConnectionMsg As New FieldDescriptor(FieldGroups.DataSourceSource, "Data Connection", 1000)
    Public Shared DataSourceSelectQuery As New FieldDescriptor(FieldGroups.DataSourceSelect, "Query", 10)
    Public Shared DataSourceKeyValue As New FieldDescriptor(FieldGroups.DataSourceKey, "Key Value", 50)
    Public Shared DataSourceKeyUpdateOnAdd As New FieldDescriptor(FieldGroups.DataSourceKey, "Update Key on Add", 50)
    Public Shared DataSourceOptionsSort As New FieldDescriptor(FieldGroups.DataSourceOptions, "Order by", 10)
    Public Shared DataSourceOptionsChangeSchemaIfRequired As New FieldDescriptor(FieldGroups.DataSourceOptions, "Create if Missing", 20)
    Public Shared DataSourceOptionsHideErrors As New FieldDescriptor(FieldGroups.DataSourceOptions, "Hide Errors", 30)
    ''' <summary>
    ''' Errors labels the notices field GetAdminFieldList adds when building the collection reported
    ''' errors; Collection labels the "Empty" or "Success" status label otherwise.
    ''' </summary>
    Public Shared DataSourceStatusError As New FieldDescriptor(FieldGroups.DataSourceStatus, "Errors", 100)
    Public Shared DataSourceStatusCollection As New FieldDescriptor(FieldGroups.DataSourceStatus, "Collection", 100)
#End Region
#Region "Data Context And Host Framework Methods"
#Region "Data Context"
    ''' <summary>
    ''' Evaluation context for scripts and bindings: it answers variable lookups, reads and writes
    ''' data fields and selectors, and links to a parent context so nested data rows can reach outer
    ''' rows. Constructors that take a parent copy its site, session context and repository
    ''' override, so a child shares those with its ancestors.
    ''' </summary>
    Public Class DataContext
        Protected m_site As IPortalSite
        Protected m_sessionContext As IPortalSessionContext
        ''' <summary>
        ''' Typed as Object but cast to Control by Panes, CurrentView, CurrentList and the SetValue
        ''' error path, so it must be a Control or Nothing when those are used.
        ''' </summary>
        Protected m_pane As Object
        ''' <summary>
        ''' The pane's own settings item (exposed to scripts as "panesettings"); m_dataItem is the
        ''' current data row (exposed as "data") and may be Nothing when the pane is not bound to a
        ''' row.
        ''' </summary>
        Protected m_item As IPortalItem
        Protected m_dataItem As IPortalItem
        ''' <summary>
        ''' Walked by Eval and SetValue for each "parent." prefix; the root context has Nothing
        ''' here.
        ''' </summary>
        Protected m_parentContext As PortalData.DataContext
        Protected m_changedHandler As IPortalSelectable.SelectorChangedEventHandler
        Protected m_changingHandler As IPortalSelectable.SelectorChangingEventHandler

        Public Property Site() As IPortalSite
            Get
                Return m_site
            End Get
            Set(ByVal value As IPortalSite)
                m_site = value
            End Set
        End Property
        Public Property SessionContext() As IPortalSessionContext
            Get
                Return m_sessionContext
            End Get
            Set(ByVal value As IPortalSessionContext)
                m_sessionContext = value
            End Set
        End Property
        Public Property Pane() As Object
            Get
                Return m_pane
            End Get
            Set(ByVal value As Object)
                m_pane = value
            End Set
        End Property
        Public Property Item() As IPortalItem
            Get
                Return m_item
            End Get
            Set(ByVal value As IPortalItem)
                m_item = value
            End Set
        End Property
        Public Property DataItem() As IPortalItem
            Get
                Return m_dataItem
            End Get
            Set(ByVal value As IPortalItem)
                m_dataItem = value
            End Set
        End Property
        ''' <summary>
        ''' Default indexer over the data item's settings. value starts as Nothing, so the getter
        ''' returns Nothing when there is no data item; the setter needs a data item and calls
        ''' SetSetting without saving the item.
        ''' </summary>
        Default Public Property Data(ByVal name As String) As Object
            Get
                Dim value As Object = Nothing
                If Not DataItem Is Nothing Then
                    DataItem.ItemSettings.FindSetting(name, value)
                End If
                Return value
            End Get
            Set(ByVal value As Object)
                DataItem.ItemSettings.SetSetting(name, value)
            End Set
        End Property
        ''' <summary>
        ''' Passes this context as the second indexer argument, unlike Eval and SetValue, which look
        ''' selectors up by name alone.
        ''' </summary>
        Public Property Selector(ByVal name As String) As Object
            Get
                Return SessionContext.Selectors(name, Me).Value
            End Get
            Set(ByVal value As Object)
                SessionContext.Selectors(name, Me).Value = value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the ASP.NET session of the current request through HttpContext.Current,
        ''' so it only works while a request is being processed.
        ''' </summary>
        Public Property Session(ByVal name As String) As Object
            Get
                Return HttpContext.Current.Session(name)
            End Get
            Set(ByVal value As Object)
                HttpContext.Current.Session(name) = value
            End Set
        End Property
        ''' <summary>
        ''' Same as Session but on the application-wide state shared by all users of the web
        ''' application.
        ''' </summary>
        Public Property Application(ByVal name As String) As Object
            Get
                Return HttpContext.Current.Application(name)
            End Get
            Set(ByVal value As Object)
                HttpContext.Current.Application(name) = value
            End Set
        End Property
        Function RelativeURL(ByVal scheme As String, ByVal server As String, ByVal path As String) As String
            Dim temp As New Uri(HttpContext.Current.Request.Url, path)
            If scheme = "" Then scheme = temp.GetComponents(UriComponents.Scheme, UriFormat.UriEscaped)
            If server = "" Then server = temp.GetComponents(UriComponents.HostAndPort, UriFormat.UriEscaped)
            path = temp.GetComponents(UriComponents.PathAndQuery, UriFormat.UriEscaped)
            Return scheme & "://" & server & path
        End Function
        ''' <summary>
        ''' Both role checks hand the string unchanged to PortalUser.IsInRoles with the pane item
        ''' and 0, so a single role and a role list are treated the same way.
        ''' </summary>
        Function UserInRole(ByVal role As String) As Boolean
            Return PortalUser.IsInRoles(role, Item, 0)
        End Function
        Function UserInRoles(ByVal roles As String) As Boolean
            Return PortalUser.IsInRoles(roles, Item, 0)
        End Function
        ' for expressions, such as the password hash "{=MD5String(Salt+Password)}"
        Function MD5String(ByVal value As String) As String
            Return PortalHelper.MD5String(value)
        End Function
        ''' <summary>
        ''' Set by every constructor from its first argument; Nothing marks the outermost context.
        ''' </summary>
        Public Property ParentContext() As PortalData.DataContext
            Get
                Return m_parentContext
            End Get
            Set(ByVal value As PortalData.DataContext)
                m_parentContext = value
            End Set
        End Property

        ''' <summary>
        ''' Stored handlers that the single-argument Eval passes to the script evaluator so selector
        ''' changes seen during evaluation are reported back.
        ''' </summary>
        Public Property ChangedHandler() As IPortalSelectable.SelectorChangedEventHandler
            Get
                Return m_changedHandler
            End Get
            Set(ByVal value As IPortalSelectable.SelectorChangedEventHandler)
                m_changedHandler = value
            End Set
        End Property
        Public Property ChangingHandler() As IPortalSelectable.SelectorChangingEventHandler
            Get
                Return m_changingHandler
            End Get
            Set(ByVal value As IPortalSelectable.SelectorChangingEventHandler)
                m_changingHandler = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the application's configuration appSettings to scripts through the standard
        ''' ConfigurationManager.
        ''' </summary>
        Public ReadOnly Property AppSettings As NameValueCollection
            Get
                Return System.Configuration.ConfigurationManager.AppSettings
            End Get
        End Property

        ''' <summary>
        ''' Indexer object returned by Panes, letting scripts write Panes("ItemName") to reach a
        ''' pane related to the context's pane; the pane is cast to Control, so a non-Control pane
        ''' makes the lookup throw.
        ''' </summary>
        Public Class PanesHelper
            Private m_context As PortalData.DataContext
            Public Sub New(ByVal context As PortalData.DataContext)
                m_context = context
            End Sub
            Default Public ReadOnly Property FindPane(ByVal itemName As String) As Object
                Get
                    Return PortalItemHelper.FindRelatedPane(CType(m_context.Pane, Control), itemName, Nothing)
                End Get
            End Property
        End Class
        Public ReadOnly Property Panes As PortalData.DataContext.PanesHelper
            Get
                Return m_panesHelper
            End Get
        End Property
        ''' <summary>
        ''' Created once per context during field initialisation, so every access to Panes returns
        ''' the same helper bound to this context.
        ''' </summary>
        Public m_panesHelper As New PortalData.DataContext.PanesHelper(Me)

        ''' <summary>
        ''' Child context that inherits everything from its parent, including pane, pane item and
        ''' data item; with a Nothing parent every field stays at its default.
        ''' </summary>
        Public Sub New(ByVal ParentContext As PortalData.DataContext)
            Me.ParentContext = ParentContext
            If Not ParentContext Is Nothing Then
                Me.Site = ParentContext.Site
                Me.SessionContext = ParentContext.SessionContext
                m_relatedRepository = ParentContext.m_relatedRepository
                Me.Pane = ParentContext.Pane
                Me.Item = ParentContext.Item
                Me.DataItem = ParentContext.DataItem
            End If
        End Sub
        ''' <summary>
        ''' Child context that shares site, session and repository override with its parent but
        ''' takes its own pane, pane item and data item; DataItem and Pane default to Nothing.
        ''' </summary>
        Public Sub New(ByVal ParentContext As PortalData.DataContext, ByVal Item As IPortalItem, Optional ByVal DataItem As IPortalItem = Nothing, Optional ByVal Pane As Object = Nothing)
            Me.ParentContext = ParentContext
            If Not ParentContext Is Nothing Then
                Me.Site = ParentContext.Site
                Me.SessionContext = ParentContext.SessionContext
                m_relatedRepository = ParentContext.m_relatedRepository
            End If
            Me.Pane = Pane
            Me.Item = Item
            Me.DataItem = DataItem
        End Sub
        ''' <summary>
        ''' Like the previous constructor but leaves DataItem as Nothing, for contexts that point at
        ''' a pane item without a current row.
        ''' </summary>
        Public Sub New(ByVal ParentContext As PortalData.DataContext, ByVal Item As IPortalItem, ByVal Pane As Object)
            Me.ParentContext = ParentContext
            If Not ParentContext Is Nothing Then
                Me.Site = ParentContext.Site
                Me.SessionContext = ParentContext.SessionContext
                m_relatedRepository = ParentContext.m_relatedRepository
            End If
            Me.Pane = Pane
            Me.Item = Item
        End Sub
        ''' <summary>
        ''' Root contexts with no parent: RelatedRepository falls back to Item.Repository and
        ''' "parent." lookups find nothing.
        ''' </summary>
        Public Sub New(ByVal Site As IPortalSite, ByVal SessionContext As IPortalSessionContext, ByVal Item As IPortalItem, Optional ByVal Pane As Object = Nothing)
            Me.Site = Site
            Me.SessionContext = SessionContext
            Me.Pane = Pane
            Me.Item = Item
        End Sub
        Public Sub New(ByVal Site As IPortalSite, ByVal SessionContext As IPortalSessionContext, ByVal Item As IPortalItem, ByVal DataItem As IPortalItem, Optional ByVal Pane As Object = Nothing)
            Me.Site = Site
            Me.SessionContext = SessionContext
            Me.Pane = Pane
            Me.Item = Item
            Me.DataItem = DataItem
        End Sub

        ''' <summary>
        ''' Builds an identifier from site name, pane item ID and, unless ignoreData is set, data
        ''' item ID. Example: site "Main", item 12, data item 40 gives "Context_Main_I12D40", or
        ''' "Context_Main_I12" with ignoreData; GetCacheKey uses the second form so every row of one
        ''' pane shares a cached repository.
        ''' </summary>
        Public ReadOnly Property UniqueID(Optional ByVal ignoreData As Boolean = False) As String
            Get
                Dim id As String = "Context_"
                If Not Site Is Nothing Then id &= Site.Name & "_"
                If Not Item Is Nothing Then id &= "I" & Item.ItemID
                If Not ignoreData AndAlso Not DataItem Is Nothing Then id &= "D" & DataItem.ItemID
                Return id
            End Get
        End Property
        ''' <summary>
        ''' Optional override copied from the parent context by the constructors; when Nothing the
        ''' getter falls back to the pane item's repository, which then requires Item to be set.
        ''' </summary>
        Private m_relatedRepository As IPortalItemRepository = Nothing
        Public Property RelatedRepository() As IPortalItemRepository
            Get
                Return If(m_relatedRepository Is Nothing, Item.Repository, m_relatedRepository)
            End Get
            Set(ByVal value As IPortalItemRepository)
                m_relatedRepository = value
            End Set
        End Property

        ''' <summary>
        ''' Looks an item up by name in RelatedRepository through its indexer.
        ''' </summary>
        Public Function RelatedItem(ByVal itemname As String) As IPortalItem
            Return RelatedRepository(itemname)
        End Function

        ''' <summary>
        ''' Returns "domain.site.item" when the item's repository knows its site, else the bare item
        ''' name, and Nothing for a Nothing item. Example: domain "corp", site "main", item "News"
        ''' gives "corp.main.News".
        ''' </summary>
        Public Function GetQualifiedName(ByVal item As IPortalItem) As String
            If Not item Is Nothing Then
                If Not item.Repository Is Nothing AndAlso Not item.Repository.SiteInfo Is Nothing Then
                    Dim info As PortalSites.SiteInfo = item.Repository.SiteInfo
                    Return info.Domain.Name & "." & info.Name & "." & item.ItemName
                End If
                Return item.ItemName
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Reads names from the right: last part is the item, next the site, next the domain, and
        ''' any further parts are ignored. "corp.main.News" looks in site main of domain corp;
        ''' "main.News" uses the domain of the pane item's site; "News" uses the pane item
        ''' repository's "Self" related repository. Returns Nothing when a domain, site or
        ''' repository cannot be found.
        ''' </summary>
        Public Function GetQualifiedItem(ByVal ItemName As String) As IPortalItem
            Dim domain As PortalSites.DomainInfo = Nothing
            Dim parts() As String = ItemName.Split(New Char() {"."c})

            If parts.Length >= 3 Then
                domain = PortalSites.Sites.Domains(parts(parts.Length - 3))
            ElseIf Not Item Is Nothing AndAlso Not Item.Repository Is Nothing Then
                If Not Item.Repository.SiteInfo Is Nothing Then
                    domain = Item.Repository.SiteInfo.Domain
                End If
            Else
                ' Fewer than three parts and no pane item repository means there is no domain or
                ' "Self" repository to fall back on.
                Return Nothing
            End If

            Dim rep As IPortalItemRepository
            Dim siteInfo As PortalSites.SiteInfo
            If parts.Length >= 2 Then
                ' Two parts need a domain; a pane item whose repository has no SiteInfo leaves
                ' domain Nothing and ends the lookup here.
                If domain Is Nothing Then Return Nothing
                siteInfo = domain.Sites(parts(parts.Length - 2))
                If siteInfo Is Nothing Then Return Nothing
                rep = siteInfo.PortalItems(Nothing)
            Else
                ' Only reached with a single part, which the branch above guarantees only when
                ' Item and its repository exist.
                rep = Item.Repository.RelatedRepositories("Self")
            End If

            If rep Is Nothing Then Return Nothing

            Return rep(parts(parts.Length - 1))
        End Function

        ''' <summary>
        ''' Accepts either a name that already identifies a site or one that the site list must
        ''' qualify with a domain.
        ''' </summary>
        Public Function GetQualifiedSiteName(ByVal SiteName As String) As String
            Dim info As PortalSites.SiteInfo = PortalSites.Sites(SiteName)

            ' Try for an existing name as given.
            If Not info Is Nothing Then Return info.QualifiedName

            ' See if it lacks a domain.
            Return PortalSites.Sites.GetQualifiedName(SiteName)
        End Function

        ''' <summary>
        ''' Resolves expression into result and returns True only when a value was found; otherwise
        ''' result is left unchanged and False is returned. Any exception, including one from an
        ''' empty expression or unparsable XML, is swallowed and gives False. Expressions starting
        ''' with "=" or "#" are refused so script and other notations are left to their own
        ''' evaluators.
        ''' </summary>
        Public Function Eval(ByVal expression As String, ByRef result As Object, Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing) As Boolean
            Try
                Dim fmt, localexpression As String
                Dim evaluated As Boolean
                Dim pos As Integer

                Select Case expression(0)
                    Case "="c, "#"c
                        Return False
                End Select

                evaluated = False

                ' Split off suffix, then grab optional  fmt.
                Dim xpath As String, pos0 As Integer
                ' The slash split runs before the colon split, so a colon inside the XPath suffix
                ' stays in the XPath. Example: "!Filter.Name:N2/root/@id" gives xpath "root/@id",
                ' format "N2", selector "Filter" and sub-value "Name".
                pos0 = expression.IndexOf("/"c)
                xpath = Nothing
                If pos0 >= 0 Then
                    xpath = expression.Substring(pos0 + 1)
                    expression = expression.Substring(0, pos0)
                End If
                pos = expression.IndexOf(":"c)
                fmt = String.Empty
                If pos >= 0 Then
                    fmt = expression.Substring(pos + 1)
                    expression = expression.Substring(0, pos)
                End If

                ' "!" routes to a named session selector; the text after the first period (at
                ' position 1 or later) is passed to the selector as a sub-value path.
                If expression.Substring(0, 1) = "!" Then
                    Dim xpath2 As String

                    localexpression = expression.Substring(1)

                    ' If suffix is present, retrieve it and trim off suffix and period.
                    xpath2 = Nothing
                    Dim pos2 As Integer = localexpression.IndexOf("."c)
                    If pos2 > 0 Then
                        xpath2 = localexpression.Substring(pos2 + 1)
                        localexpression = localexpression.Substring(0, pos2)
                    End If

                    Dim namedSelector As PortalSelector = SessionContext.Selectors(localexpression)
                    result = namedSelector.Value(xpath2)
                    ' Handlers passed in are attached on every call that supplies them, so the
                    ' caller hears about later changes to the selector it just read.
                    If Not changedHandler Is Nothing Then
                        AddHandler namedSelector.SelectorChanged, changedHandler
                    End If
                    If Not changingHandler Is Nothing Then
                        AddHandler namedSelector.SelectorChanging, changingHandler
                    End If

                    ' Selector values are formatted through SafeCStr only when a format was given;
                    ' otherwise the raw selector value is returned.
                    If fmt <> String.Empty Then result = Cybetec.PortalHelper.SafeCStr(result, "", fmt)
                    evaluated = True
                Else
                    ' Field route.
                    Dim ctx As PortalData.DataContext = Me
                    ' Each "parent." prefix moves one context up and then skips contexts that have
                    ' no data item. Example: "parent.parent.Name" climbs to the second ancestor
                    ' that has a data row and reads its Name setting; if the chain runs out,
                    ' nothing is evaluated.
                    While Not ctx Is Nothing AndAlso expression.StartsWith("parent.", StringComparison.InvariantCultureIgnoreCase)
                        expression = expression.Substring(7)
                        ctx = ctx.ParentContext
                        While Not ctx Is Nothing AndAlso ctx.DataItem Is Nothing
                            ctx = ctx.ParentContext
                        End While
                    End While

                    If Not ctx Is Nothing AndAlso Not ctx.DataItem Is Nothing Then
                        Dim sourceItem As IPortalItem = ctx.DataItem
                        Dim settingValue As Object = Nothing

                        ' See if the item has the setting.
                        If sourceItem.ItemSettings.FindSetting(expression, settingValue) Then
                            If fmt <> String.Empty Then
                                If TypeOf (settingValue) Is IFormattable Then
                                    result = DirectCast(settingValue, IFormattable).ToString(fmt, System.Threading.Thread.CurrentThread.CurrentCulture)
                                ElseIf Not settingValue Is Nothing Then
                                    result = settingValue.ToString()
                                Else
                                    result = Nothing
                                End If
                            Else
                                If settingValue Is Nothing Then
                                    result = ""
                                Else
                                    result = settingValue
                                End If
                            End If
                            evaluated = True
                        End If
                    End If
                End If

                ' We have the result of the evaluation.  See if we have a path to crack.
                If Not xpath Is Nothing AndAlso Not result Is Nothing Then
                    Dim val As Object = result
                    If TypeOf (val) Is String AndAlso val <> "" Then
                        ' Create an XML document and do xpath.
                        Dim xmldoc As New XmlDocument
                        xmldoc.XmlResolver = Nothing
                        xmldoc.LoadXml(CStr(val))

                        Dim node As XmlNode = xmldoc.SelectSingleNode(xpath)
                        If Not node Is Nothing Then
                            result = node.InnerText
                        Else
                            evaluated = False
                        End If
                    Else
                        evaluated = False
                    End If
                End If

                Return evaluated
            Catch e As Exception
                ' Do Nothing.
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Script-aware overload: hands the whole expression to the script evaluator with this
        ''' context and its stored Changed and Changing handlers.
        ''' </summary>
        Public Function Eval(ByVal expression As String) As Object
            Return PortalScript.PortalScriptedValue.Eval(expression, Me, Me.ChangedHandler, Me.ChangingHandler, Nothing)
        End Function
        Public Function SetXMLValue(ByVal xmlvalue As String, ByVal xpath As String, ByVal value As Object) As String
            If TypeOf (xmlvalue) Is String Then
                Dim xmldoc As New XmlDocument
                xmldoc.XmlResolver = Nothing
                Try
                    If xmlvalue <> "" Then xmldoc.LoadXml(xmlvalue)
                Catch e As Exception

                End Try

                ' An existing node is simply overwritten; only when the full path matches nothing
                ' is it built segment by segment from the document down.
                Dim node As XmlNode = xmldoc.SelectSingleNode(xpath)
                If node Is Nothing Then

                    node = xmldoc

                    Dim parts() As String = xpath.Split(New Char() {"/"c})
                    For Each part As String In parts
                        ' A segment starting with "@" names an attribute, found or created on the
                        ' current node; it becomes the node whose text is set.
                        If part(0) = "@"c Then
                            Dim attributeName As String = part.Substring(1)
                            Dim attrib As XmlAttribute = node.Attributes.Item(attributeName)
                            If attrib Is Nothing Then
                                attrib = xmldoc.CreateAttribute(attributeName)
                                node.Attributes.Append(attrib)
                            End If
                            node = attrib
                        Else
                            Dim newnode As XmlNode = node.SelectSingleNode(part)
                            If newnode Is Nothing Then
                                Dim name As String = part
                                Dim pos As Integer = part.IndexOf("["c)
                                If pos > 0 Then
                                    name = part.Substring(0, pos)
                                End If
                                ' At the top level a segment naming the existing root element
                                ' reuses it; any other name makes a new element that replaces the
                                ' old root, discarding its content.
                                If node Is xmldoc AndAlso Not xmldoc.DocumentElement Is Nothing AndAlso xmldoc.DocumentElement.Name = name Then
                                    newnode = xmldoc.DocumentElement
                                Else
                                    newnode = xmldoc.CreateElement(name)
                                End If

                                If pos > 0 Then
                                    Dim payload As String = part.Substring(pos)

                                    ' Recognises predicates of the form [@name='value'] or with
                                    ' double quotes and copies each onto the new element as an
                                    ' attribute, so the same XPath will match it next time; other
                                    ' predicate forms create the element without attributes.
                                    Dim reg1 As String = "\[\s*@(?<filter>\w*)\s*=\s*[\""'](?<value>[^\""']*)[\""']\s*\]"
                                    Dim re As New Regex(reg1)
                                    For Each element As System.Text.RegularExpressions.Match In re.Matches(payload)
                                        Dim filter3 As String = element.Groups("filter").Value
                                        Dim value2 As String = element.Groups("value").Value
                                        If filter3.Length > 0 Then
                                            Dim newattribute As XmlAttribute = xmldoc.CreateAttribute(filter3)
                                            newattribute.InnerText = value2
                                            newnode.Attributes.Append(newattribute)
                                        End If
                                    Next
                                End If

                                If node Is xmldoc AndAlso Not xmldoc.DocumentElement Is Nothing Then
                                    If Not newnode Is xmldoc.DocumentElement Then
                                        xmldoc.ReplaceChild(newnode, xmldoc.DocumentElement)
                                    End If
                                Else
                                    node.AppendChild(newnode)
                                End If
                            End If
                            node = newnode
                        End If
                    Next
                End If

                ' The final node gets the value converted through SafeCStr with "" as its default,
                ' and the whole document is serialised back.
                node.InnerText = PortalHelper.SafeCStr(value, "", Nothing)
                value = xmldoc.OuterXml
            End If

            Return CStr(value)
        End Function
        ''' <summary>
        ''' Writes value to a selector or data-item setting named by expression, using the same "!"
        ''' and "parent." rules as Eval but without a format part, so a colon stays in the name.
        ''' With a slash suffix the current value is read first and the new value merged into it as
        ''' XML. Data settings are saved unless save is False, and nothing is written when this
        ''' context itself has no data item.
        ''' </summary>
        Public Sub SetValue(ByVal expression As String, ByVal value As Object, Optional ByVal save As Boolean = True)
            Dim targetItem As IPortalItem = Nothing
            Try
                expression = expression.Trim()

                Dim xpath As String, pos0 As Integer
                pos0 = expression.IndexOf("/"c)
                xpath = Nothing
                If pos0 >= 0 Then
                    xpath = expression.Substring(pos0 + 1)
                    expression = expression.Substring(0, pos0)
                End If

                ' Selector route: the optional sub-value after the first period is read and
                ' written through the selector's Value property, merging into its XML when a slash
                ' suffix is present.
                If expression.Substring(0, 1) = "!" Then
                    Dim selectorName, xpath2 As String

                    selectorName = expression.Substring(1)

                    ' If suffix is present, retrieve it and trim off suffix and period.
                    xpath2 = Nothing
                    Dim pos As Integer = selectorName.IndexOf("."c)
                    If pos > 0 Then
                        xpath2 = selectorName.Substring(pos + 1)
                        selectorName = selectorName.Substring(0, pos)
                    End If

                    Dim namedSelector As PortalSelector = SessionContext.Selectors(selectorName)
                    If Not xpath Is Nothing Then
                        Dim currentValue As Object = namedSelector.Value(xpath2)
                        value = Me.SetXMLValue(CStr(currentValue), xpath, value)
                    End If
                    namedSelector.Value(xpath2) = value
                    Return
                End If

                If Not DataItem Is Nothing Then
                    Dim ctx As PortalData.DataContext = Me
                    While Not ctx Is Nothing AndAlso expression.StartsWith("parent.", StringComparison.InvariantCultureIgnoreCase)
                        expression = expression.Substring(7)
                        ctx = ctx.ParentContext
                        While Not ctx Is Nothing AndAlso ctx.DataItem Is Nothing
                            ctx = ctx.ParentContext
                        End While
                    End While

                    ' The target is the data item of the context reached after the "parent." walk,
                    ' not necessarily this context's own row.
                    If Not ctx Is Nothing AndAlso Not ctx.DataItem Is Nothing Then
                        targetItem = ctx.DataItem
                        If Not xpath Is Nothing Then
                            Dim currentValue As Object = targetItem.Value(expression)
                            value = Me.SetXMLValue(CStr(currentValue), xpath, value)
                        End If
                        targetItem.ItemSettings.SetSetting(expression, value)
                        If save Then targetItem.Save()
                    End If
                End If
            Catch pde As PortalData.DataCollection.ColumnDataException
                ' A ColumnDataException raised deeper keeps its own details and only gains this
                ' context's pane if it had none.
                If pde.Pane Is Nothing Then
                    pde.Pane = DirectCast(Pane, Control)
                End If
                Throw pde
            Catch e As Exception
                ' Every other failure is wrapped with the target item (Nothing if the failure came
                ' before it was found), the remaining expression and the pane, so callers get one
                ' exception type for setting errors.
                Throw New DataCollection.ColumnDataException(e.Message, targetItem, expression, DirectCast(Pane, Control), e)
            End Try
        End Sub

        ''' <summary>
        ''' Walks up the control tree from the pane to the nearest ancestor (or the pane itself)
        ''' implementing IPortalListView, returning Nothing if none; CurrentList does the same for
        ''' IPortalViewContainerPane.
        ''' </summary>
        Public ReadOnly Property CurrentView() As IPortalListView
            Get
                Dim ctrl As Control = DirectCast(Pane, Control)
                While Not ctrl Is Nothing
                    If TypeOf (ctrl) Is IPortalListView Then
                        Return TryCast(ctrl, IPortalListView)
                    End If
                    ctrl = ctrl.Parent
                End While

                Return Nothing
            End Get
        End Property
        Public ReadOnly Property CurrentList() As IPortalViewContainerPane
            Get
                Dim ctrl As Control = DirectCast(Pane, Control)
                While Not ctrl Is Nothing
                    If TypeOf (ctrl) Is IPortalViewContainerPane Then
                        Return TryCast(ctrl, IPortalViewContainerPane)
                    End If
                    ctrl = ctrl.Parent
                End While

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A new Invoke object is created on each access; it holds no state.
        ''' </summary>
        Public ReadOnly Property Invokables As Invoke
            Get
                Return New Invoke()
            End Get
        End Property
        Public Class Invoke
            Sub New()

            End Sub
            ''' <summary>
            ''' Lists the public instance methods declared directly on Portal and on PortalUser,
            ''' leaving out inherited ones.
            ''' </summary>
            Public Function Methods() As MethodInfo()
                Dim lst As New ArrayList
                lst.AddRange(GetType(Portal).GetMethods(BindingFlags.Instance Or BindingFlags.DeclaredOnly Or BindingFlags.Public))
                lst.AddRange(GetType(PortalUser).GetMethods(BindingFlags.Instance Or BindingFlags.DeclaredOnly Or BindingFlags.Public))
                Return CType(lst.ToArray(GetType(MethodInfo)), MethodInfo())
            End Function
        End Class

        ''' <summary>
        ''' Resolution order for script variables: standard values first, then the four reserved
        ''' names (case-insensitive), then a setting on the data item, then a selector visible from
        ''' this context, then a related pane. found is only ever set to True, so callers must
        ''' initialise it; a data field named "data" or "panes" is hidden by the reserved names.
        ''' </summary>
        Public Sub GetVariable(ByVal name As String, ByRef value As Object, ByRef found As Boolean)
            If PortalScript.PortalScriptedValue.EvalStandardValues(name, value) Then
                found = True
                Return
            End If

            Select Case name.ToLower()
                Case "panes"
                    value = Panes
                    found = True
                    Return
                Case "selectors"
                    value = SessionContext.Selectors
                    found = True
                    Return
                Case "data"
                    value = DataItem
                    found = True
                    Return
                Case "panesettings"
                    value = Item
                    found = True
                    Return
            End Select

            If Not DataItem Is Nothing AndAlso DataItem.ItemSettings.FindSetting(name, value) Then
                found = True
                Return
            End If

            If Not SessionContext Is Nothing AndAlso SessionContext.Selectors.Contains(name, Me) Then
                value = SessionContext.Selectors(name, Me)
                found = True
                Return
            End If

            Dim foundPane As Object = Panes(name)
            If Not foundPane Is Nothing Then
                value = foundPane
                found = True
                Return
            End If
        End Sub

        ''' <summary>
        ''' Tells a binding where RegisterDataField placed its value: on the pane item, on the data
        ''' item, on the selectors item, or on a throwaway item (None).
        ''' </summary>
        Public Enum SourceType
            None
            PaneItem
            DataItem
            Selector
        End Enum
        ''' <summary>
        ''' An empty field name, or a non-selector field when there is no data row, binds to the
        ''' pane item itself and leaves setting as the caller passed it.
        ''' </summary>
        Public Function RegisterDataFieldOrPaneField(ByVal datafield As String _
                                          , ByRef dataitem As IPortalItem _
                                          , ByRef setting As String _
                                          , Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing) As DataContext.SourceType
            If datafield = "" OrElse (Me.DataItem Is Nothing AndAlso Not datafield.StartsWith("!")) Then
                dataitem = Item
                Return DataContext.SourceType.PaneItem
            End If
            Return RegisterDataField(datafield, dataitem, setting, changedHandler)
        End Function
        ''' <summary>
        ''' Selector references ("!Name") bind to the session's selectors item with the name after
        ''' "!" as setting, including any slash suffix, and subscribe changedHandler to that
        ''' selector. With no data item, a new item in a fresh in-memory repository stands in, named
        ''' after the part before the slash. Otherwise the whole field text is the setting on the
        ''' current data item.
        ''' </summary>
        Public Function RegisterDataField(ByVal datafield As String _
                                          , ByRef dataitem As IPortalItem _
                                          , ByRef setting As String _
                                          , Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing) As DataContext.SourceType
            dataitem = Me.DataItem

            ' Split off suffix for data fields only.
            Dim parts() As String = datafield.Split(New [Char]() {"/"c})

            If parts(0).Length > 0 AndAlso parts(0).Substring(0, 1) = "!" Then
                dataitem = SessionContext.SelectorsItem
                setting = datafield.Substring(1)
                If Not changedHandler Is Nothing Then
                    AddHandler SessionContext.Selectors(setting).SelectorChanged, changedHandler
                End If
                Return SourceType.Selector
            ElseIf dataitem Is Nothing Then
                Dim rep As IPortalItemRepository = New PortalItemRepositoryMemory
                setting = parts(0)
                dataitem = rep.CreateItem(setting)
                Return SourceType.None
            Else
                setting = datafield
                Return SourceType.DataItem
            End If
        End Function
    End Class
#End Region
    ''' <summary>
    ''' Wraps one repository built from a pane item: the repository, its collection item, the items,
    ''' and the union of setting names and optional types. Shared members build, cache and release
    ''' repositories and produce the admin choice lists.
    ''' </summary>
    Public Class DataCollection
        ''' <summary>
        ''' Reads up to nine link pairs from the pane item's settings (LinkChild/LinkParent with
        ''' suffixes "", "2" to "9") and turns them into criteria that filter child rows by values
        ''' evaluated in the parent context.
        ''' </summary>
        Public Class DataLinkTest
            Private m_criteria As New DataLinkCriteriaCollection()
            Private Class DataLinkCriteriaCollection
                Inherits CollectionBase

                Public Sub Add(ByVal column As String, ByVal value As Object, Optional ByVal nulltreatment As DataLinkCriteria.NullTreatmentTypes = DataLinkCriteria.NullTreatmentTypes.AsValue, Optional ByVal stringtreatment As DataLinkCriteria.StringTreatmentTypes = DataLinkCriteria.StringTreatmentTypes.CaseInsensitive)
                    List.Add(New DataLinkCriteria(column, value, nulltreatment, stringtreatment))
                End Sub
            End Class
            ''' <summary>
            ''' One link: the child column, the value it must match, whether a null value is
            ''' compared as NULL (AsValue) or means the link is ignored (AsAll), and whether string
            ''' comparison is case-sensitive.
            ''' </summary>
            Private Class DataLinkCriteria
                Public Column As String
                Public value As Object
                Public nullTreatment As NullTreatmentTypes = DataLinkCriteria.NullTreatmentTypes.AsValue
                Public stringTreatment As StringTreatmentTypes = DataLinkCriteria.StringTreatmentTypes.CaseInsensitive

                Public Sub New(ByVal column As String, ByVal value As Object, Optional ByVal nulltreatment As NullTreatmentTypes = DataLinkCriteria.NullTreatmentTypes.AsValue, Optional ByVal stringtreatment As StringTreatmentTypes = DataLinkCriteria.StringTreatmentTypes.CaseInsensitive)
                    Me.Column = column
                    Me.value = value
                    Me.nullTreatment = nulltreatment
                    Me.stringTreatment = stringtreatment
                End Sub
                Public Enum NullTreatmentTypes
                    AsValue
                    AsAll
                End Enum
                Public Enum StringTreatmentTypes
                    CaseInsensitive
                    CaseSensitive
                End Enum
            End Class
            ''' <summary>
            ''' Only the exact stored strings "all" and "case-sensitive" change the defaults; the
            ''' admin lists store "" for the defaults. Reading stops at the first empty child field,
            ''' so with links 1 and 3 set and 2 empty only link 1 is used. Each parent expression is
            ''' evaluated as a script with OnSelectorChanged attached, so selector changes re-raise
            ''' SelectorChanged from this object.
            ''' </summary>
            Public Sub New(ByVal context As PortalData.DataContext)
                For Each suffix As String In PortalData.DataCollection.IndexSuffixes
                    Dim parent, child, treatnullvalue, treatstringvalue As String
                    Dim nullTreat As DataLinkCriteria.NullTreatmentTypes = DataLinkCriteria.NullTreatmentTypes.AsValue
                    Dim stringTreat As DataLinkCriteria.StringTreatmentTypes = DataLinkCriteria.StringTreatmentTypes.CaseInsensitive

                    parent = context.Item.Value("LinkParent" & suffix)
                    child = context.Item.Value("LinkChild" & suffix)
                    treatnullvalue = context.Item.Value("LinkNullTreatment" & suffix)
                    treatstringvalue = context.Item.Value("LinkStringTreatment" & suffix)

                    Select Case treatnullvalue
                        Case "all"
                            nullTreat = DataLinkCriteria.NullTreatmentTypes.AsAll
                    End Select
                    Select Case treatstringvalue
                        Case "case-sensitive"
                            stringTreat = DataLinkCriteria.StringTreatmentTypes.CaseSensitive
                    End Select

                    ' Stop on first null child datafield.
                    If child = "" Then Exit For

                    Dim value As Object = PortalScript.PortalScriptedValue.Eval(parent, context, AddressOf OnSelectorChanged, Nothing, Nothing)
                    m_criteria.Add(child, value, nullTreat, stringTreat)
                Next
            End Sub
            ''' <summary>
            ''' False when any criterion value compares equal, via SafeCompare, to ID_NOTDEFINED or
            ''' ID_UNSAVEDITEM, so callers can skip querying for a parent that has no real key yet.
            ''' </summary>
            Public ReadOnly Property ValidIDs() As Boolean
                Get
                    For Each crit As DataLinkCriteria In m_criteria
                        If PortalHelper.SafeCompare(crit.value, SpecialIDs.ID_NOTDEFINED, False) = 0 OrElse PortalHelper.SafeCompare(crit.value, SpecialIDs.ID_UNSAVEDITEM, False) = 0 Then
                            Return False
                        End If
                    Next
                    Return True
                End Get
            End Property

            ''' <summary>
            ''' Indexer over criteria by column name; the setter changes the first matching
            ''' criterion or appends a new one with the default null and string treatments.
            ''' </summary>
            Public Default Property Criteria(ByVal column As String) As Object
                Get
                    For Each crit As DataLinkCriteria In m_criteria
                        If crit.Column = column Then
                            Return crit.value
                        End If
                    Next
                    Return Nothing
                End Get
                Set(ByVal value As Object)
                    For Each crit As DataLinkCriteria In m_criteria
                        If crit.Column = column Then
                            crit.value = value
                            Return
                        End If
                    Next

                    m_criteria.Add(column, value)
                End Set
            End Property

            ''' <summary>
            ''' Builds a WHERE-style clause joining terms with " AND ", using "=" for values and "
            ''' IS " for nulls, with identifiers and operands passed through the PortalHelper SQL
            ''' helpers. Null values with AsAll treatment are left out. Example: CustID = 5
            ''' (AsValue) and Region = Nothing (AsAll) give a single term for CustID; no criteria
            ''' give "".
            ''' </summary>
            Public ReadOnly Property SQLCriteria() As String
                Get
                    Dim criteria As New StringBuilder
                    For Each crit As DataLinkCriteria In m_criteria
                        Dim isNull As Boolean = (crit.value Is Nothing OrElse TypeOf crit.value Is DBNull)
                        If Not isNull OrElse crit.nullTreatment = DataLinkCriteria.NullTreatmentTypes.AsValue Then
                            If criteria.Length > 0 Then criteria.Append(" AND ")
                            criteria.Append(PortalHelper.SafeSQLIdentifier(crit.Column))
                            If isNull Then
                                criteria.Append(" IS ")
                            Else
                                criteria.Append("=")
                            End If
                            criteria.Append(PortalHelper.SafeSQLOperand(crit.value))
                        End If
                    Next
                    Return criteria.ToString()
                End Get
            End Property
            ''' <summary>
            ''' An item fails only when it has the column setting and its value compares unequal;
            ''' items lacking the setting pass, and null AsAll criteria are skipped. Comparison is
            ''' case-insensitive unless the link asks for case-sensitive.
            ''' </summary>
            Public Function Test(ByVal item As IPortalItem) As Boolean
                Dim rvalue As Object
                For Each crit As DataLinkCriteria In m_criteria
                    Dim isNull As Boolean = (crit.value Is Nothing OrElse TypeOf crit.value Is DBNull)
                    If Not isNull OrElse crit.nullTreatment = DataLinkCriteria.NullTreatmentTypes.AsValue Then
                        If item.ItemSettings.FindSetting(crit.Column, rvalue) AndAlso PortalHelper.SafeCompare(rvalue, crit.value, crit.stringTreatment = DataLinkCriteria.StringTreatmentTypes.CaseInsensitive) <> 0 Then
                            Return False
                        End If
                    End If
                Next
                Return True
            End Function

            ''' <summary>
            ''' Adds the editor fields for each link group, numbered 60 plus the link's position.
            ''' The child field choice is always added before the empty check, so the editor shows
            ''' one blank link after the last filled one for the user to fill in. Parent, null and
            ''' text options appear only for links whose child field is set.
            ''' </summary>
            Public Shared Sub AdminFieldList(ByVal fieldlist As System.Collections.IList _
                                     , ByVal item As IPortalItem _
                                     , ByVal context As PortalData.DataContext)
                Dim count As Integer = 1

                For Each suffix As String In PortalData.DataCollection.IndexSuffixes
                    Dim linkGroup As New FieldSubGroup(FieldGroups.DataLink, "Link " & suffix, 60 + count)
                    Dim childDesc As New FieldDescriptor(linkGroup, "Data Field", 100)
                    Dim choiceChild As PortalFieldChoice
                    Dim parentDesc As New FieldDescriptor(linkGroup, "Filter Value", 110)
                    Dim stringDesc As New FieldDescriptor(linkGroup, "Text Comparison", 111)
                    Dim nullDesc As New FieldDescriptor(linkGroup, "Treat Null Filter Value", 112)
                    Dim choiceNull As PortalFieldChoice
                    Dim choiceString As PortalFieldChoice

                    choiceChild = PortalData.DataCollection.CreateFieldSettingChoice(fieldlist, item, "LinkChild" & suffix, childDesc, context, True, False, False, True, True, True)

                    ' Stop on first null child datafield.
                    If item.Value("LinkChild" & suffix) = "" Then Exit For

                    PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, "LinkParent" & suffix, parentDesc, context, False, Nothing, False)

                    choiceNull = New PortalFieldChoice(item, "LinkNullTreatment" & suffix, nullDesc, False, False)
                    choiceNull.AutoValidate = True
                    choiceNull.AddItem("(As the value NULL - e.g. 'IS NULL')", "")
                    choiceNull.AddItem("(As All - ignore this link)", "all")
                    fieldlist.Add(choiceNull)

                    choiceString = New PortalFieldChoice(item, "LinkStringTreatment" & suffix, stringDesc, False, False)
                    choiceString.AutoValidate = True
                    choiceString.AddItem("(Case Insensitive - 'ABC' = 'abc')", "")
                    choiceString.AddItem("(Case Sensitive - 'ABC' differs from 'abc')", "case-sensitive")
                    fieldlist.Add(choiceString)

                    count += 1
                Next
            End Sub
            ''' <summary>
            ''' Copies each criterion value into the matching column of a new data item as a string,
            ''' so a new child row carries its link values; null AsAll criteria are skipped.
            ''' </summary>
            Public Sub AssignLinkValues(ByVal dataitem As IPortalItem)
                For Each crit As DataLinkCriteria In m_criteria
                    Dim isNull As Boolean = (crit.value Is Nothing OrElse TypeOf crit.value Is DBNull)
                    If Not isNull OrElse crit.nullTreatment = DataLinkCriteria.NullTreatmentTypes.AsValue Then
                        dataitem.Value(crit.Column) = CStr(crit.value)
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Collects the parent expressions of the active links, stopping at the first empty
            ''' child and skipping links whose parent expression is empty.
            ''' </summary>
            Public Shared Function GetDataLinkParentFields(ByVal paneItem As IPortalItem) As System.Collections.IList
                Dim ret As New ArrayList, field As String
                For Each suffix As String In PortalData.DataCollection.IndexSuffixes
                    ' Stop looking if null child field.
                    If paneItem.Value("LinkChild" & suffix) = "" Then Exit For

                    field = paneItem.Value("LinkParent" & suffix)
                    If field <> "" Then
                        ret.Add(field)
                    End If
                Next
                Return ret
            End Function
            ''' <summary>
            ''' Subscribes handler to every selector named by a parent expression of the form
            ''' "!Name", using the whole text after "!" as the selector name.
            ''' </summary>
            Public Shared Sub AddSelectorChangedHandlers(ByVal context As PortalData.DataContext, ByVal handler As IPortalSelectable.SelectorChangedEventHandler)
                For Each link As String In GetDataLinkParentFields(context.Item)
                    If link.Substring(0, 1) = "!" Then
                        Dim selector As String = link.Substring(1)
                        AddHandler context.SessionContext.Selectors(selector).SelectorChanged, handler
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Re-raises selector changes picked up during parent evaluation with this link test as
            ''' sender.
            ''' </summary>
            Public Sub OnSelectorChanged(ByVal sender As Object, ByVal e As IPortalSelectable.SelectorChangedEventArgs)
                RaiseEvent SelectorChanged(Me, e)
            End Sub

            Public Event SelectorChanged(ByVal sender As Object, ByVal e As IPortalSelectable.SelectorChangedEventArgs)
        End Class
        Protected m_repository As IPortalItemRepository
        Protected m_parentItem As IPortalItem
        Protected m_items As System.Collections.IList
        Protected m_sourceItem As IPortalItem
        Protected m_settings As System.Collections.IList
        Protected m_types As System.Collections.IList = Nothing

        ''' <summary>
        ''' Suffixes for the numbered link settings; the first is empty so the first link uses the
        ''' bare names such as "LinkChild".
        ''' </summary>
        Public Shared IndexSuffixes() As String = {"", "2", "3", "4", "5", "6", "7", "8", "9"}

        ''' <summary>
        ''' Label and stored-value pairs that callers can offer in choice lists; the brace tokens
        ''' are the stored values.
        ''' </summary>
        Public Shared StockItems_Notset() As NameValue = {New NameValue("(Not Set)", ""), New NameValue("(Empty String)", "{blank}")}
        Public Shared StockItems_NotsetDBNulls() As NameValue = {New NameValue("(Not Set)", ""), New NameValue("(DB Null)", "{dbnull}"), New NameValue("(Empty String)", "{blank}")}
        Public Shared StockItems_TrueFalse() As NameValue = {New NameValue("(True)", "{true}"), New NameValue("(False)", "{false}")}
        ''' <summary>
        ''' Added to a repository by EnsureUniqueIds once duplicate item IDs were found and
        ''' replaced.
        ''' </summary>
        Public Shared ContainsNonUniqueIDsAttribute As New PortalItemRepositoryAttribute("ContainsNonUnique")
        Property Repository() As IPortalItemRepository
            Get
                Return m_repository
            End Get
            Set(ByVal value As IPortalItemRepository)
                m_repository = value
            End Set
        End Property
        Property ParentItem() As IPortalItem
            Get
                Return m_parentItem
            End Get
            Set(ByVal value As IPortalItem)
                m_parentItem = value
            End Set
        End Property
        Property Items() As System.Collections.IList
            Get
                Return m_items
            End Get
            Set(ByVal value As System.Collections.IList)
                m_items = value
            End Set
        End Property
        Property Source() As IPortalItem
            Get
                Return m_sourceItem
            End Get
            Set(ByVal value As IPortalItem)
                m_sourceItem = value
            End Set
        End Property
        Public Property CommonSettings() As System.Collections.IList
            Get
                Return m_settings
            End Get
            Set(ByVal value As System.Collections.IList)
                m_settings = value
            End Set
        End Property

        Public Property CommonTypes() As System.Collections.IList
            Get
                Return m_types
            End Get
            Set(ByVal value As System.Collections.IList)
                m_types = value
            End Set
        End Property
        ''' <summary>
        ''' Pairs each setting name with its type as "name:type", using "String" where the types
        ''' list is missing or shorter. Example: settings {ID, Name} and types {Int32} give
        ''' {"ID:Int32", "Name:String"}. Returns a String array; CommonSettings must be set.
        ''' </summary>
        Public ReadOnly Property CommonSettingWithTypes() As System.Collections.IList
            Get
                Dim ret As New ArrayList
                Dim i As Integer = 0
                For i = 0 To m_settings.Count - 1
                    If Not m_types Is Nothing AndAlso m_types.Count > i Then
                        ret.Add(m_settings.Item(i) & ":" & m_types.Item(i))
                    Else
                        ret.Add(m_settings.Item(i) & ":" & "String")
                    End If
                Next
                Return ret.ToArray(GetType(String))
            End Get
        End Property
        ''' <summary>
        ''' Builds a field-setting choice over the data fields found from the context, optionally
        ''' adding "Parent." fields and "!" selectors below separator entries valued "_1" and "_2",
        ''' then adds it to fieldlist and returns it.
        ''' </summary>
        Public Shared Function CreateFieldSettingChoice(ByVal fieldlist As System.Collections.ArrayList _
                                           , ByVal paneItem As IPortalItem _
                                           , ByVal setting As String _
                                           , ByVal description As FieldDescriptor _
                                           , ByVal context As PortalData.DataContext _
                                           , Optional ByVal reportChange As Boolean = False _
                                           , Optional ByVal autoValidate As Boolean = False _
                                           , Optional ByVal includeSelectors As Boolean = True _
                                           , Optional ByVal inChildContext As Boolean = False _
                                           , Optional ByVal includeSettings As Boolean = True _
                                           , Optional ByVal includeParentSettings As Boolean = True) As PortalFieldChoice
            Dim parentcollection As PortalData.DataCollection = Nothing
            parentcollection = PortalData.DataCollection.CreateCollectionFromContext(paneItem, context, inChildContext, Nothing)
            Dim choice As PortalFieldChoice = New PortalFieldSettingChoice(paneItem, setting, description, parentcollection, reportChange, includeSettings)

            choice.AutoValidate = autoValidate


            ' In a child context, parent fields come from a second lookup that starts above the
            ' pane item, offered as "Parent.Name" to match the "parent." prefix Eval understands.
            If inChildContext Then
                If includeParentSettings Then
                    parentcollection = PortalData.DataCollection.CreateCollectionFromContext(paneItem, context, False, Nothing)
                    Dim settings As System.Collections.ICollection = Nothing, setting2 As String
                    If Not parentcollection Is Nothing Then
                        settings = parentcollection.CommonSettings
                    End If
                    If Not settings Is Nothing Then
                        choice.AddItem("---- Parent Fields ------------------", "_1")
                        Dim sortedCol As New ArrayList(settings)
                        sortedCol.Sort()
                        ' The loop reuses the setting parameter as its variable; the parameter has
                        ' already been used to build the choice.
                        For Each setting In sortedCol
                            setting2 = "Parent." & setting
                            choice.AddItem(setting2, setting2)
                        Next
                    End If
                End If
            End If

            If includeSelectors Then
                choice.AddItem("---- Selectors ------------------", "_2")

                ' Selectors are listed sorted by name, without system selectors, each prefixed
                ' with "!" as Eval expects.
                Dim sortedSelectors As New ArrayList(context.SessionContext.Selectors.Items(True))
                sortedSelectors.Sort()
                For Each selectorName As String In sortedSelectors
                    If Not PortalSelector.IsSystemSelector(selectorName) Then
                        Dim selectorName2 As String = "!" & selectorName
                        choice.AddItem(selectorName2, selectorName2, True)
                    End If
                Next
            End If

            fieldlist.Add(choice)
            Return choice
        End Function
        ''' <summary>
        ''' Only when the context has no data row: starts at the pane item (child context) or its
        ''' parent and climbs ancestors until one builds a collection. Builds are schema-only
        ''' (NoItems) and cachable, so repeated admin rendering reuses the cached repository.
        ''' Returns Nothing when the context has a data row or no ancestor provides data.
        ''' </summary>
        Public Shared Function CreateCollectionFromContext(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal inChildContext As Boolean = False, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As DataCollection

            Dim parentcollection As PortalData.DataCollection = Nothing

            ' Find the first item we can grab data fields from.
            Dim dataitem As IPortalItem = IIf(inChildContext, paneItem, paneItem.ItemParent)
            If context.DataItem Is Nothing Then
                While Not dataitem Is Nothing
                    Dim data As DataContext = New DataContext(context, dataitem, Nothing, context.Pane)
                    parentcollection = PortalData.DataCollection.CreateCollection(dataitem, data, errorHandler, Nothing, RepositoryBuildFlags.NoItems Or RepositoryBuildFlags.Cachable, Nothing)
                    If Not parentcollection Is Nothing Then
                        Exit While
                    End If

                    dataitem = dataitem.ItemParent
                End While
            End If

            Return parentcollection
        End Function

        ''' <summary>
        ''' Builds a choice of script values: caller items first, then fields as "{Name}", parent
        ''' fields as "{Parent.Name}" in a child context, then selectors as "{!Name}" plus
        ''' "{!Name.key}" for keys of a selector's "__raw" Hashtable. The choice is added to
        ''' fieldlist and returned.
        ''' </summary>
        Public Shared Function CreateScriptableChoice(ByVal fieldlist As System.Collections.ArrayList _
                                           , ByVal paneItem As IPortalItem _
                                           , ByVal setting As String _
                                           , ByVal description As FieldDescriptor _
                                           , ByVal context As PortalData.DataContext _
                                           , Optional ByVal reportChange As Boolean = False _
                                           , Optional ByVal additionalItems() As Object = Nothing _
                                           , Optional ByVal inChildContext As Boolean = False) As PortalFieldChoice
            Dim choice As PortalFieldChoice = New PortalFieldChoice(paneItem, setting, description, False, reportChange)

            If Not additionalItems Is Nothing Then
                ' Flattens nested arrays depth-first in their written order by pushing array
                ' elements in reverse. Example: {"A", {"B", "C"}, "D"} adds A, B, C, D. NameValue
                ' adds name and value, strings and enum values add themselves, anything else is
                ' ignored.
                Dim stack As New System.Collections.Stack, thisitem As Object, i As Integer
                stack.Push(additionalItems)
                While stack.Count > 0
                    thisitem = stack.Pop
                    If TypeOf thisitem Is System.Array Then
                        For i = thisitem.Length - 1 To 0 Step -1
                            stack.Push(thisitem(i))
                        Next
                    ElseIf TypeOf thisitem Is NameValue Then
                        choice.AddItem(DirectCast(thisitem, NameValue).Name, DirectCast(thisitem, NameValue).Value)
                    ElseIf TypeOf thisitem Is String Then
                        choice.AddItem(DirectCast(thisitem, String), DirectCast(thisitem, String))
                    ElseIf TypeOf thisitem Is System.Enum Then
                        choice.AddItem(thisitem.ToString, thisitem.ToString)
                    End If
                End While
            End If

            Dim settings As System.Collections.ICollection = Nothing
            ' With a data row the field names come straight from its repository; otherwise from
            ' the nearest ancestor collection.
            If context.DataItem Is Nothing Then
                Dim parentcollection As PortalData.DataCollection
                parentcollection = PortalData.DataCollection.CreateCollectionFromContext(paneItem, context, inChildContext, Nothing)
                If Not parentcollection Is Nothing Then
                    settings = parentcollection.CommonSettings
                End If
            Else
                settings = context.DataItem.Repository.GetCommonSettings
            End If

            If Not settings Is Nothing Then
                choice.AddItem("---- Fields ------------------", "_1")
                Dim sortedCol As New ArrayList(settings)
                sortedCol.Sort()
                For Each setting In sortedCol
                    Dim setting2 As String = "{" & setting & "}"
                    choice.AddItem(setting2, setting2)
                Next
            End If

            If Not context.ParentContext Is Nothing Then
                If inChildContext Then
                    Dim parentcontext As PortalData.DataContext = context.ParentContext
                    Dim parentsettings As System.Collections.ICollection = Nothing
                    If parentcontext.DataItem Is Nothing Then
                        Dim parentcollection As PortalData.DataCollection
                        parentcollection = PortalData.DataCollection.CreateCollectionFromContext(paneItem, parentcontext, False, Nothing)
                        If Not parentcollection Is Nothing Then
                            parentsettings = parentcollection.CommonSettings
                        End If
                    Else
                        parentsettings = parentcontext.DataItem.Repository.GetCommonSettings
                    End If

                    If Not parentsettings Is Nothing Then
                        choice.AddItem("---- Parent Fields ------------------", "_1")
                        Dim sortedCol As New ArrayList(parentsettings)
                        sortedCol.Sort()
                        For Each setting In sortedCol
                            Dim setting2 As String = "{Parent." & setting & "}"
                            choice.AddItem(setting2, setting2)
                        Next
                    End If
                End If
            End If
            ' Validation is turned off before selectors are added, whatever the caller passed,
            ' since selector and field references are not among fixed values.
            choice.AutoValidate = False
            choice.AddItem("---- Selectors ---------------", "_2")

            ' Selector objects are sorted with the default comparer, so PortalSelector must be
            ' comparable for ArrayList.Sort to succeed.
            Dim sortedSelectors As New ArrayList, de As DictionaryEntry
            For Each de In context.SessionContext.Selectors.SelectorsHashTable
                sortedSelectors.Add(de.Value)
            Next
            sortedSelectors.Sort()

            Dim selector As PortalSelector = CType(de.Value, PortalSelector)
            For Each selector In sortedSelectors
                If Not PortalSelector.IsSystemSelector(selector.Name) Then
                    Dim setting2 As String = "{!" & selector.Name & "}"
                    choice.AddItem(setting2, setting2, True)

                    ' A Hashtable under "__raw" supplies the sub-value names offered as
                    ' "{!Selector.key}".
                    Dim raw As Object = selector.Value("__raw")
                    If TypeOf raw Is Hashtable Then
                        For Each dname As String In CType(raw, Hashtable).Keys
                            setting2 = "{!" & selector.Name & "." & dname & "}"
                            choice.AddItem(setting2, setting2, True)
                        Next
                    End If
                End If
            Next

            fieldlist.Add(choice)
            Return choice
        End Function

        ''' <summary>
        ''' Climbs from the pane item's parent to the first ancestor that builds a collection and
        ''' returns its setting names, or "name:type" entries when includeTypeNames is set; an empty
        ''' String array when none does. Builds use NoItems without Cachable, so nothing is cached.
        ''' </summary>
        Public Shared Function GetDataFieldList(ByVal paneItem As IPortalItem _
                                           , ByVal context As PortalData.DataContext _
                                           , ByVal includeTypeNames As Boolean _
                                           ) As System.Collections.IList
            ' Find the first item we can grab data fields from.
            Dim dataitem As IPortalItem = paneItem.ItemParent
            While Not dataitem Is Nothing
                Dim data As DataContext = New DataContext(context, dataitem, Nothing, context.Pane)
                Dim parentcollection As PortalData.DataCollection = PortalData.DataCollection.CreateCollection(dataitem, data, Nothing, Nothing, RepositoryBuildFlags.NoItems, Nothing)
                If Not parentcollection Is Nothing Then
                    If parentcollection.Repository Is Nothing Then Exit While
                    If Not includeTypeNames Then
                        Return parentcollection.CommonSettings
                    Else
                        Return parentcollection.CommonSettingWithTypes
                    End If
                End If
                dataitem = dataitem.ItemParent
            End While
            Return New String() {}
        End Function

        ''' <summary>
        ''' Parses a setting list like:
        ''' One,Two:Number,Three
        ''' in to its component setting
        ''' names and types.
        ''' </summary>
        ''' <param name="listtext">The list to parse</param>
        Public Shared Sub ParseSettingTypesList(ByVal listtext As String, ByVal settingList As System.Collections.IList, ByVal typeList As System.Collections.IList)
            ' Both lists grow in step so index i pairs a setting with its type; only the first
            ' colon splits, nothing is trimmed (" Two" keeps its space), and an empty listtext
            ' adds one empty name with type "String".
            Dim e0() As String = listtext.Split(New Char() {","c}), e As String, pos As Integer
            For Each e In e0
                pos = e.IndexOf(":"c)
                If pos >= 0 Then
                    settingList.Add(e.Substring(0, pos))
                    typeList.Add(e.Substring(pos + 1))
                Else
                    settingList.Add(e)
                    typeList.Add("String")
                End If
            Next
        End Sub
        ''' <summary>
        ''' Choice of provider type names that BuildRepositoryFromItem instantiates by name, plus
        ''' "#shared" for reusing another item's data; cmdOnly leaves out the list, XML, file-system
        ''' and shared entries.
        ''' </summary>
        Public Shared Function GetDataProvidersChoice(ByVal item As IPortalItem, _
                                               ByVal context As PortalData.DataContext, _
                                               ByVal providerSetting As String, _
                                               ByVal descriptor As FieldDescriptor, _
                                               ByVal cmdOnly As Boolean) As PortalFieldChoice
            Dim choice As PortalFieldChoice = New PortalFieldChoice(item, providerSetting, descriptor, False, True)

            choice.AddItem("(Not Set)", "")
            If cmdOnly = False Then
                choice.AddItem("Simple List", "Cybetec.PortalItemRepositoryMemory")
                choice.AddItem("XML", "Cybetec.PortalItemRepositoryDatasetXML")
            End If
            choice.AddItem("Web Service", "Cybetec.PortalItemRepositoryReflection")
            choice.AddItem("MS Access™ File", "Cybetec.PortalItemRepositoryDatasetMSAccess")
            choice.AddItem("SQL SERVER™", "Cybetec.PortalItemRepositoryDatasetSQL")
            choice.AddItem("SQL SERVER Express™ File", "Cybetec.PortalItemRepositoryDatasetSQLExpress")
            choice.AddItem("OLEDB", "Cybetec.PortalItemRepositoryDatasetOLEDB")
            choice.AddItem("ODBC", "Cybetec.PortalItemRepositoryDatasetODBC")
            choice.AddItem("Oracle™", "Cybetec.PortalItemRepositoryDatasetOracle")
            If cmdOnly = False Then
                choice.AddItem("File System", "Cybetec.PortalItemRepositoryFileDir")
                choice.AddItem("From Another Item", "#shared")
            End If
            Return choice
        End Function

        ''' <summary>
        ''' Editor fields for a data source: provider choice, then for "#shared" a choice of other
        ''' items in the related repository that have their own provider, then the provider's own
        ''' fields from a schema-only build, and last a status field from a trial collection build
        ''' whose errors are caught.
        ''' </summary>
        Public Shared Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
            Dim fieldList As New System.Collections.ArrayList()
            fieldList.Add(GetDataProvidersChoice(item, context, "DataProvider", DataSourceSourceProvider, False))

            Dim dataprovider As String = item.Value("DataProvider")
            If dataprovider = "#shared" Then
                Dim fld As New PortalFieldChoice(item, "DataProviderRef", DataSourceSourceItemName, False, True)
                ' Repository enumeration may yield DictionaryEntry pairs or items directly, so
                ' both are unwrapped; entries of other types are skipped.
                For Each itemvalue As Object In context.RelatedRepository()
                    Dim other As IPortalItem = Nothing
                    If TypeOf itemvalue Is DictionaryEntry Then
                        other = DirectCast(DirectCast(itemvalue, DictionaryEntry).Value, IPortalItem)
                    ElseIf TypeOf itemvalue Is IPortalItem Then
                        other = DirectCast(itemvalue, IPortalItem)
                    End If
                    If Not other Is Nothing AndAlso Not item.ItemID = other.ItemID AndAlso other.Value("DataProvider") <> "" Then
                        fld.AddItem(other.ItemName, other.ItemName)
                    End If
                Next
                fieldList.Add(fld)
            End If

            Dim rep As IPortalItemRepository = BuildRepositoryFromItem(item, context, New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.NoItems), Nothing)
            If Not rep Is Nothing Then
                fieldList.AddRange(rep.GetAdminFieldList(item, context, getOnly))
            End If

            If dataprovider <> "" Then
                Dim errorcatcher As New PortalData.DataCollection.CollectionErrorCatcher
                ' The trial build starts at the item itself (child context) and reports "Success",
                ' "Empty" when no collection results, or the caught notices when any error was
                ' raised.
                Dim collection As PortalData.DataCollection = DataCollection.CreateCollectionFromContext(item, context, True, AddressOf errorcatcher.ErrorHandler)
                If errorcatcher.Errors.Count > 0 Then
                    fieldList.Add(New PortalFieldNotices(item, "Status", errorcatcher.Errors, PortalData.DataSourceStatusError, False))
                ElseIf collection Is Nothing Then
                    fieldList.Add(New PortalFieldLabel(item, "Status", "Empty", PortalData.DataSourceStatusCollection, False, 0))
                Else
                    fieldList.Add(New PortalFieldLabel(item, "Status", "Success", PortalData.DataSourceStatusCollection, False, 0))
                End If
            End If

            Return fieldList
        End Function

        ''' <summary>
        ''' Gets the repository through the cache for the given build flags (all items by default)
        ''' and fills a new collection from it; Nothing when no repository could be built.
        ''' </summary>
        Public Shared Function CreateCollection(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing, Optional ByVal dataItem As IPortalItem = Nothing, Optional ByVal options As RepositoryBuildFlags = RepositoryBuildFlags.AllItems, Optional ByVal changeHandler As RepositoryCacheItem.DataSourceChangedEventHandler = Nothing) As PortalData.DataCollection
            Dim collection As New PortalData.DataCollection

            ' Get the data source.
            Dim rep As IPortalItemRepository = collection.GetCachedRepositoryFromItem(paneItem, context, New IPortalItemRepository.BuildOptions(options), errorHandler, changeHandler)

            If Not rep Is Nothing Then
                ' Gather the DataCollection and source item.
                collection.Source = paneItem
                collection.Repository = rep
                collection.ParentItem = rep.Collection
                collection.Items = New PortalItemCollection(rep)

                ' Create array of all unioned setting names.
                collection.CommonSettings = rep.GetCommonSettings
                If TypeOf (rep) Is IPortalItemRepositoryTyped Then
                    collection.CommonTypes = DirectCast(rep, IPortalItemRepositoryTyped).GetCommonTypes
                End If
            Else
                Return Nothing
            End If

            Return collection
        End Function

        ''' <summary>
        ''' Same filling as above but around a repository the caller already has, so no cache lookup
        ''' or build happens.
        ''' </summary>
        Public Shared Function CreateCollection(ByVal rep As IPortalItemRepository, ByVal paneItem As IPortalItem) As PortalData.DataCollection
            Dim collection As New PortalData.DataCollection

            If Not rep Is Nothing Then
                ' Gather the DataCollection and source item.
                collection.Source = paneItem
                collection.Repository = rep
                collection.ParentItem = rep.Collection
                collection.Items = New PortalItemCollection(rep)

                ' Create array of all unioned setting names.
                collection.CommonSettings = rep.GetCommonSettings
                If TypeOf (rep) Is IPortalItemRepositoryTyped Then
                    collection.CommonTypes = DirectCast(rep, IPortalItemRepositoryTyped).GetCommonTypes
                End If
            Else
                Return Nothing
            End If

            Return collection
        End Function

        ''' <summary>
        ''' Key shared by all rows of one pane for one set of build options. Example:
        ''' "PortalItemRep:Context_Main_I12" followed by the options' UniqueID.
        ''' </summary>
        Protected Shared Function GetCacheKey(context As PortalData.DataContext, options As IPortalItemRepository.BuildOptions) As String
            Return "PortalItemRep:" & context.UniqueID(ignoreData:=True) & options.UniqueID
        End Function

        ' Releases a cache. Typically returns object to pool! Will break any active selections in memory that use it.
        Public Shared Sub ReleaseCachedRepository(paneitem As IPortalItem, context As PortalData.DataContext)
            Dim key As String
            ' Only these three flag combinations are removed; repositories cached under other
            ' option combinations stay in the site cache.
            For Each options As IPortalItemRepository.BuildOptions In New IPortalItemRepository.BuildOptions() {New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.Cachable), New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.NoItems Or RepositoryBuildFlags.Cachable), New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.Cachable Or RepositoryBuildFlags.ReadOnlyItems)}
                key = GetCacheKey(context, options)
                If context.Site.InstanceCache.Contains(key) Then
                    context.Site.InstanceCache.Remove(key)
                End If
            Next
        End Sub

        ''' <summary>
        ''' ResetCache drops the cached entry and forces a rebuild; Cachable returns a cached
        ''' repository when its Rep is still set, attaching changeHandler to the cache item even on
        ''' a hit. A cache item whose Rep was cleared by a data-source change falls through to a
        ''' rebuild that replaces it. New repositories are stored only when Cachable is set.
        ''' </summary>
        Private Function GetCachedRepositoryFromItem(paneItem As IPortalItem, context As PortalData.DataContext, Optional options As IPortalItemRepository.BuildOptions = Nothing, Optional errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing, Optional changeHandler As RepositoryCacheItem.DataSourceChangedEventHandler = Nothing) As IPortalItemRepository
            Dim key As String = Nothing

            ' Look for the cached item if caching enabled.
            If Not options Is Nothing Then

                If (options.Flags And (RepositoryBuildFlags.Cachable Or RepositoryBuildFlags.ResetCache)) <> 0 Then
                    key = GetCacheKey(context, options)
                End If

                If (options.Flags And RepositoryBuildFlags.ResetCache) <> 0 Then
                    If context.Site.InstanceCache.Contains(key) Then
                        context.Site.InstanceCache.Remove(key)
                    End If
                ElseIf (options.Flags And RepositoryBuildFlags.Cachable) <> 0 Then
                    Dim cacheitem As RepositoryCacheItem = DirectCast(context.Site.InstanceCache(key), RepositoryCacheItem)
                    If Not cacheitem Is Nothing Then
                        If Not changeHandler Is Nothing Then
                            AddHandler cacheitem.DataSourceChanged, changeHandler
                        End If
                        If Not cacheitem.Rep Is Nothing Then
                            Return cacheitem.Rep
                        End If
                    End If
                End If
            End If

            ' We only end up here if we don't have a cached key and caching is enabled.

            ' Try to build and cache new item.
            Dim rep As IPortalItemRepository = PortalData.DataCollection.BuildRepositoryFromItem(paneItem, context, options, errorHandler)
            If Not rep Is Nothing Then
                If (options.Flags And RepositoryBuildFlags.EnsureUniqueIDs) <> 0 Then EnsureUniqueIds(rep)

                If Not options Is Nothing AndAlso (options.Flags And RepositoryBuildFlags.Cachable) <> 0 Then
                    Dim cacheitem As New RepositoryCacheItem(rep, changeHandler)
                    context.Site.InstanceCache(key) = cacheitem
                ElseIf Not changeHandler Is Nothing Then
                    ' Turn on auto-cache if not cached yet and changehandler requested.
                    Dim cacheitem As New RepositoryCacheItem(rep, changeHandler)
                End If
                Return rep
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Keeps the first item with each ID and gives later duplicates a temporary ID from the
        ''' repository. Example: IDs 5, 7, 5 leave the third item with a new ID. The trace warning
        ''' and the non-unique attribute are added once, on the first duplicate.
        ''' </summary>
        Private Sub EnsureUniqueIds(rep As IPortalItemRepository)
            ' Create temp key list to assign PortalItem IDs uniquely.
            Dim keylist As New Dictionary(Of Integer, IPortalItem)
            Dim seenAlready As Boolean = False

            For Each item As IPortalItem In rep
                If keylist.ContainsKey(item.ItemID) Then
                    item.ItemID = rep.AllocateTempID()
                    If Not seenAlready Then
                        PortalTrace.Current.Trace(PortalTrace.TraceTypeWarning, "Duplicate Keys", "Key Value", item.ItemID, Nothing)
                        rep.Attributes.Add(ContainsNonUniqueIDsAttribute)
                        seenAlready = True
                    End If
                Else
                    keylist.Add(item.ItemID, item)
                End If
            Next
        End Sub

        ''' <summary>
        ''' True for any non-empty provider setting, including the "#shared" marker.
        ''' </summary>
        Public Shared Function DoesItemProvideRepository(ByVal item As IPortalItem) As Boolean
            Dim dataProvider As String = item.Value("DataProvider", Nothing)
            Return Not (dataProvider = "")
        End Function

        ''' <summary>
        ''' Instantiates the type named in providerSetting with Activator.CreateInstance and no
        ''' assembly name, which searches the executing assembly; returns Nothing for an empty
        ''' setting and lets creation errors propagate.
        ''' </summary>
        Public Shared Function BuildCMDProviderFromItem(ByVal item As IPortalItem _
                                             , ByVal context As PortalData.DataContext _
                                             , ByVal providerSetting As String) As IPortalItemRepositoryCMDProvider
            Dim dataProvider As String = item.Value(providerSetting, Nothing)
            Dim provider As IPortalItemRepositoryCMDProvider = Nothing

            If dataProvider <> "" Then
                provider = CType(Activator.CreateInstance(Nothing, dataProvider).Unwrap(), IPortalItemRepositoryCMDProvider)
            End If

            Return provider
        End Function

        ''' <summary>
        ''' Builds a repository from the item's "DataProvider" setting: "#shared" delegates to a
        ''' PortalSharedRepository one level deeper, "#combined" yields Nothing, and any other name
        ''' is instantiated as a repository type. errorHandler is both subscribed to the
        ''' repository's ReportError and passed to BuildFromItem. Creation and build exceptions
        ''' become a "Notice_FilterError" notice through errorHandler, or are dropped when there is
        ''' none.
        ''' </summary>
        Public Shared Function BuildRepositoryFromItem(ByVal item As IPortalItem _
                                                       , ByVal context As PortalData.DataContext _
                                                       , Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing _
                                                       , Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing _
                                                       , Optional ByVal recursecount As Integer = 0 _
                                                       ) As IPortalItemRepository
            If item Is Nothing Then Return Nothing

            Dim dataProvider As String = item.Value("DataProvider", Nothing)

            ' Check for shared middleware.
            If dataProvider = "#shared" Then
                ' Shared references may point at items that are themselves shared; the depth limit
                ' ends such chains, including cycles, after a few steps.
                If recursecount > 5 Then Return Nothing
                Dim rep As New PortalSharedRepository(recursecount + 1)
                If rep.BuildFromItem(item, context, options, errorHandler) Then
                    Return rep
                End If
            ElseIf dataProvider = "#combined" Then
            ElseIf Not dataProvider Is Nothing Then
                Try
                    Dim rep As IPortalItemRepository = DirectCast(Activator.CreateInstance(Nothing, dataProvider).Unwrap(), IPortalItemRepository)
                    If Not rep Is Nothing Then
                        If Not errorHandler Is Nothing Then
                            AddHandler rep.ReportError, errorHandler
                        End If
                        If rep.BuildFromItem(item, context, options, errorHandler) Then
                            Return rep
                        End If
                    End If
                Catch e As Exception
                    If Not errorHandler Is Nothing Then
                        errorHandler.Invoke(item, New PortalItemErrorEventArgs("Notice_FilterError", item, e))
                    End If
                End Try
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Creates a new row under ParentItem, blank or copied with children from templateitem,
        ''' then detaches it while keeping its ItemParent, so it is not in the repository yet. It is
        ''' prepared by the repository and given ItemID -4; KeepNewItemFromLimbo attaches it once
        ''' the caller keeps it.
        ''' </summary>
        Public Function CreateNewItemInLimbo(context As PortalData.DataContext, templateitem As IPortalItem) As IPortalItem
            Dim parent As IPortalItem = ParentItem, newItem As IPortalItem

            If templateitem Is Nothing Then
                newItem = parent.CreateChildItem("__ListItem")
            Else
                Dim itemlist As New ArrayList
                itemlist.Add(templateitem)
                newItem = PortalItemHelper.ImportCopyWithChildren(parent, itemlist, False, Inheritance.NoConnect)(0)
            End If

            ' Detach the new item from the repository.
            parent.DetachChild(newItem)
            newItem.ItemParent = parent

            ' Try to pre-conform it. (It doesn't do much.)
            Repository.PrepNewItem(newItem)
            newItem.ItemID = -4

            Return newItem
        End Function

        ''' <summary>
        ''' Reattaches a row made by CreateNewItemInLimbo and saves its children recursively when it
        ''' has any.
        ''' </summary>
        Public Sub KeepNewItemFromLimbo(newitem As IPortalItem)
            ParentItem.AttachChild(newitem)
            If newitem.HasChildren Then
                PortalItemHelper.SaveRecursive(newitem)
            End If
        End Sub

        Public Class CollectionException
        End Class

        ''' <summary>
        ''' Carries the item, setting name and pane of a failed field write; SetValue fills in the
        ''' pane when a deeper caller left it empty.
        ''' </summary>
        Public Class ColumnDataException
            Inherits System.Exception

            Public Property Item As IPortalItem
            Public Property SettingName As String
            Public Property Pane As Control
            Public Sub New(message As String, item As IPortalItem, settingName As String, pane As Control, innerException As Exception)
                MyBase.New(message, innerException)
                Me.Item = item
                Me.SettingName = settingName
                Me.Pane = pane
            End Sub
        End Class

        ''' <summary>
        ''' Collects the notices from repository error events so GetAdminFieldList can show them
        ''' after a trial build.
        ''' </summary>
        Protected Class CollectionErrorCatcher
            Private m_errors As New System.Collections.Generic.List(Of PortalNotice)
            Public ReadOnly Property Errors As System.Collections.Generic.List(Of PortalNotice)
                Get
                    Return m_errors
                End Get
            End Property
            Public Sub ErrorHandler(ByVal sender As Object, ByVal pierArgs As PortalItemErrorEventArgs)
                m_errors.Add(pierArgs.Notice)
            End Sub
        End Class

        ''' <summary>
        ''' Cache entry for a built repository. The repository's DataSourceChanged is hooked only
        ''' when a handler is given to the constructor; on change Rep is cleared, so the next
        ''' Cachable lookup rebuilds, and the event is passed on to subscribers.
        ''' </summary>
        Public Class RepositoryCacheItem
            Public Rep As IPortalItemRepository
            Public Event DataSourceChanged(ByVal sender As Object, ByVal args As EventArgs)
            Public Sub New(rep As IPortalItemRepository, ByVal handler As DataSourceChangedEventHandler)
                Me.Rep = rep
                If Not handler Is Nothing Then
                    AddHandler DataSourceChanged, handler
                    AddHandler rep.DataSourceChanged, AddressOf OnDataSourceChanged
                End If
            End Sub
            Protected Sub OnDataSourceChanged(ByVal sender As Object, ByVal args As EventArgs)
                Rep = Nothing
                RaiseEvent DataSourceChanged(sender, args)
            End Sub
        End Class
    End Class
#End Region
End Class
