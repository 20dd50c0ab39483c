' Models the portal's domains and sites as XML-serialised configuration and resolves the item
' repository each site works with. A PortalSites instance holds DomainInfo objects; LoadDomain
' reads each one from a domain file and links every SiteInfo back to its DomainInfo, and
' SaveDomain writes it back. A SiteInfo gets its items through its domain's StorageInfo, which
' loads them through the PortalItems class ("sqlserverblob") or from a per-site file ("file").
' That storage adds the shared Standard and Modules repositories and keeps the result in the
' ASP.NET cache under a per-site key until Reload or RemoveSite clears it. Optional versioning and
' customisation storages, subclasses of StorageInfo, can supply a layer over those base items.
' Most paths read HttpContext.Current, so they expect to run inside a web request.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports Cybetec.Data
Imports Cybetec.ExpressionNamespace
Imports Cybetec.Presentation

''' <summary>
''' Outer type that nests all the site and domain types and also acts as the root lookup object. Its
''' default GetSite property turns "Domain.Site" IDs into SiteInfo objects, and the shared Sites
''' property keeps one cached instance per application.
''' </summary>
Public Class PortalSites

#Region "Collections (type-safe) of Portal Sites"

    '''' <summary>Represents a collection of sites within a domain.</summary>
    Public Class SiteCollection
        Inherits CollectionBase

        ''' <summary>
        ''' Raises Added only after the site is in the list, so handlers can already find it there;
        ''' the Name-indexer setter appends without raising this event.
        ''' </summary>
        Public Sub Add(ByVal Site As SiteInfo)
            Me.List.Add(Site)
            RaiseEvent Added(Site, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Raised only by Add, with the added SiteInfo as sender rather than the collection itself.
        ''' </summary>
        Public Event Added(ByVal sender As Object, ByVal args As EventArgs)

        ''' <summary>
        ''' Positional access; an index outside 0 to Count-1 makes the underlying list throw
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Default Public Property Site(ByVal Index As Integer) As SiteInfo
            Get
                Return CType(Me.List.Item(Index), SiteInfo)
            End Get
            Set(ByVal Value As SiteInfo)
                Me.List.Item(Index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Case-insensitive linear search by Name, so looking up "home" finds a site named "Home".
        ''' The getter returns Nothing when no site matches; the setter replaces the first match in
        ''' place or, when there is none, appends the value.
        ''' </summary>
        Default Public Property [Site](ByVal Name As String) As SiteInfo
            Get
                Dim candidate As SiteInfo
                For Each candidate In Me.List
                    If String.Compare(candidate.Name, Name, True) = 0 Then
                        Return candidate
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As SiteInfo)
                Dim i As Integer
                For i = 0 To Me.List.Count - 1
                    ' Me.List.Item(i) is typed Object, so .Name is resolved by late binding at run
                    ' time.
                    If String.Compare(Me.List.Item(i).Name, Name, True) = 0 Then
                        Me.List.Item(i) = Value
                        Exit Property
                    End If
                Next
                Me.List.Add(Value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the site names in list order; an empty collection gives a zero-length array,
        ''' because arr is then declared with upper bound -1.
        ''' </summary>
        Public Function ToStringArray() As String()
            Dim i As Integer
            Dim arr(Me.List.Count - 1) As String
            For i = 0 To Me.List.Count - 1
                arr(i) = Me(i).Name
            Next
            Return arr
        End Function

        ''' <summary>
        ''' Removal matches with Equals against the stored items; CollectionBase throws
        ''' ArgumentException when the site is not in the list.
        ''' </summary>
        Public Sub Remove(ByVal site As SiteInfo)
            Me.List.Remove(site)
        End Sub

    End Class

#End Region

#Region "Definitions for Portal Sites"

    '''' <summary>Contains specific information on the state of a Portal Site</summary>
    Public Class SiteState

        ''' <summary>The name of the portal user that is doing the customisation. An empty name will disable customisation and will refer to the base portal site.</summary>
        Public CustomizationUser As String = ""

        ''' <summary>The name of the active version for a portal site. An empty name will disable site versioning and refer to the base portal site.</summary>
        Public ActiveVersion As String = ""

        ''' <summary>
        ''' Resolves the current request's customisation user and active version. The user comes
        ''' from the authenticated identity, so anonymous visitors get an empty CustomizationUser. A
        ''' non-empty SiteVersion request parameter wins and is also written to the session
        ''' selector, so later requests without the parameter keep that version; otherwise the
        ''' stored selector value is used. Needs a live HttpContext and a "SiteVersion" selector in
        ''' sessionContext.
        ''' </summary>
        Public Sub New(ByVal sessionContext As IPortalSessionContext)
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
                CustomizationUser = System.Web.HttpContext.Current.User.Identity.Name
            Else
                CustomizationUser = ""
                ' remove customisation for visitor
            End If

            ' Get version settings
            Dim versionSetting As String = System.Web.HttpContext.Current.Request.Params("SiteVersion")
            ' VB string comparison treats Nothing as equal to "", so a missing parameter also
            ' takes the Else branch.
            If (versionSetting <> "") Then
                ActiveVersion = versionSetting
                sessionContext.Selectors("SiteVersion").Value = versionSetting
            Else
                ActiveVersion = CStr(sessionContext.Selectors("SiteVersion").Value)
            End If
        End Sub

        ''' <summary>
        ''' Leaves both fields empty, which means the base site with no user or version;
        ''' CheckIntegrity and the template methods use this form, so they do not depend on the
        ''' current request.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Serialisable update schedule for a site: the mode, the time of the last update and the
    ''' interval, with the interval stored as whole hours.
    ''' </summary>
    Public Class UpdatePlan

        Public Sub New()
        End Sub

        Public Sub New(ByVal interval As Interval)
            Me.UpdateInterval = interval
        End Sub

        Protected m_lastUpdate As DateTime = DateTime.MinValue
        ''' <remarks>This property indicates the last time the status was updated. If the data is not present it is presumed that all sites need to be updated. (Scheduled Update Mode)</remarks>
        <XmlAttribute()> _
        Public Property LastUpdate() As DateTime
            Get
                Return m_lastUpdate
            End Get
            Set(ByVal value As DateTime)
                m_lastUpdate = value
            End Set
        End Property

        Protected m_updateInterval As Interval = UpdatePlan.Interval.None
        ''' <remarks>This property indicates the frequency at which the trigger/scheduler should be set.</remarks>
        <XmlAttribute()> _
        Public Property UpdateInterval() As Interval
            Get
                Return m_updateInterval
            End Get
            Set(ByVal value As Interval)
                m_updateInterval = value
            End Set
        End Property

        Protected m_updateIntervalSpan As TimeSpan = TimeSpan.Zero
        ''' <remarks>This property is used to store serialized version of UpdateIntervalSpan (for persistence purposes)</remarks>
        <XmlAttribute()> _
        Public Property UpdateIntervalHours() As Integer
            Get
                ' Persisted form of the interval span. CInt rounds halves to even, so 90 minutes
                ' (1.5 hours) serialises as 2, and 150 minutes (2.5 hours) also as 2.
                Return CInt(m_updateIntervalSpan.TotalHours)
            End Get
            Set(ByVal value As Integer)
                ' Reading the attribute rebuilds the span, e.g. 3 becomes a 3-hour TimeSpan; any
                ' sub-hour part is lost on a round trip.
                m_updateIntervalSpan = TimeSpan.FromHours(value)
            End Set
        End Property

        ''' <remarks>This property indicates the actual interval between updates (used for the AsPerSiteInterval update mode)</remarks>
        <XmlIgnore()> _
        Public Property UpdateIntervalSpan() As Object
            Get
                ' Typed Object but backed by a TimeSpan. The setter converts at run time, so the
                ' value it gets has to hold a TimeSpan.
                Return m_updateIntervalSpan
            End Get
            Set(ByVal value As Object)
                m_updateIntervalSpan = value
            End Set
        End Property

        ''' <summary>
        ''' The default mode is None, from m_updateInterval's initialiser; XmlSerializer writes the
        ''' mode by member name in the attribute.
        ''' </summary>
        Public Enum Interval
            None
            Scheduled
            AsPerSiteInterval
        End Enum

    End Class

    '''' <summary>Contains descriptive information on a portal site.</summary>
    Public Class SiteInfo

#Region "Core Site Info"

#Region "Storage Backing Fields"

        ' These backing fields will be storing the actualy data.
        Protected m_name As String = Nothing
        ''' <summary>
        ''' Nothing here means no title was set, which makes Title fall back to Name.
        ''' </summary>
        Protected m_title As String = Nothing
        Protected m_description As String = Nothing
        ''' <summary>
        ''' XmlSerializer leaves fields alone when their attribute is absent, so a site read without
        ''' a Category attribute keeps "Site".
        ''' </summary>
        Protected m_category As String = "Site" ' Default Category
        Protected m_internal As Boolean = False ' Default Internal behaviour

#End Region

        ' The first bit is the 'get everything out in the config file' stuff
        <XmlAttribute()> _
        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        ' The next bit is the additional descriptive properties that should go into the config file if different from the Name

        <XmlAttribute()> _
        Public Property Title() As String
            Get
                ' Returns m_name only when m_title is Nothing; an empty title string comes back as
                ' is. Example: Name "Home" with no title gives "Home". Because the getter is what
                ' gets serialised, saving writes Title="Home", and after reloading the title is
                ' set explicitly.
                Return CStr(IIf(m_title Is Nothing, m_name, m_title))
            End Get
            Set(ByVal value As String)
                m_title = value
            End Set
        End Property

        ''' <summary>
        ''' Written as a child element; IsNullable makes a Nothing description appear as an element
        ''' marked xsi:nil instead of being left out.
        ''' </summary>
        <XmlElement(ElementName:="Description", IsNullable:=True)> _
        Public Property Description() As String
            Get
                Return m_description
            End Get
            Set(ByVal value As String)
                m_description = value
            End Set
        End Property

        <XmlAttribute()> _
        Public Property Category() As String
            Get
                Return m_category
            End Get
            Set(ByVal value As String)
                m_category = value
            End Set
        End Property

        ''' <summary>
        ''' String wrapper for XML. CStr writes "True" or "False"; on reading, CBool accepts those
        ''' words or numeric text, and any other text throws during deserialisation.
        ''' </summary>
        <XmlAttribute("Internal")> _
        Public Property InternalSerialize() As String
            Get
                Return CStr(m_internal)
            End Get
            Set(ByVal value As String)
                m_internal = CBool(value)
            End Set
        End Property

        ''' <summary>
        ''' Typed access for code. It shares m_internal with InternalSerialize and is kept out of
        ''' XML, so the flag appears only once in the file.
        ''' </summary>
        <XmlIgnore()> _
        Public Property Internal() As Boolean
            Get
                Return m_internal
            End Get
            Set(ByVal value As Boolean)
                m_internal = value
            End Set
        End Property

#End Region

        ''' <summary>This elemnt allows to specify file areas directly in the site file.</summary>
        <XmlElement("SiteFileArea", IsNullable:=True)> _
        Public FileAreas As New FileAreaCollection()

        Protected m_copySourceUrl As String
        <XmlAttribute()> _
        Public Property CopySourceUrl() As String
            Get
                Return m_copySourceUrl
            End Get
            Set(ByVal value As String)
                m_copySourceUrl = value
            End Set
        End Property

        Protected m_updatePlan As UpdatePlan
        ''' <summary>
        ''' Has no XML attribute, so it is serialised as a child element named UpdatePlan, and left
        ''' out when Nothing.
        ''' </summary>
        Public Property UpdatePlan() As UpdatePlan
            Get
                Return m_updatePlan
            End Get
            Set(ByVal value As UpdatePlan)
                m_updatePlan = value
            End Set
        End Property

        ''' <summary>
        ''' Back-reference that is kept out of XML and restored by LoadDomain or DomainInfo.AddSite;
        ''' PortalItems, QualifiedName without an argument, AvailableAreas and Reload all
        ''' dereference it.
        ''' </summary>
        <XmlIgnore()> _
        Public Domain As DomainInfo = Nothing
        ''' <summary>
        ''' Optional layers over the base items; PortalItems consults each only when it is present
        ''' and Enabled.
        ''' </summary>
        Public Customization As CustomizationInfo
        Public Versioning As VersioningInfo

        ''' <summary>
        ''' Only this field is persisted; the Status property below is the view code uses and
        ''' filters what gets stored.
        ''' </summary>
        <XmlAttribute(AttributeName:="Status")> _
        Public SavedStatus As SiteStatus = SiteStatus.Active


#Region "Operation functions"

        <XmlIgnore()> _
        Public ReadOnly Property SiteItem() As IPortalItem
            Get
                ' Default-property call with a Nothing state, which gives the layered repository;
                ' the site item is the entry named after the site itself.
                Dim items As IPortalItemRepository = Me.PortalItems(Nothing)
                If items IsNot Nothing Then
                    Return items(Me.Name)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Base items always come from Domain.Storage first and are then passed to an enabled upper
        ''' layer as inheritedItems, where StorageInfo.GetItems registers them as "Base". A layer
        ''' that returns a repository is linked to the base through EnsureInheritance with the site
        ''' name and then returned in place of the base.
        ''' </summary>
        <XmlIgnore()> _
        Default Public ReadOnly Property PortalItems(ByVal state As SiteState, Optional ByVal createIfMissing As Boolean = False) As IPortalItemRepository
            Get
                Dim items As IPortalItemRepository = Me.Domain.Storage.GetItems(Me, state, Nothing, createIfMissing)
                ' Versioning is checked before customisation, so when both are enabled and
                ' versioning yields a repository, customisation is not consulted.
                If Versioning IsNot Nothing AndAlso Versioning.Enabled Then
                    Dim versionedItems As IPortalItemRepository = Versioning.GetItems(Me, state, items, False)
                    If versionedItems IsNot Nothing Then
                        PortalItemHelper.EnsureInheritance(versionedItems, items, Me.Name)
                        Return versionedItems
                    End If
                End If
                If Customization IsNot Nothing AndAlso Customization.Enabled Then
                    Dim userItems As IPortalItemRepository = Customization.GetItems(Me, state, items, False)
                    If userItems IsNot Nothing Then
                        PortalItemHelper.EnsureInheritance(userItems, items, Me.Name)
                        Return userItems
                    End If
                End If
                ' Falls back to the base items. These can be Nothing when file storage has no file
                ' and createIfMissing is False, or when loading failed.
                Return items
            End Get
        End Property

        ''' <summary>
        ''' Only drops the cached repository through the storage, which always reports True; the
        ''' data is read again on the next PortalItems access.
        ''' </summary>
        Public Function Reload(ByVal state As SiteState) As Boolean
            Return Me.Domain.Storage.Reload(Me, state)
        End Function

        ''' <summary>
        ''' Builds "Domain.Site", e.g. domain "Default" and site "Home" give "Default.Home". An
        ''' explicit domain argument takes precedence over the site's own Domain field; without one,
        ''' Me.Domain has to be set.
        ''' </summary>
        Public ReadOnly Property QualifiedName(Optional ByVal Domain As DomainInfo = Nothing) As String
            Get
                If Not Domain Is Nothing Then
                    Return Domain.Name & "." & Me.Name
                Else
                    Return Me.Domain.Name & "." & Me.Name
                End If
            End Get
        End Property

        ''' <summary>
        ''' Flags enum: Active is 0, meaning no flag is set, and the other members are single bits
        ''' that can be combined, e.g. Disabled Or Hidden = 9.
        ''' </summary>
        <Flags()> _
        Public Enum SiteStatus
            Active = 0
            Disabled = 1
            Unavailable = 2
            [Protected] = 4
            Hidden = 8

            ''' <summary>
            ''' Mask of bits 1, 8 and 16 that the Status setter applies; it keeps Disabled and
            ''' Hidden but not Unavailable or Protected.
            ''' </summary>
            Saveable = 25
        End Enum

        <XmlIgnore()> _
        Public Property Status() As SiteStatus
            Get
                Dim currentStatus As SiteStatus = SavedStatus
                Return currentStatus
            End Get
            Set(ByVal value As SiteStatus)
                ' Bits outside Saveable are dropped before storing. Setting Disabled Or Protected
                ' (5) stores 5 And 25 = 1, i.e. Disabled, and setting Unavailable (2) stores
                ' Active.
                SavedStatus = (value And SiteStatus.Saveable)
            End Set
        End Property

        <XmlIgnore()> _
        Public ReadOnly Property StatusText() As String
            Get
                ' Flags ToString lists the set names, so 9 gives "Disabled, Hidden" and 0 gives
                ' "Active".
                Return Status.ToString()
            End Get
        End Property

        Public Function ResolveResourceUrlToLocalPath(ByVal ResourceUrl As String, ByVal context As PortalData.DataContext) As String
            ' Wraps the URL in a ResourceUrl bound to this site and returns its LocalPath for the
            ' given data context.
            Return (New Cybetec.PortalFile.ResourceUrl(Me, ResourceUrl).LocalPath(context))
        End Function

        <XmlIgnore()> _
        Public ReadOnly Property AvailableAreas() As FileAreaCollection
            Get
                ' Builds a new collection on each call, with site areas first and domain areas
                ' after them. Since the name indexer returns the first match, a site area hides a
                ' domain area of the same name. Changing the result affects neither source.
                Dim AvailableFileAreas As New FileAreaCollection()
                AvailableFileAreas.AddRange(Me.FileAreas)
                AvailableFileAreas.AddRange(Me.Domain.FileAreas)
                Return AvailableFileAreas
            End Get
        End Property

        <XmlIgnore()> _
        Public ReadOnly Property Pages() As System.Collections.IList
            Get
                ' Pages of the layered repository for a Nothing state.
                Return PortalItemHelper.GetPages(Me.PortalItems(Nothing))
            End Get
        End Property

#End Region

        ''' <summary>This function introduces a new fix system to repair broken data or update to new data.</summary>
        Public Sub Fix()
            ' Runs the integrity check with repair enabled and discards the report.
            CheckIntegrity(True)
        End Sub

        ''' <summary>
        ''' Works on base data through an empty SiteState and throws when the repository or the site
        ''' item is missing. BeginMultipleSave and EndMultipleSave bracket the check, and the
        ''' Finally closes the batch even when PortalIntegrity throws.
        ''' </summary>
        Public Function CheckIntegrity(ByVal fixProblems As Boolean) As PortalIntegrity.SiteIntegrityReport
            Dim items As IPortalItemRepository = Me.PortalItems(New SiteState(), False)
            If items Is Nothing Then
                Throw New Exception(String.Format("Could not get items for site '{0}'.", Me.Name))
            End If
            Dim siteItem As IPortalItem = items.GetItem(Me.Name)
            If siteItem Is Nothing Then
                Throw New Exception(String.Format("Could not get site item for site '{0}'.", Me.Name))
            End If
            items.BeginMultipleSave()
            Try
                Return PortalIntegrity.CheckIntegrity(siteItem, fixProblems)
            Finally
                items.EndMultipleSave()
            End Try
        End Function

        ''' <summary>
        ''' Replaces the site's Layout sub-item with the first element of an XML template file. The
        ''' current Layout is first relabelled LayoutBackup, so that the imported item is the only
        ''' one with subtype Layout. The backup is detached once the new layout has been attached,
        ''' connected, labelled and saved. Any exception restores the backup's Layout subtype and is
        ''' rethrown wrapped. A malformed URL or a missing file throws before anything changes.
        ''' </summary>
        Public Sub SetSiteTemplate(ByVal templateResUrl As String)
            If (PortalFile.ResourceUrl.IsResourceUrl(templateResUrl)) Then
                ' Resolved without a site or a data context.
                Dim templateResource As New Cybetec.PortalFile.ResourceUrl(Nothing, templateResUrl)
                Dim templateFilename As String = templateResource.LocalPath(Nothing)
                If (System.IO.File.Exists(templateFilename)) Then
                    Dim items As IPortalItemRepository = Me.PortalItems(New SiteState(), False)
                    If (items IsNot Nothing) Then
                        Dim siteItem As IPortalItem = items(Me.Name)
                        If (siteItem IsNot Nothing) Then
                            Dim backupLayoutItem As IPortalItem = PortalItemHelper.GetSubItem(siteItem, "Layout")
                            If (backupLayoutItem IsNot Nothing) Then
                                PortalItemHelper.SetSubType(backupLayoutItem, "LayoutBackup")
                            End If
                            Try
                                Dim templateDoc As New XmlDocument()
                                templateDoc.Load(templateFilename)
                                ' Only one element is used: non-element nodes such as comments and
                                ' whitespace are skipped, and Exit Sub returns after the first
                                ' element is imported.
                                For Each node As XmlNode In templateDoc.DocumentElement.ChildNodes
                                    If (node.NodeType = XmlNodeType.Element) Then
                                        ' Imported with inheritance left unconnected;
                                        ' ConnectInheritance runs only after AttachChild has
                                        ' placed the item under the site item.
                                        Dim layoutItem As IPortalItem = PortalItemHelper.ImportFromXML(items, Nothing, node, True, Inheritance.NoConnect)
                                        If (layoutItem Is Nothing) Then
                                            Exit For
                                        End If
                                        siteItem.AttachChild(layoutItem)
                                        PortalItemHelper.ConnectInheritance(layoutItem)
                                        PortalItemHelper.SetSubType(layoutItem, "Layout")
                                        PortalItemHelper.SaveRecursive(layoutItem)
                                        If (Not backupLayoutItem Is Nothing) Then
                                            ' The backup is removed only after the new layout has
                                            ' been saved recursively.
                                            items.DetachItem(backupLayoutItem)
                                        End If
                                        Exit Sub
                                    End If
                                Next
                            Catch ex As Exception
                                ' Gives the old layout its Layout subtype back before the wrapped
                                ' exception is thrown.
                                If (Not backupLayoutItem Is Nothing) Then
                                    PortalItemHelper.SetSubType(backupLayoutItem, "Layout")
                                End If
                                Throw New Exception("Could not load and attach template.", ex)
                            End Try
                        End If
                    End If
                Else
                    Throw New Exception("Template does not exist.")
                End If
            Else
                Throw New Exception("Incorrectly formed Resource Url")
            End If
        End Sub

        ''' <summary>
        ''' Writes the site's Layout sub-item as a template. The document gets an XML declaration
        ''' and a "portalitems" root holding the exported layout, and is saved to the local path of
        ''' the resource URL, overwriting any file there. A missing repository, site item or layout
        ''' throws.
        ''' </summary>
        Public Sub SaveSiteTemplate(ByVal templateResUrl As String)
            If (PortalFile.ResourceUrl.IsResourceUrl(templateResUrl)) Then
                Dim templateResource As New Cybetec.PortalFile.ResourceUrl(Nothing, templateResUrl)
                Dim templateFilename As String = templateResource.LocalPath(Nothing)
                Dim items As IPortalItemRepository = Me.PortalItems(New SiteState(), False)
                If (Not items Is Nothing) Then
                    Dim siteItem As IPortalItem = items(Me.Name)
                    If (Not siteItem Is Nothing) Then
                        Dim layoutItem As IPortalItem = PortalItemHelper.GetSubItem(siteItem, "Layout")
                        If (Not layoutItem Is Nothing) Then
                            Dim templateDoc As New XmlDocument()
                            templateDoc.AppendChild(templateDoc.CreateXmlDeclaration("1.0", Nothing, Nothing))
                            ' SetSiteTemplate ignores the root's name and imports the first
                            ' element under it, so a file saved here can be loaded back there.
                            Dim rootNode As XmlNode = templateDoc.CreateElement("portalitems")
                            templateDoc.AppendChild(rootNode)
                            PortalItemHelper.ExportToXML(layoutItem, rootNode, True, False)
                            templateDoc.Save(templateFilename)
                        Else
                            Throw New Exception("No layout item was found.")
                        End If
                    Else
                        Throw New Exception("No site item was found.")
                    End If
                Else
                    Throw New Exception("Site items could not be loaded.")
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Typed list of PortalFile.Area objects with case-insensitive name lookup, used for site-level
    ''' areas, domain-level areas and the merged view in AvailableAreas.
    ''' </summary>
    Public Class FileAreaCollection
        Inherits CollectionBase

        Public Sub Add(ByVal fileArea As Cybetec.PortalFile.Area)
            Me.List.Add(fileArea)
        End Sub

        ''' <summary>
        ''' Appends each area in order without checking names, so the merged list can hold two areas
        ''' with the same name.
        ''' </summary>
        Public Sub AddRange(ByVal fileAreas As FileAreaCollection)
            For Each fileArea As PortalFile.Area In fileAreas
                Me.List.Add(fileArea)
            Next
        End Sub

        Default Public Property Item(ByVal Index As Integer) As PortalFile.Area
            Get
                Return CType(Me.List.Item(Index), PortalFile.Area)
            End Get
            Set(ByVal Value As PortalFile.Area)
                Me.List.Item(Index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Same rules as the site collection: the getter returns the first case-insensitive match
        ''' or Nothing, and the setter replaces the first match or appends.
        ''' </summary>
        Default Public Property Item(ByVal Name As String) As PortalFile.Area
            Get
                Dim fileArea As PortalFile.Area
                For Each fileArea In Me.List
                    If String.Compare(fileArea.Name, Name, True) = 0 Then
                        Return fileArea
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As PortalFile.Area)
                Dim i As Integer
                For i = 0 To Me.List.Count - 1
                    If String.Compare(Me.List.Item(i).Name, Name, True) = 0 Then
                        Me.List.Item(i) = Value
                        Exit Property
                    End If
                Next
                Me.List.Add(Value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the list index boxed as Object, or -1 when the area is not present.
        ''' </summary>
        Public Function IndexOf(ByVal value As PortalFile.Area) As Object
            Return Me.List.IndexOf(value)
        End Function

        ''' <summary>
        ''' Area names in list order; an empty collection gives a zero-length array.
        ''' </summary>
        Public Function ToStringArray() As String()
            Dim i As Integer
            Dim arr(Me.List.Count - 1) As String
            For i = 0 To Me.List.Count - 1
                arr(i) = Me(i).Name
            Next
            Return arr
        End Function

    End Class

    '''' <summary>Represents a collection of domains.</summary>
    Public Class DomainCollection
        Inherits CollectionBase

        ''' <summary>
        ''' Unlike SiteCollection.Add, this raises no event and does not check for an existing name.
        ''' </summary>
        Public Sub Add(ByVal Domain As DomainInfo)
            Me.List.Add(Domain)
        End Sub

        Default Public Property Domain(ByVal Index As Integer) As DomainInfo
            Get
                Return CType(Me.List.Item(Index), DomainInfo)
            End Get
            Set(ByVal Value As DomainInfo)
                Me.List.Item(Index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Case-insensitive name lookup used by GetSite; returns Nothing when no domain matches.
        ''' </summary>
        Default Public Property [Domain](ByVal Name As String) As DomainInfo
            Get
                Dim candidate As DomainInfo
                For Each candidate In Me.List
                    If String.Compare(candidate.Name, Name, True) = 0 Then
                        Return candidate
                    End If
                Next
                Return Nothing
            End Get
            Set(ByVal Value As DomainInfo)
                Dim i As Integer
                For i = 0 To Me.List.Count - 1
                    If String.Compare(Me.List.Item(i).Name, Name, True) = 0 Then
                        Me.List.Item(i) = Value
                        Exit Property
                    End If
                Next
                Me.List.Add(Value)
            End Set
        End Property

        Public Function ToStringArray() As String()
            Dim i As Integer
            Dim arr(Me.List.Count - 1) As String
            For i = 0 To Me.List.Count - 1
                arr(i) = Me(i).Name
            Next
            Return arr
        End Function

    End Class

    ''' <summary>This class defines the storage method and location for any unit of storage.</summary>
    Public Class StorageInfo

        ''' <summary>This attribute holds the method of the storage. The name of the method should correspond to an implemented storage method in Cybetec2.AppCode.Portal.PortalSites.</summary>
        <XmlAttribute()> _
        Public Method As String = "sqlserverblob"

        ''' <summary>This attribute holds an optional filename in case the method requires this.</summary>
        <XmlAttribute()> _
        Public Filename As String = Nothing

        ''' <summary>This function returns the name of the site that stores the items for the given base site.</summary>
        ''' <remarks>This function exists to offload the code that determines the name of the related site. As such it is meant to be overridden and can operate solely on the site name (without retrieving the siteinfo object).</remarks>
        <XmlIgnore()> _
        Default Public Overridable ReadOnly Property RelatedSiteName(ByVal baseSitename As String, ByVal state As SiteState) As Object
            Get
                ' By default this is simply the site itself
                Return baseSitename
            End Get
        End Property

        ''' <summary>This helper function provides the basic cache name for lookup functions in the cache given a base site.</summary>
        ''' <remarks>This function can be overridden, but basically this is the base formula for cache data.</remarks>
        Public Function CacheName(ByVal site As SiteInfo) As String
            ' The key is "PortalItems_" plus the qualified name, e.g. "PortalItems_Default.Home".
            ' GetItems, Reload and RemoveSite all use it, so they act on the same cache entry.
            Return ("PortalItems_" & site.QualifiedName(site.Domain))
        End Function

        ''' <summary>The function used to get an item repository given a site and the domain.</summary>
        '''  <remarks>This function first loads the repositories that are typically related to this one, but this loading is performed without a cachename. This has to be performed regardless of whether the repository will be stored in the cache as the related repositories may manipulate data in this store (e.g. PortalLayout will invalidate the cached layouts every time a site is saved).</remarks>
        Public ReadOnly Property GetItems(ByVal site As SiteInfo, ByVal state As SiteState, ByVal inheritedItems As IPortalItemRepository, ByVal createIfMissing As Boolean) As IPortalItemRepository
            Get
                ' Load basemost layer next
                Dim relatedRepositories As New IPortalItemRepository.RepositoryCollection()
                ' An upper layer passes the base repository here, and it is registered as "Base"
                ' ahead of the shared Standard and Modules collections.
                If (Not inheritedItems Is Nothing) Then
                    relatedRepositories.Add("Base", inheritedItems)
                End If
                Try
                    ' Both properties log their own load failures and hand back an empty
                    ' collection. This handler logs anything else and returns Nothing before the
                    ' site's own data is touched.
                    relatedRepositories.Add(PortalSites.StandardItems)
                    relatedRepositories.Add(PortalSites.ModulesItems)
                Catch ex As Exception
                    Me.OnError(String.Format("Could Not Load Related Repositories for Site '{0}'", site.Name), ex)
                    Return Nothing
                End Try

                ' we now know all related cache entries so we can load the expiry
                Dim qualifiedName As String = site.QualifiedName(site.Domain)
                Dim cacheKey As String = Me.CacheName(site)

                ' second, if need be, actually load the highest layer first, regardless of whether it will be cached.

                SyncLock (site)
                    ' The lock is on the SiteInfo instance and the cache is read inside it, so
                    ' concurrent requests for the same site wait here. The second one then finds
                    ' the repository the first one cached instead of loading it again.
                    Dim repository As IPortalItemRepository = DirectCast(System.Web.HttpContext.Current.Cache(cacheKey), IPortalItemRepository)
                    If (repository Is Nothing) Then
                        ' change: item cache expiration settable 2006-06-19
                        Try
                            ' Method is compared in lower case. A value other than "sqlserverblob"
                            ' or "file" matches no case, which leaves repository Nothing; that is
                            ' returned and not cached.
                            Select Case Me.Method.ToLower()
                                Case "sqlserverblob"
                                    Dim items As New PortalItems(site)
                                    items.RelatedRepositories.Add(relatedRepositories)
                                    ' Registering the repository as "Self" puts it among its own
                                    ' related repositories, next to the ones added above.
                                    items.RelatedRepositories.Add("Self", items)
                                    items.ReadItems(site.Name)
                                    repository = items
                                Case "file"
                                    ' Filename is a pattern: with "{Domain}_{Site}.pi", domain
                                    ' "Default" and site "Home" it becomes "Default_Home.pi". It
                                    ' is then placed in the folder of the domain file, so a domain
                                    ' loaded from "...\Sites\Default.Sites" stores it in
                                    ' "...\Sites".
                                    Dim sitefilename As String = Me.Filename.Replace("{Site}", site.Name).Replace("{Domain}", site.Domain.Name)
                                    Dim items As New PortalItemRepositoryMemory(site)
                                    items.RelatedRepositories.Add(relatedRepositories)
                                    items.RelatedRepositories.Add("Self", items)
                                    ' Recalculate the path to the storage file to include path information
                                    sitefilename = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(site.Domain.Filename), sitefilename)
                                    ' Three outcomes. An existing file is loaded, and a load error
                                    ' is logged while the empty repository is still used and
                                    ' cached. A missing file with createIfMissing is saved as a
                                    ' new empty store. Otherwise the result is Nothing and nothing
                                    ' is cached, so the next call checks the file again.
                                    If (System.IO.File.Exists(sitefilename)) Then
                                        Try
                                            items.LoadItemsFromFile(sitefilename, Inheritance.ConnectAll)
                                        Catch ex As Exception
                                            Me.OnError(String.Format("Could Not Load Repository from file '{0}'", sitefilename), ex)
                                        End Try
                                    ElseIf (createIfMissing) Then
                                        items.StorageFilename = sitefilename
                                        items.SaveItems()
                                    Else
                                        items = Nothing
                                    End If
                                    repository = items
                            End Select
                            If (Not repository Is Nothing) Then
                                ' Cached with no absolute expiry (Date.MaxValue) and an 8-hour
                                ' sliding window, so the entry leaves the cache after 8 hours
                                ' without access; NotRemovable keeps it from being evicted under
                                ' memory pressure.
                                System.Web.HttpContext.Current.Cache.Add(cacheKey, repository, Nothing, Date.MaxValue, New TimeSpan(8, 0, 0), System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
                            End If
                            PortalHelper.WriteToLog(String.Format("Items for {0} Loaded Successfully", qualifiedName), EventLogEntryType.Information)
                        Catch ex As Exception
                            ' Load exceptions are logged and not rethrown, so the caller gets
                            ' whatever repository holds at this point.
                            Me.OnError(String.Format("Items for {0} Failed to Load", qualifiedName), ex)
                        End Try
                    End If
                    Return repository
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Clears only the cached repository, under the same per-site lock GetItems loads under, so
        ''' it cannot run in the middle of that load. A Nothing site is ignored, and the result is
        ''' always True.
        ''' </summary>
        Public Function Reload(ByVal site As SiteInfo, ByVal state As SiteState) As Boolean
            If (Not site Is Nothing) Then
                SyncLock (site)
                    Dim qualifiedName As String = site.QualifiedName(site.Domain)
                    Dim cacheKey As String = Me.CacheName(site)
                    System.Web.HttpContext.Current.Cache.Remove(cacheKey)
                End SyncLock
            End If
            ' Nothing to do really since all the items will be loaded as needed.
            Return True
        End Function

        ''' <summary>
        ''' Prepares storage for a new site. The blob method needs nothing, and the file method
        ''' calls GetItems with createIfMissing, so the site's file is created and its repository
        ''' cached. Any other method returns False, which makes DomainInfo.AddSite refuse the site.
        ''' </summary>
        Public Function AddSite(ByVal site As SiteInfo) As Boolean
            Select Case Me.Method.ToLower()
                Case "sqlserverblob"
                    Return True
                Case "file"
                    Dim items As IPortalItemRepository = Me.GetItems(site, Nothing, Nothing, True)
                    Return (Not items Is Nothing)
            End Select
            Return False
        End Function

        Public Function RemoveSite(ByVal site As SiteInfo) As Boolean
            Select Case Me.Method.ToLower()
                Case "sqlserverblob"
                    ' Shared call that removes the site's stored items by site name.
                    PortalItems.RemoveItems(site.Name)
                Case "file"
                    ' This case is a bit tricky as the contents for the whole domain are loaded in one repository.
                    Try
                        ' The file repository is fetched without creating it; when it exists and
                        ' holds the site's item, that item is detached and the file saved.
                        Dim items As PortalItemRepositoryBase = DirectCast(Me.GetItems(site, Nothing, Nothing, False), PortalItemRepositoryBase)
                        If (Not items Is Nothing) Then
                            Dim siteItem As IPortalItem = items.ItemByName(site.Name)
                            If (Not siteItem Is Nothing) Then
                                items.DetachItem(siteItem)
                                items.SaveItems()
                            End If
                        End If
                    Catch ex As Exception
                        Me.OnError(("Could not delete site '" & site.Name & "'."), ex)
                        Return False
                    End Try
            End Select
            ' The cache entry is dropped in every case that gets this far, and True is returned
            ' even for an unrecognised method.
            System.Web.HttpContext.Current.Cache.Remove(Me.CacheName(site))
            Return True
        End Function

        Protected Sub OnError(ByVal message As String, ByVal ex As Exception)
            ' Logs the context message, the exception message and the full exception text as one
            ' error entry; it does not rethrow.
            PortalHelper.WriteToLog((message & ControlChars.NewLine & _
                ex.Message & ControlChars.NewLine & _
                ex.ToString), EventLogEntryType.Error)
        End Sub

    End Class

    ''' <summary>
    ''' Customisation layer: the same storage mechanics as StorageInfo plus an Enabled switch that
    ''' SiteInfo.PortalItems reads.
    ''' </summary>
    Public Class CustomizationInfo
        Inherits StorageInfo

        <XmlAttribute()> _
        Public Enabled As Boolean = False

        ''' <summary>
        ''' Example: base "Home" and user "user1" give "Home$uuser1", and an anonymous state gives
        ''' "Home$u"; a Nothing state throws.
        ''' </summary>
        <XmlIgnore()> _
        Default Public Overrides ReadOnly Property RelatedSiteName(ByVal baseSitename As String, ByVal state As SiteState) As Object
            Get
                ' The related site is simply the base site name and the user.
                Return (baseSitename & "$u" & state.CustomizationUser)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Versioning layer: the same storage mechanics as StorageInfo plus an Enabled switch that
    ''' PortalItems checks before customisation.
    ''' </summary>
    Public Class VersioningInfo
        Inherits StorageInfo

        <XmlAttribute()> _
        Public Enabled As Boolean = False

        ''' <summary>
        ''' Example: base "Home" with active version "draft" gives "Home$vdraft", and the base state
        ''' gives "Home$v".
        ''' </summary>
        <XmlIgnore()> _
        Default Public Overrides ReadOnly Property RelatedSiteName(ByVal baseSitename As String, ByVal state As SiteState) As Object
            Get
                ' The related site is simply the base site name and the active version.
                Return (baseSitename & "$v" & state.ActiveVersion)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Security settings read from the domain file; UserDomain is their only value and is stored as
    ''' an attribute.
    ''' </summary>
    Public Class SecurityInfo
        <XmlAttribute()> _
        Public UserDomain As String = Nothing
    End Class

    '''' <summary>This class contains the main definitions for an actual domain that can be displayed.</summary>
    Public Class DomainInfo

        ' The first bit is the 'get everything out in the config file' stuff
        <XmlAttribute()> _
        Public Name As String

        ''' <summary>
        ''' Path the domain was loaded from. It is not serialised; LoadDomain sets it, SaveDomain
        ''' uses it as its default target, and file storage uses it to locate the site files.
        ''' </summary>
        <XmlIgnore()> _
        Protected Friend Filename As String

        ' The main attributes for the domain node.
        <XmlAttribute()> _
        Public DefaultSiteName As String

        ' The main components of the domain.
        <XmlElement(ElementName:="Site", IsNullable:=True)> _
        Public Sites As New SiteCollection()

        ' The file areas (shared between all sites on the domain).
        <XmlElement(ElementName:="DomainFileArea", IsNullable:=True)> _
        Public FileAreas As New FileAreaCollection()

        ' The storage definition.
        <XmlElement(ElementName:="Storage", IsNullable:=True)> _
        Public Storage As New StorageInfo()

        ' The security definition.
        <XmlElement(ElementName:="Security", IsNullable:=True)> _
        Public Security As New SecurityInfo()

        ''' <summary>
        ''' Reads a domain file whose root element is "Domain" in the given default namespace.
        ''' SiteInfo.Domain is not serialised, so every loaded site gets its back-reference here.
        ''' The reader is closed in Finally, and a missing file or malformed XML throws to the
        ''' caller.
        ''' </summary>
        Public Shared Function LoadDomain(ByVal DomainFileName As String) As DomainInfo
            Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(DomainInfo), New System.Xml.Serialization.XmlAttributeOverrides(), New Type() {}, New System.Xml.Serialization.XmlRootAttribute("Domain"), "http://velmelix.com/xmlschemas")
            Dim r As New System.IO.StreamReader(DomainFileName)
            Dim ret As DomainInfo = Nothing
            Try
                ret = DirectCast(xs.Deserialize(r), DomainInfo)
                ret.Filename = DomainFileName
                Dim site As SiteInfo
                For Each site In ret.Sites
                    site.Domain = ret
                Next
            Finally
                r.Close()
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Creates and registers a site only if no site of that name (case-insensitive) exists and
        ''' the storage accepts it. It returns Nothing both for an existing name and for a refusal,
        ''' and does not save the domain file.
        ''' </summary>
        Public Function AddSite(ByVal SiteName As String) As SiteInfo
            Dim site As SiteInfo = Me.Sites.Site(SiteName)
            If (site Is Nothing) Then
                site = New SiteInfo()
                site.Name = SiteName
                ' Domain is set before Storage.AddSite because the file method builds the path and
                ' the cache key from site.Domain.
                site.Domain = Me
                If (Me.Storage.AddSite(site)) Then
                    Me.Sites.Add(site)
                    Return site
                End If
            End If
            Return Nothing
        End Function

        Public Function RemoveSite(ByVal SiteName As String) As Boolean
            Dim site As SiteInfo = Me.Sites.Site(SiteName)
            ' Storage removal runs first; the site stays in the list when its name is unknown or
            ' the storage fails.
            If (Not site Is Nothing) AndAlso (Me.Storage.RemoveSite(site)) Then
                Me.Sites.Remove(site)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Serialises with the same root and namespace as LoadDomain, to the given path or else to
        ''' the loaded Filename. Any exception, including one from a Nothing path, returns False and
        ''' nothing is logged.
        ''' </summary>
        Public Function SaveDomain(Optional ByVal DomainFileName As String = Nothing) As Boolean
            Try
                Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(DomainInfo), New System.Xml.Serialization.XmlAttributeOverrides(), New Type() {}, New System.Xml.Serialization.XmlRootAttribute("Domain"), "http://velmelix.com/xmlschemas")
                If (DomainFileName Is Nothing) Then
                    DomainFileName = Me.Filename
                End If
                Dim r As New System.IO.StreamWriter(DomainFileName)
                Try
                    xs.Serialize(r, Me)
                Finally
                    r.Close()
                End Try
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>Retrieves the current baseline version of the Domain item.</summary>
        ''' <remarks>The Domain item belongs to the base domain</remarks>
        <XmlIgnore()> _
        Public ReadOnly Property DomainItem() As IPortalItem
            Get
                ' Makes sure a site named "Domain" exists, creating it and saving the domain file
                ' if needed, then returns its "Domain" item. When that item is absent, one
                ' inheriting from "Standard.DomainSite" is created. Throws when the site cannot be
                ' created or its items cannot be loaded.
                Dim domainSite As SiteInfo = Me.Sites.Site("Domain") ' when checking the availability do NOT check related sites
                Dim domainSiteName As String = "Domain"
                If (domainSite Is Nothing) Then
                    domainSite = Me.AddSite(domainSiteName)
                    Me.SaveDomain()
                End If
                If (domainSite Is Nothing) Then
                    Throw New Exception("Missing Domain Site")
                Else
                    Dim items As IPortalItemRepository = domainSite.PortalItems(Nothing)
                    If (items IsNot Nothing) Then
                        Dim foundDomainItem As IPortalItem = items.GetItem(domainSiteName)
                        If Not foundDomainItem Is Nothing Then
                            Return foundDomainItem
                        Else
                            foundDomainItem = items.CreateItem(domainSiteName)
                            foundDomainItem.InheritsFromName = ("Standard.DomainSite")
                            ' ConnectInheritance runs before SaveRecursive, the same order
                            ' SetSiteTemplate uses for an imported layout.
                            PortalItemHelper.ConnectInheritance(foundDomainItem)
                            PortalItemHelper.SaveRecursive(foundDomainItem)
                            Return foundDomainItem
                        End If
                    Else
                        Throw New Exception("Could not initialize Domain Site")
                    End If
                End If
            End Get
        End Property

    End Class

#End Region

#Region "Used for Global Repositories and upgrading"

    Private Shared sm_modulesItems As IPortalItemRepository.RepositoryCollection
    Public Shared ReadOnly Property ModulesItems() As IPortalItemRepository.RepositoryCollection
        Get
            ' The collection is assigned before loading. If loading throws, it is cleared and an
            ' empty collection is returned, so a later call retries the load.
            SyncLock (GetType(PortalSites))
                If (sm_modulesItems Is Nothing) Then
                    sm_modulesItems = New IPortalItemRepository.RepositoryCollection()
                    Try
                        ' The Modules repository relates to the Standard collection and to itself,
                        ' so Standard.pi is always loaded before Modules.pi.
                        Dim moduleRepository As New PortalItemRepositoryMemory()
                        ' StandardItems takes the same type lock on the same thread, which Monitor
                        ' allows, so this nested call does not block.
                        moduleRepository.RelatedRepositories.Add(PortalSites.StandardItems)
                        moduleRepository.RelatedRepositories.Add("Self", moduleRepository)
                        moduleRepository.LoadItemsFromFile("Modules.pi", Inheritance.ConnectAll)
                        sm_modulesItems.Add("Modules", moduleRepository)
                        PortalHelper.WriteToLog("Modules.pi Loaded Successfully", EventLogEntryType.Information)
                    Catch ex As Exception
                        PortalHelper.WriteToLog("Could not load Modules.pi" & ControlChars.NewLine & ex.ToString(), EventLogEntryType.Error)
                        sm_modulesItems = Nothing
                        Return New IPortalItemRepository.RepositoryCollection()
                    End Try
                End If
            End SyncLock
            Return sm_modulesItems
        End Get
    End Property

    Private Shared sm_standardItems As IPortalItemRepository.RepositoryCollection
    Public Shared ReadOnly Property StandardItems() As IPortalItemRepository.RepositoryCollection
        Get
            ' Same lazy, locked load as ModulesItems but with only the Standard repository and
            ' Self. On failure the field is reset, so a later call retries, and this caller gets
            ' an empty collection.
            SyncLock (GetType(PortalSites))
                If (sm_standardItems Is Nothing) Then
                    sm_standardItems = New IPortalItemRepository.RepositoryCollection()
                    Try
                        Dim standardRepository As New PortalItemRepositoryMemory()
                        standardRepository.RelatedRepositories.Add("Self", standardRepository)
                        standardRepository.LoadItemsFromFile("Standard.pi", Inheritance.ConnectAll)
                        sm_standardItems.Add("Standard", standardRepository)
                        PortalHelper.WriteToLog("Standard.pi Loaded Successfully", EventLogEntryType.Information)
                    Catch ex As Exception
                        PortalHelper.WriteToLog("Could not load Standard.pi" & ControlChars.NewLine & ex.ToString(), EventLogEntryType.Error)
                        sm_standardItems = Nothing
                        Return New IPortalItemRepository.RepositoryCollection()
                    End Try
                End If
            End SyncLock
            Return sm_standardItems
        End Get
    End Property
#End Region

#Region "Functions for finding and managing sites and domains"

    ' This variable stores the file that contains all the domains and sites for this portal instance.
    Public Domains As New DomainCollection()

    ''' <summary>
    ''' Shared descriptors in the DataSourceSource and DataSourceOptions field groups, created once
    ''' per application.
    ''' </summary>
    Public Shared DataSourceSourceDomainName As New FieldDescriptor(FieldGroups.DataSourceSource, "Domain Name", 120)
    Public Shared DataSourceSourceSiteName As New FieldDescriptor(FieldGroups.DataSourceSource, "Site Name", 110)
    Public Shared DataSourceOptionsCreateIfNeeded As New FieldDescriptor(FieldGroups.DataSourceOptions, "Create Site if Missing", 100)

    ''' <remarks>This function parses a site ID in format '.' or '' in a domain name and sitename</remarks>
    Public Function ParseSiteID(ByVal id As String, ByRef domainname As String, ByRef sitename As String, Optional ByVal defaultdomainname As String = "Default") As Boolean
        ' A dot after the first character splits "Admin.Home" into domain "Admin" and site "Home",
        ' and extra parts as in "A.B.C" are ignored. Without such a dot the whole id is the site
        ' in defaultdomainname, so "Home" becomes Default/Home and ".Home" becomes
        ' Default/".Home". Returns False, leaving the outputs untouched, only for a Nothing id.
        If (Not id Is Nothing) Then
            If (id.IndexOf(".") > 0) Then
                Dim sitearray() As String = id.Split(CType(".", Char))
                If (sitearray.Length >= 2) Then
                    domainname = sitearray(0)
                    sitename = sitearray(1)
                End If
            Else
                domainname = defaultdomainname
                sitename = id
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Example: "Home" gives "Default.Home", "Admin.Home" stays "Admin.Home", and Nothing gives
    ''' Nothing.
    ''' </summary>
    Public Function GetQualifiedName(ByVal partialsiteID As String) As String
        Dim domainname As String
        Dim sitename As String = String.Empty
        domainname = "Default"
        If (Me.ParseSiteID(partialsiteID, domainname, sitename)) Then
            Return (domainname & "." & sitename)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>Used to locate a site within the domain collection.</summary>
    Default Public ReadOnly Property GetSite(ByVal SiteID As String) As SiteInfo
        Get
            Dim domainname As String
            Dim sitename As String = String.Empty
            domainname = "Default"
            ' Both lookups are case-insensitive; an unknown domain or site, or a Nothing ID,
            ' yields Nothing.
            If (Me.ParseSiteID(SiteID, domainname, sitename)) Then
                Dim domain As DomainInfo = Me.Domains.Domain(domainname)
                If Not domain Is Nothing Then
                    Return domain.Sites.Site(sitename)
                End If
            End If
            Return Nothing
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Loads a single domain whose Name comes from the file, unlike the shared Sites property,
    ''' which renames its domains.
    ''' </summary>
    Public Sub New(ByVal DomainFileName As String)
        Me.AddDomainFromFile(DomainFileName)
    End Sub

    ''' <summary>
    ''' Load errors propagate. Duplicate domain names are not checked, and name lookup then finds
    ''' the first one added.
    ''' </summary>
    Public Sub AddDomainFromFile(ByVal DomainFileName As String)
        Dim Domain As DomainInfo = DomainInfo.LoadDomain(DomainFileName)
        Me.Domains.Add(Domain)
    End Sub

#End Region

    Public Shared ReadOnly Property Sites() As PortalSites
        Get
            Dim cachedSites As PortalSites = Nothing
            Try
                ' Application-wide instance cached under "Sites". On a miss it loads Default.Sites
                ' and Admin.Sites from ~/Sites and names the domains "Default" and "Admin",
                ' whatever the files say.
                cachedSites = CType(System.Web.HttpContext.Current.Cache.Item("Sites"), PortalSites)
                If cachedSites Is Nothing Then
                    cachedSites = New PortalSites()

                    Dim defaultDomainFile As String = System.IO.Path.Combine(System.Web.HttpContext.Current.Server.MapPath("~/Sites"), "Default.Sites")
                    Dim defaultDomain As PortalSites.DomainInfo = PortalSites.DomainInfo.LoadDomain(defaultDomainFile)
                    defaultDomain.Name = "Default"
                    cachedSites.Domains.Add(defaultDomain)

                    Dim adminDomainFile As String = System.IO.Path.Combine(System.Web.HttpContext.Current.Server.MapPath("~/Sites"), "Admin.Sites")
                    Dim adminDomain As PortalSites.DomainInfo = PortalSites.DomainInfo.LoadDomain(adminDomainFile)
                    adminDomain.Name = "Admin"
                    cachedSites.Domains.Add(adminDomain)

                    ' The file dependency evicts the entry when either domain file changes, and
                    ' the 1-hour sliding window evicts it when unused. The next access then
                    ' reloads both files, which drops any in-memory changes not saved with
                    ' SaveDomain.
                    System.Web.HttpContext.Current.Cache.Add("Sites", cachedSites, New System.Web.Caching.CacheDependency(New String() {defaultDomainFile, adminDomainFile}), Date.MaxValue, New TimeSpan(1, 0, 0), System.Web.Caching.CacheItemPriority.NotRemovable, Nothing)
                End If
            Catch ex As Exception
                ' On failure the error is logged and the partly built instance is returned
                ' uncached, so the next call tries again; that instance may hold only the Default
                ' domain, or none.
                PortalHelper.WriteToLog("Could not load the portal domains" & ControlChars.NewLine & ex.ToString(), EventLogEntryType.Error)
            End Try
            Return cachedSites
        End Get
    End Property
End Class
