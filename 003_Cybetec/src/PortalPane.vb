' Hosts one portal item as a server control. Assigning a DataContext whose Item is set makes that
' item _paneItem. BuildControls then loads the item's sub-pane control and, when the sub-pane type
' carries PortalAjaxUpdatePane, wraps it in a conditional PortalUpdatePanel. Render writes it
' inside a border table whose classes, sizes, margins, padding and position come from the item's
' settings and the site's PortalStyles. In admin mode the pane adds a handle bar with toolbar and
' action buttons, builds the field list that edits its settings, and reads back a hidden
' left,top,width,height field so a moveable pane's position can be stored. The item's Changed
' event rebuilds the controls and refreshes the nearest update panel, while a shared Info instance
' keeps ticket state in the registry and writes markup around a pane whose parent is the Page.
Option Strict Off
Imports System.Web
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Drawing

''' <summary>
''' Child controls are rebuilt whenever PaneContext is assigned with an item or the item changes
''' outside the container's admin flow. BuildControls disposes of the old children first, so
''' references to the sub-pane or update panel held elsewhere point at discarded controls after a
''' rebuild.
''' </summary>
Public Class PortalPane
    Inherits Control
    Implements INamingContainer, IPortalAdminableControl, IPostBackEventHandler, IPostBackDataHandler

    ''' <summary>
    ''' Marker attribute for sub-pane types. It makes IsBlockControl true, which renders the update
    ''' panel in Block mode and keeps the pane's contents element a div rather than a span.
    ''' </summary>
    Public Class PortalPaneBlockTypeAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marker attribute for sub-pane types. It makes AjaxUpdateable true, so BuildControls places
    ''' the sub-pane inside a conditional PortalUpdatePanel that refreshes only when Update is
    ''' called on it.
    ''' </summary>
    Public Class PortalAjaxUpdatePane
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Checks an item, and each child of an item, and records what it finds in an IntegrityReport.
    ''' PaneIntegrityChecker.GetDesignHelper finds the implementation that belongs to an item's pane
    ''' class.
    ''' </summary>
    Public Interface IPaneIntegrityChecker
        Function CheckIntegrity(ByVal item As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean
        ''' <summary>
        ''' Called with a parent item and one of its children, so a pane type can judge whether that
        ''' child fits under it.
        ''' </summary>
        Function CheckChildIntegrity(ByVal item As IPortalItem, ByVal childItem As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean
    End Interface

    'This class is to be used to bind a pane integrity checker to a sub pane
    '<sub-panetype.ascx> or Namespace.class
    Public MustInherit Class PaneIntegrityCheckerBase
        Implements IPaneIntegrityChecker

        ''' <summary>
        ''' The default passes every item, so a subclass overrides only the check it needs.
        ''' </summary>
        Public Overridable Function CheckIntegrity(ByVal item As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements IPaneIntegrityChecker.CheckIntegrity
            Return True
        End Function

        ''' <summary>
        ''' The default also passes every child.
        ''' </summary>
        Public Overridable Function CheckChildIntegrity(ByVal item As IPortalItem, ByVal childItem As IPortalItem, ByVal report As PortalIntegrity.IntegrityReport) As Boolean Implements IPaneIntegrityChecker.CheckChildIntegrity
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Attribute placed on a pane class to name the type that checks its integrity. When no type is
    ''' given, the pane class itself is instantiated as the checker.
    ''' </summary>
    Public Class PaneIntegrityChecker
        Inherits Attribute

        ''' <summary>
        ''' The checker type. Nothing means the attributed class is used in its place.
        ''' </summary>
        Private m_type As System.Type = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal checkerType As System.Type)
            Me.Type = checkerType
        End Sub

        Public Property Type() As System.Type
            Get
                Return m_type
            End Get
            Set(ByVal Value As System.Type)
                m_type = Value
            End Set
        End Property

        ''' <summary>
        ''' Resolves the item's pane class name, finds that type ignoring case, and returns a new
        ''' instance of the type named by the type's PaneIntegrityChecker attribute. It returns
        ''' Nothing when the name is empty, no type matches, the type has no attribute, or the
        ''' instance does not implement IPaneIntegrityChecker.
        ''' </summary>
        Public Shared Function GetDesignHelper(ByVal item As IPortalItem) As IPaneIntegrityChecker
            Dim designhelper As Object = Nothing

            ' An empty class name skips the whole lookup and falls through to Nothing.
            Dim classname As String = PortalItemHelper.ResolveItemPaneClass(item)
            If classname <> "" Then
                Dim aspType As System.Type
                Dim aspLen As Integer = classname.Length
                Dim classlookup As String = Nothing
                ' A name ending in ".ascx" maps to a class of the same name in the Cybetec
                ' namespace; for example "News.ascx" becomes "Cybetec.News". Any other name
                ' is used as a full type name. The length test keeps Substring in range.
                If aspLen > 4 AndAlso classname.Substring(aspLen - 5).ToLower = ".ascx" Then
                    classlookup = "Cybetec." + classname.Substring(0, aspLen - 5)
                Else
                    classlookup = classname
                End If
                ' throwOnError is False and ignoreCase is True, so a name that matches no type
                ' yields Nothing instead of an exception. A name with no assembly qualifier is
                ' searched for only in the calling assembly and mscorlib.
                aspType = System.Type.GetType(classlookup, False, True)
                If Not aspType Is Nothing Then
                    ' Inherited attributes count, so a subclass of an attributed pane uses its
                    ' base's checker. Only the first attribute returned is used.
                    Dim att() As Object = aspType.GetCustomAttributes(GetType(PaneIntegrityChecker), True)
                    If Not att Is Nothing AndAlso att.Length > 0 Then
                        Dim checkerType As System.Type = CType(att(0), PaneIntegrityChecker).Type

                        ' With no type on the attribute, the pane class is its own checker.
                        ' CreateInstance then needs that class to have a public parameterless
                        ' constructor.
                        If checkerType Is Nothing Then checkerType = aspType

                        If Not checkerType Is Nothing Then
                            designhelper = System.Activator.CreateInstance(checkerType)
                            ' An instance that does not implement the interface is dropped rather
                            ' than cast, so the CType on return cannot fail.
                            If Not TypeOf (designhelper) Is IPaneIntegrityChecker Then
                                designhelper = Nothing
                            End If
                        End If
                    End If
                End If

                Return CType(designhelper, IPaneIntegrityChecker)
            End If
            Return Nothing
        End Function

    End Class

    'CLASS: PortalUpdatePanel
    '-------------------------------------------------------------------------------
    'Subclass of the standard UpdatePanel, but adds CSS files to a set and ensures they
    'are added to the page in the background when the update panel updates
    Public Class PortalUpdatePanel
        Inherits System.Web.UI.UpdatePanel

        ''' <summary>
        ''' Keyed by path, so adding the same file twice keeps one entry. The SortedList also sets
        ''' the order in which the files are registered during an asynchronous postback.
        ''' </summary>
        Public CSSFiles As New SortedList(Of String, String)

        ''' <summary>
        ''' Empty paths are ignored.
        ''' </summary>
        Public Sub AddCSSFile(ByVal path As String)
            If path <> "" Then
                CSSFiles.Item(path) = path
            End If
        End Sub

        ''' <summary>
        ''' After the base pre-render, forces a conditional outer panel that treats its children as
        ''' triggers to refresh along with this one. Then, during an asynchronous postback only, it
        ''' registers one script per CSS file that calls paj_loadCSSFile. The key is "ss" plus the
        ''' path, so ScriptManager ignores a second registration of the same file.
        ''' </summary>
        Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
            MyBase.OnPreRender(e)
            ' Mono writes a refreshing panel inside a panel whose children are triggers into that
            ' panel's content, which is dropped when the outer panel does not refresh; so the outer
            ' one refreshes too.
            Dim outer As System.Web.UI.UpdatePanel = OuterPanel()
            If RequiresUpdate AndAlso Not outer Is Nothing AndAlso outer.ChildrenAsTriggers AndAlso outer.UpdateMode = System.Web.UI.UpdatePanelUpdateMode.Conditional Then outer.Update()
            ' On a full page load nothing is registered; the scripts are sent only with a partial
            ' update.
            If System.Web.UI.ScriptManager.GetCurrent(Page).IsInAsyncPostBack Then
                For Each kvp As KeyValuePair(Of String, String) In CSSFiles
                    ScriptManager.RegisterClientScriptBlock(Me, Me.GetType, "ss" & kvp.Key, "paj_loadCSSFile( '" & kvp.Value & "' );", True)
                Next
            End If
        End Sub


        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' The 100% height and width go on the panel's own element, so the panel fills whatever
            ' cell or element the pane rendered around it.
            writer.AddStyleAttribute(System.Web.UI.HtmlTextWriterStyle.Height, "100%")
            writer.AddStyleAttribute(System.Web.UI.HtmlTextWriterStyle.Width, "100%")
            MyBase.Render(writer)
        End Sub

        ''' <summary>
        ''' Walks up the parents to the nearest enclosing UpdatePanel of any kind, skipping other
        ''' controls. It returns Nothing when no panel encloses this one.
        ''' </summary>
        Private Function OuterPanel() As System.Web.UI.UpdatePanel
            Dim outer As Control = Parent
            While Not outer Is Nothing AndAlso Not TypeOf outer Is System.Web.UI.UpdatePanel
                outer = outer.Parent
            End While
            Return CType(outer, System.Web.UI.UpdatePanel)
        End Function

        ''' <summary>
        ''' Mono names every panel that requires an update among the panels the browser must find on
        ''' the page before it applies the answer. As in ASP.NET, a panel inside a refreshing panel
        ''' comes with that panel's content (the panel may be new), and a panel taken off the page
        ''' (panes replaced by LoadPanes) sends nothing.
        ''' </summary>
        Protected Overrides ReadOnly Property RequiresUpdate() As Boolean
            Get
                ' Climbs to the root control. A panel whose root is not a Page has been taken out
                ' of the control tree, for example when LoadPanes replaced its pane.
                Dim top As Control = Me
                While Not top.Parent Is Nothing
                    top = top.Parent
                End While
                ' Example: this panel needs an update and sits inside an outer PortalUpdatePanel
                ' that also refreshes. OuterRefreshes is True, so this panel reports False and its
                ' content goes out inside the outer panel's content rather than as an update of
                ' its own.
                Return MyBase.RequiresUpdate AndAlso TypeOf top Is Page AndAlso Not OuterRefreshes()
            End Get
        End Property

        ''' <summary>
        ''' Whether this panel's content is sent: it is updated, or a panel around it is (a panel off
        ''' the page has its inner panels off the page too, which RequiresUpdate leaves out).
        ''' </summary>
        Private Function Refreshes() As Boolean
            ' A panel counts as refreshing when it updates itself or when any enclosing panel
            ' does.
            Return MyBase.RequiresUpdate OrElse OuterRefreshes()
        End Function

        Private Function OuterRefreshes() As Boolean
            Dim outer As System.Web.UI.UpdatePanel = OuterPanel()
            ' An outer PortalUpdatePanel answers through its own Refreshes, so the test climbs
            ' through every enclosing panel in turn.
            If TypeOf outer Is PortalUpdatePanel Then Return CType(outer, PortalUpdatePanel).Refreshes()
            ' For a plain UpdatePanel, a panel in Always mode or one already in partial rendering
            ' counts as refreshing.
            Return Not outer Is Nothing AndAlso (outer.UpdateMode = System.Web.UI.UpdatePanelUpdateMode.Always OrElse outer.IsInPartialRendering)
        End Function

        ''' <summary>
        ''' Mono sends a refreshing panel inside a refreshing panel as an update of its own, ahead of
        ''' the outer one, whose content then holds this panel empty; so it is written into the outer
        ''' one's content, as ASP.NET does.
        ''' </summary>
        Protected Overrides Sub RenderChildren(ByVal writer As System.Web.UI.HtmlTextWriter)
            Dim outer As System.Web.UI.UpdatePanel = OuterPanel()
            ' When both this panel and its outer panel are partially rendering, the children are
            ' written straight to the writer, bypassing the base class's partial-rendering output.
            ' This places them inside the content the outer panel sends.
            If IsInPartialRendering AndAlso Not outer Is Nothing AndAlso outer.IsInPartialRendering Then
                For Each child As Control In Controls
                    child.RenderControl(writer)
                Next
            Else
                MyBase.RenderChildren(writer)
            End If
        End Sub
    End Class

#Region " Info "

    Protected Friend Class DecodeString
        ''' <summary>
        ''' Decodes a string that has been encoded with a simple bit scrambling to assist in secure hiding of text in dlls
        ''' </summary>
        ''' <param name="bytes">The string represented in bytes and encoded with an XOR to change bit values to alternate states</param>
        ''' <returns>A string of the decoded data in standard text</returns>
        ''' <remarks></remarks>
        Shared Function Decode(ByVal bytes() As Byte) As String
            ' XOR with 150 flips the same bits in every byte, and the caller's array is changed in
            ' place.
            For i As Integer = 0 To bytes.Length - 1 Step 1
                bytes(i) = bytes(i) Xor 150
            Next
            ' ASCII decoding turns any byte above 127 into a question mark.
            Dim asciiEncoding As New System.Text.ASCIIEncoding()
            Return asciiEncoding.GetString(bytes)
        End Function
    End Class

    ''' <summary>
    ''' Fields are written and read one at a time in a fixed order, led by the format version byte,
    ''' rather than as one serialized object. Serialize and Deserialize must therefore list the same
    ''' fields in the same order, or older records will be read into the wrong fields.
    ''' </summary>
    <Serializable()> _
    Protected Friend Class LicenseData

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Written first. Deserialize reads the remaining fields only when the stored version is 1
        ''' or more.
        ''' </summary>
        Public Const LicenseDataVersion As Byte = 1
        Public SWVersionMajor As Int32
        Public SWVersionMinor As Int32
        Public SWProductID As String
        Public MachineInfo1 As String
        Public MachineInfo2 As String
        Public MachineInfo3 As String
        Public MachineInfo4 As String
        Public MachineInfo5 As String
        Public StartDate As DateTime
        Public EndDate As DateTime
        Public CPUs As Int16
        Public RAM As Int32
        Public LicensedTo As String = ""
        Public ContractNo As String = ""
        ''' <summary>
        ''' Stored as its Integer value, so reordering the members would change the meaning of
        ''' records already written.
        ''' </summary>
        Public Enum LicTypes
            Info
            ContractCreate
            TrialRequest
            Trial
            Buy
        End Enum
        Public LicType As LicTypes = LicTypes.Info
        Public Message As String = ""

        ''' <summary>
        ''' Returns the fields as BinaryFormatter bytes, or Nothing when any write throws.
        ''' </summary>
        Public Function Serialize() As Byte()
            Try
                ' Create a Binary Formatter to write the data
                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

                ' Create a memory stream to store the data in
                Dim stream As New MemoryStream

                ' Write the data
                Serialize(formatter, stream)

                Return stream.ToArray
            Catch
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Each field is a separate BinaryFormatter payload appended to the stream. ContractNo
        ''' passes through SafeCStr with an empty default, and LicType is written as its Integer
        ''' value to match the CInt read in Deserialize.
        ''' </summary>
        Public Sub Serialize(ByVal formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter, ByVal stream As System.IO.Stream)
            formatter.Serialize(stream, LicenseDataVersion)
            formatter.Serialize(stream, SWVersionMajor)
            formatter.Serialize(stream, SWVersionMinor)
            formatter.Serialize(stream, SWProductID)
            formatter.Serialize(stream, MachineInfo1)
            formatter.Serialize(stream, MachineInfo2)
            formatter.Serialize(stream, MachineInfo3)
            formatter.Serialize(stream, MachineInfo4)
            formatter.Serialize(stream, MachineInfo5)
            formatter.Serialize(stream, StartDate)
            formatter.Serialize(stream, EndDate)
            formatter.Serialize(stream, CPUs)
            formatter.Serialize(stream, RAM)
            formatter.Serialize(stream, LicensedTo)
            formatter.Serialize(stream, SafeCStr(ContractNo, "", Nothing))
            formatter.Serialize(stream, CInt(LicType))
            formatter.Serialize(stream, Message)
        End Sub

        ''' <summary>
        ''' Wraps the bytes in a MemoryStream and reads one record from it. Any failure, including
        ''' truncated or malformed data, returns Nothing instead of an exception.
        ''' </summary>
        Public Shared Function Deserialize(ByVal data() As Byte) As LicenseData
            Try
                ' Create a Binary Formatter to read the data
                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()

                ' Create a memory stream to read the data from
                Dim stream As New MemoryStream(data)

                ' Read the data
                Dim lic As LicenseData = Deserialize(formatter, stream)
                stream.Close()

                Return lic

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the fields in the order Serialize wrote them. A version below 1 returns a
        ''' LicenseData holding only default values, and any read or conversion failure returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function Deserialize(ByVal formatter As Runtime.Serialization.Formatters.Binary.BinaryFormatter, ByVal stream As System.IO.Stream) As LicenseData
            Try
                Dim lic As New LicenseData

                ' The version was written as a boxed Byte, so CByte converts it directly.
                Dim version As Byte = CByte(formatter.Deserialize(stream))
                If version >= 1 Then
                    lic.SWVersionMajor = CInt(formatter.Deserialize(stream))
                    lic.SWVersionMinor = CInt(formatter.Deserialize(stream))
                    lic.SWProductID = CStr(formatter.Deserialize(stream))
                    lic.MachineInfo1 = CStr(formatter.Deserialize(stream))
                    lic.MachineInfo2 = CStr(formatter.Deserialize(stream))
                    lic.MachineInfo3 = CStr(formatter.Deserialize(stream))
                    lic.MachineInfo4 = CStr(formatter.Deserialize(stream))
                    lic.MachineInfo5 = CStr(formatter.Deserialize(stream))
                    lic.StartDate = CDate(formatter.Deserialize(stream))
                    lic.EndDate = CDate(formatter.Deserialize(stream))
                    lic.CPUs = CShort(formatter.Deserialize(stream))
                    lic.RAM = CInt(formatter.Deserialize(stream))
                    lic.LicensedTo = CStr(formatter.Deserialize(stream))
                    lic.ContractNo = CStr(formatter.Deserialize(stream))
                    lic.LicType = CType(CInt(formatter.Deserialize(stream)), LicTypes)
                    lic.Message = CStr(formatter.Deserialize(stream))
                End If
                Return lic

            Catch
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' One shared instance, _info, serves the whole application domain. The constructor fills the
    ''' shared machine values only once, while the instance fields describe the ticket that
    ''' LoadTicket read last.
    ''' </summary>
    Friend Class Info

        'Shared Settings per appdomain
        Protected Friend Shared m_VersionMajor As Int16 = -1
        ''' <summary>
        ''' Stays -1 until the first constructor reads the executing assembly's version.
        ''' </summary>
        Protected Friend Shared m_VersionMinor As Int16 = -1

        ''' <summary>
        ''' The constructor fills each shared machine value with a PortalHelper.MD5String hash, not
        ''' with the raw reading.
        ''' </summary>
        Protected Friend Shared m_MachineInfo1 As String = "" 'Primary Disk Serial Number
        Protected Friend Shared m_MachineInfo2 As String = "" 'Processor ID of First Processor returned
        Protected Friend Shared m_MachineInfo3 As String = "" 'Date of System Folder
        Protected Friend Shared m_MachineInfo4 As String = "" 'Network Mac Address
        Protected Friend Shared m_MachineInfo5 As String = "" 'Serial Number on Motherboard

        Protected Friend Shared m_RAM As Int32 = -1
        Protected Friend Shared m_CPUs As Int16 = -1

        'Data per instance
        Protected Friend m_lic As LicenseData = Nothing
        ''' <summary>
        ''' The Base64 ticket text from the registry. LoadTicket keeps it only when the ticket's
        ''' signature verified and its record deserialized.
        ''' </summary>
        Protected Friend m_ticket As String = Nothing
        ''' <summary>
        ''' Set by LoadTicket. Exists means a non-empty ticket was stored, and the other flags are
        ''' set only after the signature verifies. m_ticketValid needs the time, machine and limit
        ''' checks all to pass.
        ''' </summary>
        Protected Friend m_ticketExists As Boolean = False
        Protected Friend m_ticketTimeValid As Boolean = False
        Protected Friend m_ticketMachineValid As Boolean = False
        Protected Friend m_ticketLimitsValid As Boolean = False
        Protected Friend m_ticketValid As Boolean = False
        Protected Friend m_ticketCorrectKey As Boolean = False
        ''' <summary>
        ''' Set to the ticket's EndDate once a ticket verifies. LoadTicket does not reset it, so it
        ''' keeps the last verified value.
        ''' </summary>
        Protected Friend m_ticketExpiresOn As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Reads the machine values only while m_MachineInfo1 is empty, so later instances reuse
        ''' the shared values. Each reading sits in its own Try, so one failing management query
        ''' leaves the other values untouched.
        ''' </summary>
        Public Sub New()

            If m_MachineInfo1 = "" Then
                Try
                    ' The executing assembly's version supplies the major and minor numbers that
                    ' BuildRequestTicket puts into request tickets.
                    Dim assy As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
                    Dim verProductVersion As Version = assy.GetName.Version
                    m_VersionMajor = CShort(verProductVersion.Major)
                    m_VersionMinor = CShort(verProductVersion.Minor)

                    Try
                        ' Uses the first instance whose named property is not Nothing, hashes that
                        ' value, and stops.
                        For Each mo As System.Management.ManagementObject In New System.Management.ManagementClass(DecodeString.Decode(New Byte() {193, 255, 248, 165, 164, 201, 198, 254, 239, 229, 255, 245, 247, 250, 219, 243, 242, 255, 247})).GetInstances
                            Dim v As String = CStr(mo(DecodeString.Decode(New Byte() {197, 243, 228, 255, 247, 250, 216, 227, 251, 244, 243, 228})))
                            If Not v Is Nothing Then
                                m_MachineInfo1 = PortalHelper.MD5String(v)
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                    If m_MachineInfo1 Is Nothing Then
                        Dim gen As Int64 = 3141592654
                        m_MachineInfo1 = PortalHelper.MD5String(gen.ToString)
                    End If
                    Try
                        ' m_CPUs counts every instance returned. Only the first instance's value,
                        ' while the count is still 0, is hashed into m_MachineInfo2.
                        m_CPUs = 0
                        For Each mo As System.Management.ManagementObject In New System.Management.ManagementClass(DecodeString.Decode(New Byte() {193, 255, 248, 165, 164, 201, 198, 228, 249, 245, 243, 229, 229, 249, 228})).GetInstances
                            Dim v As String = CStr(mo(DecodeString.Decode(New Byte() {198, 228, 249, 245, 243, 229, 229, 249, 228, 223, 242})))
                            If Not v Is Nothing AndAlso m_CPUs = 0 Then
                                m_MachineInfo2 = PortalHelper.MD5String(v)
                            End If
                            m_CPUs += CShort(1)
                        Next
                    Catch ex As Exception

                    End Try
                    If m_MachineInfo2 Is Nothing Then
                        Dim gen As Int32 = 271828182
                        m_MachineInfo2 = PortalHelper.MD5String(gen.ToString)
                    End If

                    Dim vc As DateTime
                    Try
                        ' The system directory's creation time is hashed as text in the current
                        ' culture's date format. The same machine can therefore give a different
                        ' hash under a different culture setting.
                        vc = System.IO.Directory.GetCreationTime(Environment.SystemDirectory)
                        m_MachineInfo3 = PortalHelper.MD5String(vc.ToString)
                    Catch ex As Exception
                    End Try
                    If m_MachineInfo3 Is Nothing Then
                        Dim gen As Int32 = 316227766
                        m_MachineInfo3 = PortalHelper.MD5String(gen.ToString)
                    End If
                    Try
                        Dim v As String
                        For Each mo As System.Management.ManagementObject In New System.Management.ManagementClass(DecodeString.Decode(New Byte() {193, 255, 248, 165, 164, 201, 216, 243, 226, 225, 249, 228, 253, 215, 242, 247, 230, 226, 243, 228, 213, 249, 248, 240, 255, 241, 227, 228, 247, 226, 255, 249, 248})).GetInstances
                            ' Only instances whose named property is True contribute. The loop
                            ' does not exit, so the last such instance sets m_MachineInfo4.
                            If mo(DecodeString.Decode(New Byte() {223, 198, 211, 248, 247, 244, 250, 243, 242})) = True Then
                                v = CStr(mo(DecodeString.Decode(New Byte() {219, 247, 245, 215, 242, 242, 228, 243, 229, 229})))
                                m_MachineInfo4 = PortalHelper.MD5String(v)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    If m_MachineInfo4 Is Nothing Then
                        Dim gen As Int32 = 19650803
                        m_MachineInfo4 = PortalHelper.MD5String(gen.ToString)
                    End If
                    Try
                        Dim v As String
                        For Each mo As System.Management.ManagementObject In New System.Management.ManagementClass(DecodeString.Decode(New Byte() {193, 255, 248, 165, 164, 201, 212, 223, 217, 197})).GetInstances
                            v = CStr(mo(DecodeString.Decode(New Byte() {197, 243, 228, 255, 247, 250, 216, 227, 251, 244, 243, 228})))
                            ' Every instance overwrites m_MachineInfo5, so the value from the last
                            ' instance returned is kept.
                            m_MachineInfo5 = PortalHelper.MD5String(v)
                        Next
                    Catch ex As Exception
                    End Try
                    If m_MachineInfo5 Is Nothing Then
                        Dim gen As Int32 = 650803
                        m_MachineInfo5 = PortalHelper.MD5String(gen.ToString)
                    End If

                Catch

                    Dim gen As Int32 = 1212121212
                    m_MachineInfo5 = PortalHelper.MD5String(gen.ToString)

                End Try

                ' A last check after the outer Try. An empty first value, for example when reading
                ' the assembly version threw, still gets a hash.
                If m_MachineInfo1 = "" Then
                    Dim gen As Int64 = 2323232323
                    m_MachineInfo1 = PortalHelper.MD5String(gen.ToString)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Fixed product identifier. It is written into request tickets and is also the registry
        ''' value name under which SaveTicket stores the ticket.
        ''' </summary>
        Protected Friend Shared m_productID As String = DecodeString.Decode(New Byte() {243, 165, 166, 162, 161, 161, 165, 243, 187, 164, 174, 160, 174, 187, 162, 165, 163, 164, 187, 244, 167, 160, 160, 187, 242, 163, 247, 164, 167, 164, 240, 245, 243, 174, 166, 167})
        'RSA public key blob used to verify license tickets
        Protected Friend Shared m_publicKey() As Byte = New Byte() {} 'placeholder

        ''' <summary>
        ''' Packs the given name and contract number, the product ID, the version and the shared
        ''' machine values into a LicenseData, and returns its serialized bytes as Base64. An empty
        ''' licenseto returns an empty string, which Activate treats as nothing to send.
        ''' </summary>
        Protected Friend Function BuildRequestTicket(ByVal licenseto As String, ByVal contractno As String, ByVal lictype As LicenseData.LicTypes) As String

            Dim lic As New LicenseData

            lic.LicensedTo = licenseto
            lic.ContractNo = contractno
            lic.SWProductID = m_productID
            lic.SWVersionMajor = m_VersionMajor
            lic.SWVersionMinor = m_VersionMinor
            lic.MachineInfo1 = m_MachineInfo1
            lic.MachineInfo2 = m_MachineInfo2
            lic.MachineInfo3 = m_MachineInfo3
            lic.MachineInfo4 = m_MachineInfo4
            lic.MachineInfo5 = m_MachineInfo5
            lic.RAM = m_RAM
            lic.CPUs = m_CPUs
            lic.LicType = lictype

            If lic.LicensedTo <> "" Then
                Return (Convert.ToBase64String(lic.Serialize))
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' The ticket bytes are a Deflate stream holding a two-byte length, the license record, a
        ''' second two-byte length and an RSA PKCS#1 signature. The record is deserialized only when
        ''' the signature over its SHA1 hash verifies against m_publicKey. Otherwise the result is
        ''' Nothing.
        ''' </summary>
        Private Function DecryptLicenceData(ByVal encryptedBytes() As Byte) As LicenseData

            Dim lic As LicenseData = Nothing

            Dim ms As New MemoryStream(encryptedBytes)
            Dim reader As New Compression.DeflateStream(ms, Compression.CompressionMode.Decompress)

            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider
            rsa.ImportCspBlob(m_publicKey)
            Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider

            ' Lengths are stored low byte first. For example, bytes 16 and 1 give 16 + 1 * 256 =
            ' 272 bytes of record.
            Dim licenseLen As Integer = reader.ReadByte() + reader.ReadByte() * 256
            Dim licenseBytes As Byte() = New Byte(licenseLen - 1) {}
            reader.Read(licenseBytes, 0, licenseLen)

            Dim deformatter As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(rsa)
            deformatter.SetHashAlgorithm(DecodeString.Decode(New Byte() {197, 222, 215, 167}))

            Dim signatureLen As Integer = reader.ReadByte() + reader.ReadByte() * 256
            Dim signature As Byte() = New Byte(signatureLen - 1) {}
            reader.Read(signature, 0, signatureLen)

            ' The hash is taken over the record bytes exactly as stored, so the signature covers
            ' every serialized field.
            Dim licenseHash As Byte() = sha.ComputeHash(licenseBytes)

            ' A failed signature returns Nothing. Exceptions from a malformed stream propagate to
            ' LoadTicket, which catches them.
            If deformatter.VerifySignature(licenseHash, signature) Then
                lic = LicenseData.Deserialize(licenseBytes)
            End If

            Return lic
        End Function

        ''' <summary>
        ''' Deletes the stored name from the writable registry key and blanks it in m_lic, then
        ''' ClearTicket removes the ticket and reloads. That reload rebuilds m_lic from the
        ''' registry, where the name is now gone.
        ''' </summary>
        Protected Friend Sub ClearLicensedTo()
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    ' DeleteValue throws when the value is absent, so the empty Catch turns
                    ' clearing an already cleared value into a no-op.
                    reg.DeleteValue((LicensedToString))
                Catch
                Finally
                    reg.Close()
                End Try
            End If
            m_lic.LicensedTo = ""
            ClearTicket()
        End Sub

        ''' <summary>
        ''' Same steps as ClearLicensedTo, applied to the contract number.
        ''' </summary>
        Protected Friend Sub ClearContractID()
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    reg.DeleteValue((ContractIDString))
                Catch
                Finally
                    reg.Close()
                End Try
            End If
            m_lic.ContractNo = ""
            ClearTicket()
        End Sub
        ''' <summary>
        ''' Deletes a registry value named by a byte table, then LoadTicket rebuilds every flag and
        ''' m_lic from what remains in the registry.
        ''' </summary>
        Protected Friend Sub ClearTicket()
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    reg.DeleteValue(DecodeString.Decode(New Byte() {215, 245, 226, 255, 224, 243, 194, 255, 245, 253, 243, 226}))
                Catch
                Finally
                    reg.Close()
                End Try
            End If
            m_ticket = Nothing
            LoadTicket()
        End Sub

        ''' <summary>
        ''' Builds a request from the current name and contract number, sends it to the ticket web
        ''' service's ActivateContract, and saves any non-empty reply through SaveTicket. Nothing is
        ''' sent when no LicensedTo name is set. An exception from the service call leaves Activate,
        ''' since nothing here catches it.
        ''' </summary>
        Protected Friend Sub Activate(ByVal lictype As LicenseData.LicTypes)

            Dim ts As New TicketService.TicketService
            ts.Url = DecodeString.Decode(New Byte() {254, 226, 226, 230, 172, 185, 185, 229, 226, 249, 228, 243, 184, 225, 243, 244, 240, 227, 229, 243, 228, 184, 245, 249, 251, 185, 193, 243, 244, 240, 227, 229, 243, 228, 184, 215, 245, 226, 255, 224, 247, 226, 255, 249, 248, 197, 243, 228, 224, 243, 228, 185, 194, 255, 245, 253, 243, 226, 197, 243, 228, 224, 255, 245, 243, 184, 247, 229, 251, 238})
            If Not ts Is Nothing Then
                Dim request As String = BuildRequestTicket(m_lic.LicensedTo, m_lic.ContractNo, lictype)
                If request <> "" Then
                    Dim ticket As String = ts.ActivateContract(request)
                    If ticket <> "" Then
                        SaveTicket(ticket)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens the product's key under the local machine hive. The read-only path returns Nothing
        ''' when the key does not exist, while the writable path creates the key if needed and
        ''' throws when the process lacks the rights to write there.
        ''' </summary>
        Private Function CybetecRegKey(ByVal [readOnly] As Boolean) As Microsoft.Win32.RegistryKey
            If [readOnly] Then
                Return Microsoft.Win32.Registry.LocalMachine.OpenSubKey(DecodeString.Decode(New Byte() {197, 249, 240, 226, 225, 247, 228, 243, 202, 202, 223, 248, 227, 224, 255, 247, 202, 202, 193, 243, 244, 240, 227, 229, 243, 228}), False)
            Else
                Return Microsoft.Win32.Registry.LocalMachine.CreateSubKey(DecodeString.Decode(New Byte() {197, 249, 240, 226, 225, 247, 228, 243, 202, 202, 223, 248, 227, 224, 255, 247, 202, 202, 193, 243, 244, 240, 227, 229, 243, 228}))
            End If
        End Function

        ''' <summary>
        ''' Removes all whitespace from the ticket, stores it under the product ID value name, and
        ''' reloads and verifies it through LoadTicket. It then writes the contract number and name
        ''' from the reloaded m_lic back to the registry, so the stored values match the ticket that
        ''' was accepted.
        ''' </summary>
        Protected Friend Sub SaveTicket(ByVal ticket As String)
            ticket = System.Text.RegularExpressions.Regex.Replace(ticket, "\s", "")
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    reg.SetValue(m_productID.ToString(), ticket)
                Finally
                    reg.Close()
                End Try
            End If
            LoadTicket()

            ' The values saved are the ones LoadTicket just took from the ticket or from the
            ' registry.
            If Not m_lic Is Nothing Then
                SaveContractID(m_lic.ContractNo)
                SaveLicensedTo(m_lic.LicensedTo)
            End If
        End Sub

        ''' <summary>
        ''' Writes the name to the registry and to m_lic, so m_lic must already be set. LoadTicket,
        ''' run through Test, sets it.
        ''' </summary>
        Protected Friend Sub SaveLicensedTo(ByVal LicensedTo As String)
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    reg.SetValue((LicensedToString), LicensedTo)
                Finally
                    reg.Close()
                End Try
            End If
            m_lic.LicensedTo = LicensedTo
        End Sub

        ''' <summary>
        ''' Same as SaveLicensedTo, for the contract number.
        ''' </summary>
        Protected Friend Sub SaveContractID(ByVal ContractID As String)
            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(False)
            If Not reg Is Nothing Then
                Try
                    reg.SetValue((ContractIDString), ContractID)
                Finally
                    reg.Close()
                End Try
            End If
            m_lic.ContractNo = ContractID
        End Sub

        ''' <summary>
        ''' Reads the ticket stored under the product ID. A missing value, an empty value or any
        ''' registry error all give Nothing, so callers test only for Nothing.
        ''' </summary>
        Private Function GetSavedTicket() As String
            Try
                Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(True)
                If Not reg Is Nothing Then
                    Try
                        Dim ticketstr As String = SafeCStr(reg.GetValue(m_productID.ToString()), Nothing, Nothing)
                        If ticketstr = "" Then
                            ticketstr = Nothing
                        End If
                        Return ticketstr
                    Finally
                        reg.Close()
                    End Try
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Resets every flag, then verifies any stored ticket. The time check passes when EndDate
        ''' is after today. The machine check needs the first, second, third and fifth machine
        ''' hashes to match, and the limits check needs the ticket's CPUs and RAM to be at least the
        ''' local counts. Only a ticket passing all three becomes m_lic; otherwise m_lic keeps just
        ''' the ticket's contract number and name.
        ''' </summary>
        Protected Friend Sub LoadTicket()
            m_lic = Nothing
            m_ticketExists = False
            m_ticketCorrectKey = False
            m_ticketTimeValid = False
            m_ticketMachineValid = False
            m_ticketLimitsValid = False
            m_ticketValid = False
            m_ticket = Nothing
            Dim ticketstr As String = GetSavedTicket()
            If Not ticketstr Is Nothing AndAlso ticketstr <> "" Then
                m_ticketExists = True
                Try
                    Dim lic As LicenseData = DecryptLicenceData(System.Convert.FromBase64String(ticketstr))
                    If Not lic Is Nothing Then
                        ' Example: an EndDate of today fails, because the test is strictly later
                        ' than DateTime.Today, while tomorrow passes.
                        m_ticketTimeValid = lic.EndDate > DateTime.Today
                        m_ticketMachineValid = (lic.MachineInfo1 = m_MachineInfo1 AndAlso lic.MachineInfo2 = m_MachineInfo2 AndAlso lic.MachineInfo3 = m_MachineInfo3 AndAlso lic.MachineInfo5 = m_MachineInfo5)
                        ' Example: a ticket allowing 4 CPUs passes on a machine where 2 were
                        ' counted and fails on one where 8 were.
                        m_ticketLimitsValid = (lic.CPUs >= m_CPUs AndAlso lic.RAM >= m_RAM)
                        m_ticketExpiresOn = lic.EndDate
                        m_ticketCorrectKey = True
                        If m_ticketTimeValid AndAlso m_ticketMachineValid AndAlso m_ticketLimitsValid Then
                            m_lic = lic
                            m_ticketValid = True
                        Else
                            m_lic = New LicenseData
                            ' If the key cannot be opened, m_lic keeps empty values. The registry
                            ' fallback below is then skipped as well, because m_lic is already
                            ' set.
                            Dim reg As Microsoft.Win32.RegistryKey = CybetecRegKey(True)
                            If Not reg Is Nothing Then
                                m_lic.ContractNo = lic.ContractNo
                                m_lic.LicensedTo = lic.LicensedTo
                                reg.Close()
                            End If
                        End If
                        ' Kept even when the checks fail, so FillItem can still show the stored
                        ' ticket.
                        m_ticket = ticketstr
                    End If
                Catch ex As Exception

                End Try
            End If

            ' Reached with no ticket, an unverifiable one, or after an exception while decoding.
            ' m_lic is then filled from the separately stored registry values.
            If m_lic Is Nothing Then
                m_lic = New LicenseData

                Dim reg2 As Microsoft.Win32.RegistryKey = CybetecRegKey(True)
                If Not reg2 Is Nothing Then
                    m_lic.ContractNo = CStr(reg2.GetValue(ContractIDString))
                    m_lic.LicensedTo = CStr(reg2.GetValue(LicensedToString))
                    reg2.Close()
                End If
            End If

        End Sub

        ''' <summary>
        ''' Loads the ticket on first use, under a lock on this instance, then opens a full-size
        ''' table and cell that Act closes. Render calls this pair around a pane whose parent is the
        ''' Page.
        ''' </summary>
        Protected Friend Sub Test(ByVal writer As HtmlTextWriter)
            SyncLock Me
                If Me.m_lic Is Nothing Then
                    Me.LoadTicket()
                End If
            End SyncLock
            writer.Write("<table style=""height:100%;width:100%;border:0px;table-layout:fixed""><tr><td style=""height:100%"" valign=""top"">")
        End Sub

        ''' <summary>
        ''' Writes the text that Decode produces from its byte table, then closes the cell, row and
        ''' table that Test opened.
        ''' </summary>
        Protected Friend Sub Act(ByVal writer As HtmlTextWriter)
            writer.Write(DecodeString.Decode(New Byte() {170, 185, 226, 242, 168, 170, 185, 226, 228, 168, 170, 226, 228, 168, 170, 226, 242, 168, 170, 242, 255, 224, 182, 229, 226, 239, 250, 243, 171, 180, 254, 243, 255, 241, 254, 226, 172, 167, 163, 230, 238, 173, 180, 168, 193, 243, 244, 240, 227, 229, 243, 228, 182, 211, 224, 247, 250, 227, 247, 226, 255, 249, 248, 182, 211, 242, 255, 226, 255, 249, 248, 170, 185, 242, 255, 224, 168, 170, 185, 226, 242, 168, 170, 185, 226, 228, 168, 170, 185, 226, 247, 244, 250, 243, 168}))
            writer.Write("</td></tr></table>")
        End Sub

        ''' <summary>
        ''' For a request that does not come from the local machine, replaces sitename with a fixed
        ''' name and sets two of the site's selectors, one to that name's qualified form from
        ''' PortalSites. Local requests leave both unchanged.
        ''' </summary>
        Protected Friend Sub TestValidSite(ByRef sitename As String, ByVal site As PortalSite)
            If Not HttpContext.Current.Request.IsLocal Then
                sitename = DecodeString.Decode(New Byte() {215, 242, 251, 255, 248, 184, 211, 228, 228, 249, 228})
                site.Selectors.Item(DecodeString.Decode(New Byte() {197, 255, 226, 243, 223, 210})).Value = PortalSites.Sites.GetQualifiedName(sitename)
                site.Selectors.Item(DecodeString.Decode(New Byte() {211, 228, 228, 249, 228})).Value = DecodeString.Decode(New Byte() {223, 248, 245, 249, 251, 230, 247, 226, 255, 244, 250, 243, 182, 192, 243, 228, 229, 255, 249, 248})
            End If
        End Sub

    End Class

#End Region

#Region "ActiveInfo"
    ''' <summary>
    ''' A memory repository holding one item whose settings describe the shared Info's ticket state.
    ''' It offers no admin fields, and saving always reports success without storing anything.
    ''' </summary>
    Public Class ActiveInfo
        Inherits PortalItemRepositoryMemory

        Private m_activationItem As IPortalItem = Nothing
        ''' <summary>
        ''' The returned field list is always empty, so no field of this repository is editable.
        ''' </summary>
        Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
            Dim fieldList As New ArrayList
            Return fieldList
        End Function

        ''' <summary>
        ''' Registers the setting names the item exposes and sets the data-link criteria. It then
        ''' creates the single ticket item, fills it from _info, hooks its Command event and
        ''' attaches it to the collection, with admin;superadmin placed in ItemRoles(1).
        ''' </summary>
        Public Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
            ' A Static local in an instance method keeps one array per ActiveInfo instance, built
            ' on the first call.
            Static settingsList As String() = New String() {ProductIDString, VersionMajorString, VersionMinorString, _
                                ContractIDString, LicensedToString, RequestTicketString, TicketExistsString, ActiveTicketString, _
                                NeedContractIDString, NeedLicensedToString, NeedActiveTicketString, TicketExpiredString, _
                                TicketExpiresString, TicketExpiresSoonString, TicketInvalidString, _
                                MachineChangedString, ExceedsLimitsString, InvalidKeyString, _
                                StoreLinkString, MessageString, TypeString}

            'Set Field list settings
            m_settingsList.AddRange(settingsList)

            'Register Datalink criteria
            Criteria = New PortalData.DataCollection.DataLinkTest(context)

            ' TicketString names the only item this repository holds.
            m_activationItem = CreateItem((TicketString))
            FillItem(m_activationItem)
            AddHandler CType(m_activationItem, IPortalCommandItem).Command, AddressOf OnItemCommand
            m_activationItem.ItemSource = Nothing 'not connected to any data source
            Collection.AttachChild(m_activationItem)
            Collection.ItemRoles(1) = "admin;superadmin"

            Return True

        End Function

        ''' <summary>
        ''' Copies the product ID, version, name, contract number, a freshly built request ticket
        ''' and the stored ticket into the item's settings, and derives the three Need flags from
        ''' _info. The remaining ticket flags, expiry date, link, message and type get fixed values.
        ''' </summary>
        Public Sub FillItem(ByVal item As IPortalItem)
            item.ItemSettings.SetSetting(ProductIDString, Info.m_productID, Nothing)
            item.ItemSettings.SetSetting(VersionMajorString, CInt(Info.m_VersionMajor))
            item.ItemSettings.SetSetting(VersionMinorString, CInt(Info.m_VersionMinor))
            item.ItemSettings.SetSetting(ContractIDString, _info.m_lic.ContractNo, Nothing)
            item.ItemSettings.SetSetting(LicensedToString, _info.m_lic.LicensedTo, Nothing)
            ' Built with LicTypes.Info. With no LicensedTo name this setting is an empty string.
            item.ItemSettings.SetSetting(RequestTicketString, _info.BuildRequestTicket(_info.m_lic.LicensedTo, _info.m_lic.ContractNo, LicenseData.LicTypes.Info), Nothing)
            item.ItemSettings.SetSetting(ActiveTicketString, _info.m_ticket, Nothing)
            'booleans for presence of activation info
            item.ItemSettings.SetSetting(NeedContractIDString, (_info.m_lic.ContractNo = ""))
            item.ItemSettings.SetSetting(NeedLicensedToString, (_info.m_lic.LicensedTo = ""))
            ' True whenever the last LoadTicket did not find a ticket passing the time, machine
            ' and limit checks.
            item.ItemSettings.SetSetting(NeedActiveTicketString, (Not _info.m_ticketValid))
            'Ticket settings
            item.ItemSettings.SetSetting(TicketExistsString, True)
            item.ItemSettings.SetSetting(TicketExpiredString, False)
            item.ItemSettings.SetSetting(TicketExpiresString, False)
            item.ItemSettings.SetSetting(TicketExpiresSoonString, False)
            item.ItemSettings.SetSetting(TicketExpiresOnString, DateTime.MaxValue, Nothing)
            item.ItemSettings.SetSetting(TicketInvalidString, False)
            item.ItemSettings.SetSetting(InvalidKeyString, False)
            item.ItemSettings.SetSetting(MachineChangedString, False)
            item.ItemSettings.SetSetting(ExceedsLimitsString, False)
            ' Appends the URL-encoded contract number to a string from a byte table. UrlEncode
            ' turns spaces into plus signs and escapes reserved characters.
            item.ItemSettings.SetSetting(StoreLinkString, DecodeString.Decode(New Byte() {254, 226, 226, 230, 172, 185, 185, 229, 226, 249, 228, 243, 184, 225, 243, 244, 240, 227, 229, 243, 228, 184, 245, 249, 251, 185, 212, 227, 239, 216, 249, 225, 184, 247, 229, 230, 238, 169, 245, 255, 242, 171}) & HttpContext.Current.Server.UrlEncode(_info.m_lic.ContractNo), Nothing)
            item.ItemSettings.SetSetting(MessageString, DecodeString.Decode(New Byte() {196, 243, 242, 255, 229, 226, 228, 255, 244, 227, 226, 247, 244, 250, 243}), Nothing)
            item.ItemSettings.SetSetting(TypeString, DecodeString.Decode(New Byte() {211, 224, 247, 250}), Nothing)
        End Sub

        ''' <summary>
        ''' Nothing is persisted, so the item's values live only in memory.
        ''' </summary>
        Public Overrides Function SaveItem(ByVal item As IPortalItem) As IPortalItemRepository.SaveResults
            Return IPortalItemRepository.SaveResults.Success
        End Function

        Private Sub OnItemCommand(ByVal sender As Object, ByVal args As ICommandPane.CommandEventArgs)

        End Sub

    End Class
#End Region


    ''' <summary>
    ''' The control that owns this pane. When it implements the matching container interfaces, it is
    ''' asked for admin fields, toolbar entries and buttons.
    ''' </summary>
    Protected _parentPane As Control
    ''' <summary>
    ''' The loaded sub-pane, usually a Control. It is typed Object, so calls such as DataBind and
    ''' setting ID are late-bound, which Option Strict Off allows.
    ''' </summary>
    Protected _subPane As Object
    ''' <summary>
    ''' Declared WithEvents, so assigning a new item moves PaneItem_Changed to that item's Changed
    ''' event, and assigning Nothing unhooks it.
    ''' </summary>
    Protected WithEvents _paneItem As IPortalItem ' is set to the data item bit each time, in case this pane represents the current item
    ''' <summary>
    ''' The data item taken from PaneContext when the sub-pane is created, then passed to button
    ''' contexts.
    ''' </summary>
    Protected _dataItem As IPortalItem
    ''' <summary>
    ''' Created by BuildControls only for AJAX-updateable sub-panes, and Nothing otherwise.
    ''' UpdatePanel and Update look it up through this field.
    ''' </summary>
    Protected m_updatePanel As PortalUpdatePanel
    Protected WithEvents PaneBorder As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Shared descriptors that GetAdminFieldList passes to the fields it creates, giving each field
    ''' its group and label.
    ''' </summary>
    Public Shared GeneralGeneralName As FieldDescriptor = New FieldDescriptor(FieldGroups.GeneralGeneral, "Name", 5)
    Public Shared GeneralGeneralType As FieldDescriptor = New FieldDescriptor(FieldGroups.GeneralGeneral, "Type", 0)
    Public Shared GeneralGeneralCustomASP As FieldDescriptor = New FieldDescriptor(FieldGroups.GeneralGeneral, "Custom ASCX Path", 1)
    Public Shared GeneralGeneralTitle As FieldDescriptor = New FieldDescriptor(FieldGroups.GeneralGeneral, "Descriptive Title", 10)
    Public Shared AppearanceStyleThemePaneType As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceTheme, "Style", 105)
    Public Shared AppearanceStyleThemePaneFlavour As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceTheme, "Flavour", 110)
    Public Shared AppearanceStyleShowPaneHeading As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceStyleBorder, "Show Pane Heading", 190)
    Public Shared AppearanceStyleShowPaneTop As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceStyleBorder, "Show Pane Top", 191)
    Public Shared AppearanceStyleShowPaneBottom As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceStyleBorder, "Show Pane Bottom", 192)
    Public Shared AppearanceOptionsScrollable As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceOptions, "Scrollable", 10)
    Public Shared AppearanceOptionsNoLineBreaks As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceOptions, "Prevent Text Wrapping", 20)
    Public Shared AppearanceSizeWidth As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceSize, "Width", 10)
    Public Shared AppearanceSizeWidthValue As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceSize, "Width Value", 20)
    Public Shared AppearanceSizeHeight As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceSize, "Height", 30)
    Public Shared AppearanceSizeHeightValue As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceSize, "Height Value", 40)
    Public Shared AppearanceStateVisible As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearanceState, "Visible", 10)
    Public Shared AppearancePositionMarginLeft As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMargin, "Outer Margin Left", 20)
    Public Shared AppearancePositionMarginTop As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMargin, "Outer Margin Top", 21)
    Public Shared AppearancePositionMarginRight As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMargin, "Outer Margin Right", 22)
    Public Shared AppearancePositionMarginBottom As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMargin, "Outer Margin Bottom", 23)
    Public Shared AppearancePositionPaddingLeft As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionPadding, "Inner Padding Left", 22)
    Public Shared AppearancePositionPaddingTop As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionPadding, "Inner Padding Top", 23)
    Public Shared AppearancePositionPaddingRight As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionPadding, "Inner Padding Right", 24)
    Public Shared AppearancePositionPaddingBottom As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionPadding, "Inner Padding Bottom", 25)
    Public Shared AppearancePositionMoveable As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "Moveable", 60)
    Public Shared AppearancePositionMoveableEnabled As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "User Moveable", 61)
    Public Shared AppearancePositionStorage As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "PositionStorage", 62)
    Public Shared AppearancePositionLeft As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "Left", 63)
    Public Shared AppearancePositionTop As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "Top", 64)
    Public Shared AppearancePositionDefaultLeft As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "Starting Left", 65)
    Public Shared AppearancePositionDefaultTop As FieldDescriptor = New FieldDescriptor(FieldGroups.AppearancePositionMoveable, "Starting Top", 66)
    Public Shared SecurityRolesView As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityRoles, "View", 0)
    Public Shared SecurityRolesEdit As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityRoles, "Edit / Select", 10)
    Public Shared SecurityRolesAdmin As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityRoles, "Design", 20)
    Public Shared SecurityOwnershipOwner As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityOwnership, "Owner", 10)
    Public Shared SecurityOwnershipCreated As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityOwnership, "Created", 20)
    Public Shared SecurityOwnershipChanged As FieldDescriptor = New FieldDescriptor(FieldGroups.SecurityOwnership, "Changed", 21)
    ''' <summary>
    ''' Built on the first read of GetAdminFieldList and returned from then on.
    ''' </summary>
    Protected m_adminFieldList As ArrayList
    ''' <summary>
    ''' Declared WithEvents so OnPaneTypeFieldControlCreated receives the class field's
    ''' ControlCreated event.
    ''' </summary>
    Public WithEvents m_paneTypeField As PortalFieldClass

    Private m_context As PortalData.DataContext
    Private m_showMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL
    Private _hideSubPanes As Boolean = False
    ''' <summary>
    ''' Flags that select which groups of admin fields GetAdminFieldList adds.
    ''' </summary>
    Private m_options As PortalFieldTypes = PortalFieldTypes.All

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the mode and options before PaneContext. Assigning PaneContext builds the child
    ''' controls at once, and the sub-pane takes ShowMode during that build. The context is also
    ''' pointed back at this pane before it is assigned.
    ''' </summary>
    Public Sub New(ByVal parentControl As Object, ByVal context As PortalData.DataContext, Optional ByVal paneShowMode As ISubLayoutPane.ShowModeTypes = ISubLayoutPane.ShowModeTypes.SHOW_NORMAL, Optional ByVal paneOptions As PortalFieldTypes = PortalFieldTypes.All)
        ShowMode = paneShowMode
        Options = paneOptions

        If TypeOf (parentControl) Is Control Then
            ParentPane = CType(parentControl, Control)
        End If
        If Not context Is Nothing Then
            context.Pane = Me
        End If
        PaneContext = context

    End Sub

    ''' <summary>
    ''' Dropping the item also unhooks its Changed handler, so an item that outlives the request
    ''' does not keep this pane alive.
    ''' </summary>
    Protected Overrides Sub OnUnload(ByVal e As System.EventArgs)
        _paneItem = Nothing
        MyBase.OnUnload(e)
    End Sub

    ''' <summary>
    ''' True only for an adminable item shown in detail mode, or in layout mode when the sub-pane's
    ''' own type carries PortalSelectableInDetailMode (an attribute inherited from a base type does
    ''' not count). Reading it with _paneItem Nothing throws, so callers check the item first.
    ''' </summary>
    Protected ReadOnly Property ShowAdmin() As Boolean
        Get
            Return _paneItem.IsAdminable AndAlso (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL OrElse _
                (ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_LAYOUT AndAlso Not _subPane Is Nothing AndAlso _subPane.GetType().IsDefined(GetType(PortalSelectableInDetailMode), False)))
        End Get
    End Property

    Public ReadOnly Property AjaxUpdatePanel() As PortalUpdatePanel
        Get
            Return m_updatePanel
        End Get
    End Property

    ''' <summary>
    ''' Here, unlike in ShowAdmin, an attribute inherited from a base type counts.
    ''' </summary>
    Protected ReadOnly Property AjaxUpdateable() As Boolean
        Get
            Return Not _subPane Is Nothing AndAlso _subPane.GetType().IsDefined(GetType(PortalAjaxUpdatePane), True)
        End Get
    End Property

    Protected ReadOnly Property IsBlockControl() As Boolean
        Get
            Return Not _subPane Is Nothing AndAlso _subPane.GetType().IsDefined(GetType(PortalPaneBlockTypeAttribute), True)
        End Get
    End Property

    ''' <summary>
    ''' Assigning a context that has an item takes that item as _paneItem, names the control "i"
    ''' plus the item ID, and rebuilds the children. A context without an item clears _paneItem but
    ''' leaves the existing children in place.
    ''' </summary>
    Public Overridable Property PaneContext() As PortalData.DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As PortalData.DataContext)
            m_context = value
            If Not m_context Is Nothing AndAlso Not m_context.Item Is Nothing Then
                _paneItem = m_context.Item
                ' Example: item 42 gives ID i42. The same item therefore gets the same UniqueID on
                ' every request, which view state and the posted position field depend on.
                ID = "i" & CStr(m_context.Item.ItemID)
                BuildControls()
            Else
                _paneItem = Nothing
            End If
        End Set
    End Property

    Public Property ShowMode() As ISubLayoutPane.ShowModeTypes
        Get
            Return m_showMode
        End Get
        Set(ByVal value As ISubLayoutPane.ShowModeTypes)
            m_showMode = value
        End Set
    End Property

    ''' <summary>
    ''' Stores this pane's handle ID in the site's per-request cache. RenderWithDecorations compares
    ''' its handle with that value to register the selection script, and OnPreRender sends the value
    ''' as the plp_lastHighlight hidden field.
    ''' </summary>
    Public Sub Highlight()
        PaneContext.Site.InstanceCache.Item("HighlightedPane") = ClientID & "_handle"
    End Sub

    Public Property HideSubPanes() As Boolean
        Get
            Return _hideSubPanes
        End Get
        Set(ByVal value As Boolean)
            _hideSubPanes = value
        End Set
    End Property

    Public Property Options() As PortalFieldTypes
        Get
            Return m_options
        End Get
        Set(ByVal value As PortalFieldTypes)
            m_options = value
        End Set
    End Property

    ''' <summary>
    ''' True until view state is restored or the sub-pane has been data-bound once. OnLoad binds the
    ''' sub-pane only while it is True.
    ''' </summary>
    Protected m_firstTime As Boolean = True

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Public Property FirstTime() As Boolean
        Get
            Return m_firstTime
        End Get
        Set(ByVal Value As Boolean)
            m_firstTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the pair written by SaveViewState, where slot 0 holds the base state and slot 1 the
    ''' pane rectangle. Restored view state means a postback, so FirstTime turns False and DataBind
    ''' is not repeated.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        If Not savedState Is Nothing Then
            Dim stateArray() As Object
            stateArray = CType(savedState, Object())
            ' The PaneRectangle setter first reads the getter. That may register data-field
            ' handlers and evaluate position scripts before the restored value replaces the cached
            ' one.
            PaneRectangle = CType(stateArray(1), Rectangle)
            MyBase.LoadViewState(stateArray(0))
            m_firstTime = False
        End If
    End Sub

    ''' <summary>
    ''' The rectangle is saved on every request and is read through the getter, so a pane that is
    ''' not moveable saves Rectangle.Empty.
    ''' </summary>
    Protected Overrides Function SaveViewState() As Object
        Dim stateArray(1) As Object
        stateArray(0) = MyBase.SaveViewState()
        stateArray(1) = PaneRectangle
        Return stateArray
    End Function

    Public Sub OnStyleChange(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    ''' <summary>
    ''' Builds, once, the fields an admin dialog shows for this pane: the sub-pane's own fields
    ''' first, then the parent container's, then the name, title, style, size, position, class and
    ''' security groups that Options enables. Later groups inspect earlier ones; for example, the
    ''' class group skips fields the sub-pane has already supplied.
    ''' </summary>
    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
        Get
            If m_adminFieldList Is Nothing Then
                m_adminFieldList = New ArrayList

                'if sub pane is allowed to handle fields
                If Not _subPane Is Nothing And TypeOf _subPane Is IPortalAdminableControl Then
                    'always process the subpane, but let the subpane decide if it wants to turn off
                    'the fields
                    m_adminFieldList.AddRange(CType(_subPane, IPortalAdminableControl)(context))
                End If

                'if parent pane is allowed to handle fields
                If Not _parentPane Is Nothing And TypeOf _parentPane Is IPortalAdminableContainer Then
                    'ask the TableLayout what fields it would like to display and after it answers
                    'ask the stylelayout what fields it would like to display
                    Dim subPaneItem As IPortalItem = Nothing
                    ' A sub-pane that is an item control contributes its data item, so the
                    ' container's fields can refer to it.
                    If TypeOf _subPane Is IPortalItemControl Then
                        subPaneItem = CType(_subPane, IPortalItemControl).PaneContext.DataItem
                    End If
                    ' The container gets a context that carries the pane item, the sub-pane's item
                    ' and the sub-pane itself.
                    Dim containerContext As New Cybetec.PortalData.DataContext(context, _paneItem, subPaneItem, _subPane)
                    'add TableLayout managed command fields
                    m_adminFieldList.AddRange(CType(_parentPane, IPortalAdminableContainer)(_paneItem, containerContext))
                End If

                'Adds a Name field which can be used to help describe/find/change a pane
                If Options And PortalFieldTypes.Name Then
                    m_adminFieldList.Add(New Cybetec.PortalField(_paneItem, "Pane/Name", GeneralGeneralName, -1, False, False))
                End If
                'adds a title field which can be used to describe to the user what a pane does
                If Options And PortalFieldTypes.Title Then
                    m_adminFieldList.Add(New Cybetec.PortalField(_paneItem, "Title", GeneralGeneralTitle, -1, False, False))
                End If

                Dim styles As PortalStyles = Nothing
                'if we are allowed to handle style for the pane
                If Options And PortalFieldTypes.PaneStyle Then
                    'add style fields like Border, title, etc
                    styles = PaneContext.Site.Styles
                    If Not styles Is Nothing Then

                        ' Heading, top and bottom fields appear only when the resolved border
                        ' style has a head or a foot to show.
                        Dim borderStyle As PortalStyles.PortalStyleReference = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Border, _paneItem, context, "PaneBorderStyle", False)

                        If Not borderStyle Is Nothing AndAlso borderStyle.Style.HeadAvailable Then
                            m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "TopVisible", AppearanceStyleShowPaneTop, False, False, True))
                            m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "HeadingVisible", AppearanceStyleShowPaneHeading, False, False, Nothing))
                        End If
                        If Not borderStyle Is Nothing AndAlso borderStyle.Style.FootAvailable Then
                            m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "BottomVisible", AppearanceStyleShowPaneBottom, False, False, True))
                        End If

                        ' Margin fields are offered only when a border style resolves, while the
                        ' padding fields below are offered in every case.
                        If Not borderStyle Is Nothing Then
                            PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "MarginLeft", AppearancePositionMarginLeft, context, False, Nothing, False)
                            PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "MarginTop", AppearancePositionMarginTop, context, False, Nothing, False)
                            PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "MarginRight", AppearancePositionMarginRight, context, False, Nothing, False)
                            PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "MarginBottom", AppearancePositionMarginBottom, context, False, Nothing, False)
                        End If
                    End If

                    'add padding
                    PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaddingLeft", AppearancePositionPaddingLeft, context, False, Nothing, False)
                    PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaddingTop", AppearancePositionPaddingTop, context, False, Nothing, False)
                    PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaddingRight", AppearancePositionPaddingRight, context, False, Nothing, False)
                    PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaddingBottom", AppearancePositionPaddingBottom, context, False, Nothing, False)

                    'Overflows with scrolling
                    m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "Scrollable", AppearanceOptionsScrollable, False, False, Nothing))
                    'Replaces spaces with nonbreaking spaces and turns off table cell wrapping
                    m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "NoBreaks", AppearanceOptionsNoLineBreaks, False, False, Nothing))

                    'determine Width options
                    Dim WidthMode As PortalFieldChoice = New Cybetec.PortalFieldChoice(_paneItem, "WidthMode", AppearanceSizeWidth, False, True)
                    ' The stored values, not the labels, drive rendering. fullsize becomes 100%,
                    ' normal leaves the width unset, and custom, fixed and ellipsis read
                    ' PaneWidth.
                    WidthMode.AddItem("Stretch to full size", "fullsize", False)
                    WidthMode.AddItem("Stretch to fit contents", "normal", False)
                    WidthMode.AddItem("Set Suggested", "custom", False)
                    WidthMode.AddItem("Set Fixed", "fixed", False)
                    WidthMode.AddItem("Set Fixed - show ellipses", "ellipsis", False)
                    WidthMode.AutoValidate = True
                    m_adminFieldList.Add(WidthMode)

                    'Ask for Width Values
                    Select Case _paneItem.Value("WidthMode")
                        ' PaneWidth is listed only for the modes that read it.
                        Case "custom", "fixed", "ellipsis"
                            m_adminFieldList.Add(New Cybetec.PortalField(_paneItem, "PaneWidth", AppearanceSizeWidthValue, -1, False, False))
                    End Select

                    'determine Height options
                    Dim HeightMode As PortalFieldChoice = New Cybetec.PortalFieldChoice(_paneItem, "HeightMode", AppearanceSizeHeight, False, True)
                    ' Height has no ellipsis mode. When rendered, fixed clips the contents
                    ' vertically.
                    HeightMode.AddItem("Stretch to fit contents", "normal", False)
                    HeightMode.AddItem("Stretch to full size", "fullsize", False)
                    HeightMode.AddItem("Set Suggested", "custom", False)
                    HeightMode.AddItem("Set Fixed", "fixed", False)
                    HeightMode.AutoValidate = True
                    m_adminFieldList.Add(HeightMode)

                    'Ask for Height Values
                    Select Case _paneItem.Value("HeightMode")
                        Case "custom", "fixed"
                            m_adminFieldList.Add(New Cybetec.PortalField(_paneItem, "PaneHeight", AppearanceSizeHeightValue, -1, False, False))
                    End Select

                    'Can pane be moveable
                    m_adminFieldList.Add(New Cybetec.PortalFieldBoolean(_paneItem, "PaneMoveable", AppearancePositionMoveable, False, True, False))
                    'If Pane Moveable is true, need to decide if user can move and where to store moved position
                    If _paneItem.ItemSettings.GetBooleanSetting("PaneMoveable", False) Then

                        ' Whether users may move the pane is a scriptable True/False value, which
                        ' PaneRectangle and OnPositionChanged evaluate.
                        PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneMoveableEnabled", AppearancePositionMoveableEnabled, context, False, PortalData.DataCollection.StockItems_TrueFalse, False)

                        Dim ScreenStorageMode As PortalFieldChoice = New Cybetec.PortalFieldChoice(_paneItem, "PaneMoveableStorage", AppearancePositionStorage, False, True)
                        ' Empty keeps a moved position only on the page. site writes PaneLeft and
                        ' PaneTop back to the pane item, and data writes into the item fields
                        ' chosen below.
                        ScreenStorageMode.AddItem("(Temporary - Active Page)", "", False)
                        ScreenStorageMode.AddItem("(Permanent - Site)", "site", False)
                        ScreenStorageMode.AddItem("(Permanent - In Data Fields or Selectors)", "data", False)
                        ScreenStorageMode.AutoValidate = True
                        m_adminFieldList.Add(ScreenStorageMode)

                        ' With site storage the fields are labelled as the current position, and
                        ' with the other modes as the starting position.
                        Select Case _paneItem.Value("PaneMoveableStorage")
                            Case "", "pane"
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneLeft", AppearancePositionDefaultLeft, context, False, Nothing, False)
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneTop", AppearancePositionDefaultTop, context, False, Nothing, False)
                            Case "site"
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneLeft", AppearancePositionLeft, context, False, Nothing, False)
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneTop", AppearancePositionTop, context, False, Nothing, False)
                            Case "data"
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneLeft", AppearancePositionDefaultLeft, context, False, Nothing, False)
                                PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PaneTop", AppearancePositionDefaultTop, context, False, Nothing, False)
                                ' These choices pick the item and setting that receive X and Y.
                                ' PaneRectangle registers them, and OnPositionChanged writes into
                                ' them.
                                PortalData.DataCollection.CreateFieldSettingChoice(m_adminFieldList, _paneItem, "PaneLeftField", AppearancePositionLeft, context, False, False, True, False, True, True)
                                PortalData.DataCollection.CreateFieldSettingChoice(m_adminFieldList, _paneItem, "PaneTopField", AppearancePositionTop, context, False, False, True, False, True, True)

                        End Select

                    End If

                    ' The pane and surround choices both use the Pane theme component and differ
                    ' only in setting name and field group.
                    styles.CreateStyleChoice(m_adminFieldList, _paneItem, PortalStyleThemeComponent.Pane, "PaneStyle", FieldGroups.AppearanceStylePane, context)
                    styles.CreateStyleChoice(m_adminFieldList, _paneItem, PortalStyleThemeComponent.Border, "PaneBorderStyle", FieldGroups.AppearanceStyleBorder, context)
                    styles.CreateStyleChoice(m_adminFieldList, _paneItem, PortalStyleThemeComponent.Pane, "PaneSurroundStyle", FieldGroups.AppearanceStyleSurround, context)
                    Dim theme As PortalStyleTheme = styles.CurrentTheme(Me._paneItem)
                    If Not theme Is Nothing Then
                        ' The flavour field refers to PaneThemeType, so its choices follow the
                        ' chosen type.
                        m_adminFieldList.Add(theme.CreatePaneTypeChoice(Me._paneItem, "PaneThemeType", AppearanceStyleThemePaneType))
                        m_adminFieldList.Add(theme.CreatePaneTypeFlavourChoice(Me._paneItem, "PaneThemeFlavour", "PaneThemeType", AppearanceStyleThemePaneFlavour))
                    End If

                End If

                ' A class field is added only for an item with a parent, and only when no earlier
                ' contributor listed Pane/Class. The custom ASCX path is added only when none
                ' listed Pane/ASPFile and the item inherits from nothing.
                If Options And Cybetec.PortalFieldTypes.PaneClass Then
                    Dim allowChange As Boolean = True
                    Dim needAspx As Boolean = True
                    For Each field As PortalFieldBase In m_adminFieldList
                        If field.SettingName = "Pane/ASPFile" Then needAspx = False
                        If field.SettingName = "Pane/Class" Then allowChange = False
                    Next
                    If Not _paneItem.ItemParent Is Nothing And allowChange Then
                        m_paneTypeField = New Cybetec.PortalFieldClass(_paneItem, "Pane/Class", GeneralGeneralType)
                        m_adminFieldList.Add(m_paneTypeField)
                    End If
                    If needAspx AndAlso _paneItem.InheritsFromName = "" Then
                        m_adminFieldList.Add(New Cybetec.PortalField(_paneItem, "Pane/ASPFile", GeneralGeneralCustomASP, 0, False, True))
                    End If
                End If

                If Options And PortalFieldTypes.Security Then
                    m_adminFieldList.Add(New PortalField(_paneItem, "Roles/Access", SecurityRolesView, -1, False, False))
                    m_adminFieldList.Add(New PortalField(_paneItem, "Roles/Edit", SecurityRolesEdit, -1, False, False))
                    m_adminFieldList.Add(New PortalField(_paneItem, "Roles/Admin", SecurityRolesAdmin, -1, False, False))

                    ' Each user's ID is the stored value. The label falls back from UserTitle to
                    ' UserName to the ID as text.
                    Dim users As ICollection = PortalUser.GetUsers(context)
                    Dim ownerfield As PortalFieldChoice = New Cybetec.PortalFieldChoice(_paneItem, "Owner", SecurityOwnershipOwner, False, False)
                    For Each userPortalItem As IPortalItem In users
                        Dim key As Object = userPortalItem.Value("UserID")
                        ownerfield.AddItem(userPortalItem.Value("UserTitle", userPortalItem.Value("UserName", key.ToString)), CStr(key), False)
                    Next
                    m_adminFieldList.Add(ownerfield)
                    m_adminFieldList.Add(New PortalFieldTextReadOnly(_paneItem, "Created", SecurityOwnershipCreated, False))
                    m_adminFieldList.Add(New PortalFieldTextReadOnly(_paneItem, "Changed", SecurityOwnershipChanged, False))

                    ' Visibility is a scriptable True/False choice stored as PI_Visible.
                    PortalData.DataCollection.CreateScriptableChoice(m_adminFieldList, _paneItem, "PI_Visible", AppearanceStateVisible, context, False, PortalData.DataCollection.StockItems_TrueFalse, False)
                End If

            End If

            Return m_adminFieldList
        End Get
    End Property

    ''' <summary>
    ''' True when the parent container reports, through SubItemAdminChanged, that it has changed
    ''' this pane's item. PaneItem_Changed skips its rebuild in that case.
    ''' </summary>
    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
        'if admincontainer has the item of this pane in it's list, this function will return true
        If Not _parentPane Is Nothing And TypeOf _parentPane Is IPortalAdminableContainer Then
            If CType(_parentPane, IPortalAdminableContainer).SubItemAdminChanged(_paneItem) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the pane when the item changes outside the container's admin flow, then marks the
    ''' nearest update panel for refresh. An item with no repository is treated as removed:
    ''' _paneItem becomes Nothing, so BuildControls returns without touching the children.
    ''' </summary>
    Public Sub PaneItem_Changed(ByVal sender As Object, ByVal piargs As PortalItemEventArgs) Handles _paneItem.Changed
        If _paneItem Is Nothing Then Return
        If Not AdminChanged() Then
            If Not _paneItem Is Nothing Then
                If _paneItem.Repository Is Nothing Then
                    ' Setting the WithEvents field to Nothing also unhooks this handler from the
                    ' removed item.
                    _paneItem = Nothing
                End If
            End If
            BuildControls()
            ' The rebuilt pane has a new update panel, which an asynchronous postback's answer sends.
            PortalPane.Update(Me)
        End If
    End Sub

    ''' <summary>
    ''' Computed by the PaneRectangle getter, it says whether the user may drag this pane now.
    ''' Rendering adds the hidden position field and drag handlers only when it is True.
    ''' </summary>
    Private m_moveableAllowed As Boolean = False
    ''' <summary>
    ''' True for site and data storage, where a drag notifies the server through plp_notifyChange.
    ''' </summary>
    Private m_postbackOnMove As Boolean = False
    ''' <summary>
    ''' A boxed Rectangle, so Nothing can mean not yet computed. OnPositionSourceChanged resets it
    ''' to force a fresh read.
    ''' </summary>
    Private m_paneRectangle As Object = Nothing
    ''' <summary>
    ''' The item and setting that receive X with data storage, filled in by RegisterDataField.
    ''' </summary>
    Private m_positionLeftItem As IPortalItem = Nothing
    Private m_positionLeftSetting As String = Nothing
    Private m_positionTopItem As IPortalItem = Nothing
    Private m_positionTopSetting As String = Nothing

    ''' <summary>
    ''' Writes the posted rectangle to the storage PaneMoveableStorage selects, after checking again
    ''' that the pane is moveable and that its scripted enable value is true. Site storage writes
    ''' Left and Top into the pane item's values. Data storage sets X and Y on the registered items,
    ''' then saves each distinct item once.
    ''' </summary>
    Private Sub OnPositionChanged()
        If m_moveableAllowed Then
            Dim rc As Rectangle
            ' With no stored rectangle, rc keeps its default of 0,0,0,0.
            If Not m_paneRectangle Is Nothing Then
                rc = CType(m_paneRectangle, Rectangle)
            End If
            If Not _paneItem.ItemSettings.GetBooleanSetting("PaneMoveable", False) OrElse Not SafeCBool(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneMoveableEnabled"), Me.PaneContext, Nothing, Nothing, Nothing), False) Then
                Return
            End If

            Select Case _paneItem.Value("PaneMoveableStorage")
                Case "", "pane"
                    'do nothing, keep position for the standard layout to choose
                Case "site"
                    'save in Pane item using Left, Top
                    _paneItem.Value("PaneLeft") = rc.Left().ToString()
                    _paneItem.Value("PaneTop") = rc.Top().ToString()
                Case "data"
                    If Not m_positionLeftItem Is Nothing Then
                        m_positionLeftItem.ItemSettings.SetSetting(m_positionLeftSetting, rc.X)
                    End If
                    If Not m_positionTopItem Is Nothing Then
                        m_positionTopItem.ItemSettings.SetSetting(m_positionTopSetting, rc.Y)
                    End If
                    If Not m_positionLeftItem Is Nothing Then
                        m_positionLeftItem.Save()
                    End If
                    ' Example: when left and top are stored on the same item, it is saved once,
                    ' not twice.
                    If Not m_positionTopItem Is Nothing AndAlso Not m_positionLeftItem Is m_positionTopItem Then
                        m_positionTopItem.Save()
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' A change in any source the position depends on discards the cached rectangle, so the next
    ''' read of PaneRectangle evaluates it again.
    ''' </summary>
    Private Sub OnPositionSourceChanged(ByVal sender As Object, ByVal sca As IPortalSelectable.SelectorChangedEventArgs)
        m_paneRectangle = Nothing
    End Sub

    ''' <summary>
    ''' The getter evaluates and caches the pane position for the storage mode, and sets
    ''' m_moveableAllowed and m_postbackOnMove as it does so. A pane that is not moveable returns
    ''' Rectangle.Empty and has moving turned off. The size starts at 1 by 1, and only X and Y are
    ''' read from storage.
    ''' </summary>
    Public Property PaneRectangle() As Rectangle
        Get
            If PaneContext Is Nothing Then
                Return Nothing
            End If

            ' Needs _paneItem whenever PaneContext is set.
            If Not _paneItem.ItemSettings.GetBooleanSetting("PaneMoveable", False) Then
                m_moveableAllowed = False
                Return Rectangle.Empty
            End If
            If m_paneRectangle Is Nothing Then
                m_moveableAllowed = SafeCBool(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneMoveableEnabled"), Me.PaneContext, Nothing, Nothing, Nothing), False)
                Dim rc As New Rectangle(0, 0, 1, 1)

                Select Case _paneItem.Value("PaneMoveableStorage")
                    Case "", "pane"
                        ' Only pane storage passes OnPositionSourceChanged, so a change in a
                        ' selector that the scripted Left or Top reads clears the cached
                        ' rectangle.
                        rc.X = SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneLeft"), Me.PaneContext, New IPortalSelectable.SelectorChangedEventHandler(AddressOf OnPositionSourceChanged), Nothing, Nothing), 0)
                        rc.Y = SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneTop"), Me.PaneContext, New IPortalSelectable.SelectorChangedEventHandler(AddressOf OnPositionSourceChanged), Nothing, Nothing), 0)
                        m_postbackOnMove = False
                        'posting back not needed because position is all rendered on client,
                        'so that client decides final position and can place in a Hidden field
                    Case "site"
                        rc.X = SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneLeft"), Me.PaneContext, Nothing, Nothing, Nothing), 0)
                        rc.Y = SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneTop"), Me.PaneContext, Nothing, Nothing, Nothing), 0)
                        ' Site storage writes into the pane item itself, so moving also needs the
                        ' item to be adminable.
                        m_moveableAllowed = m_moveableAllowed AndAlso _paneItem.IsAdminable
                        m_postbackOnMove = True
                    Case "data"
                        ' RegisterDataField fills in the item and setting by reference and hooks
                        ' OnPositionSourceChanged for later changes.
                        PaneContext.RegisterDataField(_paneItem.Value("PaneLeftField"), m_positionLeftItem, m_positionLeftSetting, AddressOf OnPositionSourceChanged)
                        PaneContext.RegisterDataField(_paneItem.Value("PaneTopField"), m_positionTopItem, m_positionTopSetting, AddressOf OnPositionSourceChanged)
                        m_postbackOnMove = True
                        If Not m_positionLeftItem Is Nothing Then
                            rc.X = SafeCInt(m_positionLeftItem.Value(m_positionLeftSetting), SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneLeft"), Me.PaneContext, Nothing, Nothing, Nothing), 0))
                            ' Moving also needs every registered item to be editable; one
                            ' read-only item turns it off.
                            m_moveableAllowed = m_moveableAllowed And m_positionLeftItem.IsEditable
                        End If
                        If Not m_positionTopItem Is Nothing Then
                            rc.Y = SafeCInt(m_positionTopItem.Value(m_positionTopSetting), SafeCInt(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneTop"), Me.PaneContext, Nothing, Nothing, Nothing), 0))
                            m_moveableAllowed = m_moveableAllowed And m_positionTopItem.IsEditable
                        End If
                End Select
                m_paneRectangle = rc
            End If
            Return CType(m_paneRectangle, Rectangle)
        End Get
        Set(ByVal Value As Rectangle)
            ' Reading the getter first keeps its side effects: handlers are registered and
            ' m_moveableAllowed is computed before the new value is stored.
            Dim lastpos As Rectangle = PaneRectangle()
            m_paneRectangle = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the hidden field rendered for a moveable pane, in the form left,top,width,height. A
    ''' four-part value that differs from the current rectangle, or any four-part value when the
    ''' current one is empty, is stored and True is returned, so ASP.NET later calls
    ''' RaisePostDataChangedEvent. Example: "100,50,1,1" against a current 0,0,1,1 stores the new
    ''' rectangle and returns True.
    ''' </summary>
    Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        Dim strvalue As String = postCollection(postDataKey)
        Dim paneRect As Object
        Dim lastpos As Rectangle
        Dim values() As String = strvalue.Split(New Char() {","c})
        paneRect = Nothing
        ' A value with any other number of parts leaves the rectangle unchanged and returns False.
        If values.Length = 4 Then
            paneRect = New Rectangle(SafeCInt(values(0), 0), SafeCInt(values(1), 0), SafeCInt(values(2), 0), SafeCInt(values(3), 0))
        End If
        ' Reading the getter here also settles m_moveableAllowed and the registered items before
        ' the comparison.
        lastpos = PaneRectangle
        If Not paneRect Is Nothing Then
            If lastpos.IsEmpty OrElse lastpos.Equals(paneRect) = False Then
                PaneRectangle = CType(paneRect, Rectangle)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs after all post data has loaded, and saves the new position through OnPositionChanged.
    ''' </summary>
    Public Overridable Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
        OnPositionChanged()
    End Sub

    ''' <summary>
    ''' The event argument is group,command, optionally followed by an item ID. Ungrouped toolbar
    ''' controls match on command and item, grouped ones on group and item, and a control with no
    ''' item matches any ID. Example: "g,cmd,7" fires every control in group g whose item has ID 7
    ''' or which has no item, each with CommandName cmd.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
        ' ToolbarControls builds a new collection on each read and returns Nothing outside admin
        ' mode, so such postbacks do nothing.
        Dim toolbarList As PortalToolbarControlCollection = Me.ToolbarControls
        If Not toolbarList Is Nothing Then
            'determine which control if any called this function
            Dim values() As String = eventArgument.Split(New Char() {","c})
            Dim itemid As Integer = -1
            If values.Length > 2 Then
                ' Without a third part the item ID stays -1, which in practice matches only
                ' controls that have no item.
                itemid = SafeCInt(values(2), -1)
            End If
            Dim toolbarcontrol As PortalToolbarControl
            For Each toolbarcontrol In toolbarList
                If toolbarcontrol.Group = "" Then
                    If toolbarcontrol.CmdID = values(1) AndAlso (toolbarcontrol.Item Is Nothing OrElse toolbarcontrol.Item.ItemID = itemid) Then
                        Dim e As New PortalActionButtonClickEventArgs
                        e.CommandName = values(1)
                        ' A control with no item acts on the pane's own item.
                        e.Item = CType(IIf(toolbarcontrol.Item Is Nothing, _paneItem, toolbarcontrol.Item), IPortalItem)
                        toolbarcontrol.OnClick(e)
                    End If
                ElseIf toolbarcontrol.Group = values(0) Then
                    If toolbarcontrol.Item Is Nothing OrElse toolbarcontrol.Item.ItemID = itemid Then
                        Dim e As New PortalActionButtonClickEventArgs
                        e.CommandName = values(1)
                        e.Item = CType(IIf(toolbarcontrol.Item Is Nothing, _paneItem, toolbarcontrol.Item), IPortalItem)
                        toolbarcontrol.OnClick(e)
                    End If
                End If
            Next
        End If
    End Sub

    Public Property SubPane() As Object
        Get
            Return _subPane
        End Get
        Set(ByVal Value As Object)
            _subPane = Value
        End Set
    End Property

    Public Property ParentPane() As Control
        Get
            Return _parentPane
        End Get
        Set(ByVal Value As Control)
            _parentPane = Value
        End Set
    End Property

    Protected m_childLayoutClientID As String
    Public Property ChildLayoutClientID() As String
        Get
            Return m_childLayoutClientID
        End Get
        Set(ByVal value As String)
            m_childLayoutClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Needs PaneContext and the site's styles to be set.
    ''' </summary>
    Public ReadOnly Property ThemeStyleFlavour() As String
        Get
            Return (PaneContext.Site.Styles.ThemeStyleFlavour(Me.PaneContext))
        End Get
    End Property

    ''' <summary>
    ''' Returns the nearest PortalPane at or above ctrl, counting ctrl itself.
    ''' </summary>
    Public Shared Function GetPortalPane(ByVal ctrl As Control) As PortalPane
        While Not ctrl Is Nothing
            If TypeOf (ctrl) Is PortalPane Then
                Return CType(ctrl, PortalPane)
            End If
            ctrl = ctrl.Parent
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the update panel of the nearest enclosing pane that has one. Panes without a panel
    ''' are passed over, so a control in a non-AJAX pane can receive an outer pane's panel.
    ''' </summary>
    Public Shared Function UpdatePanel(ByVal ctrl As Control) As PortalUpdatePanel
        While Not ctrl Is Nothing
            If TypeOf (ctrl) Is PortalPane Then
                Dim up As PortalUpdatePanel = CType(ctrl, PortalPane).AjaxUpdatePanel
                If Not up Is Nothing Then
                    Return up
                End If
            End If
            ctrl = ctrl.Parent
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Marks that panel for update and returns it. Any exception from the lookup or from Update is
    ''' swallowed, and Nothing is returned.
    ''' </summary>
    Public Shared Function Update(ByVal ctrl As Control) As PortalPane.PortalUpdatePanel
        Try
            Dim up As PortalUpdatePanel = UpdatePanel(ctrl)
            If Not up Is Nothing Then
                up.Update()
                Return up
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists each lostpanes entry as key, a space, the value and a line break, holding a lock on
    ''' the table while it reads.
    ''' </summary>
    Public Shared Function DumpLostPanes() As String
        Dim item As DictionaryEntry
        Dim sb As New StringBuilder
        SyncLock lostpanes
            For Each item In lostpanes
                sb.Append(item.Key)
                sb.Append(" ")
                sb.Append(item.Value.ToString)
                sb.Append(vbCrLf)
            Next
        End SyncLock
        Return sb.ToString
    End Function

    ''' <summary>
    ''' As in OnUnload, clearing the WithEvents item unhooks PaneItem_Changed.
    ''' </summary>
    Public Overrides Sub Dispose()
        _paneItem = Nothing
        MyBase.Dispose()
    End Sub

    '    Nb: Sub Pane Type Logic for pane is not done here anymore
    '    subpanetype is done through the item property
    '    this simplifies the ability of the panes to reflect
    '    on available options, but does make binary serialization of the
    '    pane structure a bit more complicated, but that will only matter on off load stuff
    '    like the docking pane

    Public Shared panecount As Integer = 0
    ''' <summary>
    ''' Shared by every request in the application domain. DumpLostPanes reads it under a lock on
    ''' the table itself.
    ''' </summary>
    Public Shared lostpanes As New Hashtable

    Public Property DataItem() As IPortalItem
        Get
            Return _dataItem
        End Get
        Set(ByVal value As IPortalItem)
            _dataItem = value
        End Set
    End Property

    Protected ReadOnly Property PaneTitle() As String
        Get
            Return (_paneItem.Title)
        End Get
    End Property

    Public ReadOnly Property PaneStyle() As Object
        Get
            ' Falls back to DefaultPane when the item has no PaneStyle. RenderWithDecorations uses
            ' the value as the CSS class until a themed style replaces it.
            Return (_paneItem.Value("PaneStyle", "DefaultPane"))
        End Get
    End Property

    Public ReadOnly Property PaneBorderStyle() As Object
        Get
            Return (_paneItem.Value("PaneBorderStyle", "DefaultPaneBorder"))
        End Get
    End Property

    Public ReadOnly Property PaneSurroundStyle() As Object
        Get
            Return (_paneItem.Value("PaneSurroundStyle", "DefaultPaneSurround"))
        End Get
    End Property

    Private Sub OnPaneTypeFieldControlCreated(ByVal sender As Object, ByVal e As Cybetec.PortalFieldBase.ControlCreatedEventArgs) Handles m_paneTypeField.ControlCreated

    End Sub


    ''' <summary>
    ''' Sets the width style to the SuggestedWidth rather than the pane width
    ''' </summary>
    ''' <param name="cell"></param>
    ''' <remarks>This should be overridden by the TableLayout so it can reflect upon the surrounding
    ''' styles and adjust for edges</remarks>
    Public Sub AdjustPaneContainer(ByVal cell As System.Web.UI.HtmlControls.HtmlControl)
        Dim width As Unit
        Dim height As Unit
        GetPaneSizeWithExtras(width, height)
        If cell.Style.Item("Width") = "" And Not (width.IsEmpty) Then
            cell.Style.Item("Width") = width.ToString
        End If
        If cell.Style.Item("Height") = "" And Not (height.IsEmpty) Then
            cell.Style.Item("Height") = height.ToString
        End If
    End Sub

    ''' <summary>
    ''' Adds the edge sizes of the pane, border and surround styles to pixel based width / height values,
    ''' so that consistant width options can be guarenteed.
    ''' </summary>
    ''' <param name="width">Width of the pane, adjusted in place.</param>
    ''' <param name="height">Height of the pane, adjusted in place.</param>
    ''' <remarks>Ignores Rowspan parameters and Colspan parameters</remarks>
    Public Sub GetPaneSizeWithExtras(ByRef width As Unit, ByRef height As Unit)
        ' Replaces the sizes with the pane's own values for the custom, fixed and ellipsis modes.
        ' When either size is in pixels, it then adds the edge sizes of the pane, border and
        ' surround styles, using the site defaults for any style that does not resolve. Example:
        ' PaneWidth 200px with edge widths 2, 4 and 0 gives 206px.
        Dim portalSite As IPortalSite = PaneContext.Site
        If _paneItem Is Nothing Or portalSite Is Nothing Then
            Exit Sub
        End If

        Dim mode As String
        Dim exact As String
        mode = _paneItem.Value("WidthMode")
        Select Case mode
            Case "custom", "fixed", "ellipsis"
                ' The pane's own width replaces the width passed in.
                width = SafeCWebUnit(_paneItem.Value("PaneWidth", ""), Unit.Empty)
        End Select
        exact = _paneItem.Value("HeightMode")
        Select Case exact
            Case "custom", "fixed"
                height = SafeCWebUnit(_paneItem.Value("PaneHeight", ""), Unit.Empty)
        End Select
        ' Example: a width of 50% with no height returns at once, since no pixel value can take
        ' edges.
        If (width.IsEmpty OrElse width.Type <> UnitType.Pixel) AndAlso (height.IsEmpty OrElse height.Type <> UnitType.Pixel) Then
            Return
        End If
        Dim styles As PortalStyles = portalSite.Styles
        Dim paneStyleStr As String = PaneStyle
        Dim paneStyleRef As PortalStyles.PortalStyleReference = Nothing
        Dim paneBorderStr As String = PaneBorderStyle
        Dim paneBorderRef As PortalStyles.PortalStyleReference = Nothing
        Dim paneSurroundStr As String = PaneSurroundStyle
        Dim paneSurroundRef As PortalStyles.PortalStyleReference = Nothing
        Dim sizeContext As New PortalData.DataContext(PaneContext, _paneItem, Me)
        ' Themed styles are looked up only when the page is itself the portal site. Otherwise the
        ' edges are added only in admin mode, using the default styles.
        If TypeOf (Page) Is IPortalSite Then
            paneStyleRef = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Pane, _paneItem, sizeContext, "PaneStyle", False)
            paneBorderRef = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Border, _paneItem, sizeContext, "PaneBorderStyle", False)
            paneSurroundRef = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Surround, _paneItem, sizeContext, "PaneSurroundStyle", False)
        End If
        If ShowAdmin Or Not paneBorderRef Is Nothing Or Not paneStyleRef Is Nothing Or Not paneSurroundRef Is Nothing Then
            Dim paneClass As String = ""
            If paneStyleRef Is Nothing Then
                paneStyleRef = styles.DefaultStyle
            End If
            If paneBorderRef Is Nothing Then
                paneBorderRef = styles.DefaultBorderStyle
            End If
            If paneSurroundRef Is Nothing Then
                paneSurroundRef = styles.DefaultSurroundStyle
            End If

            Dim edgeWidth As Integer = paneStyleRef.Style.EdgeWidth + paneBorderRef.Style.EdgeWidth + paneSurroundRef.Style.EdgeWidth
            Dim edgeHeight As Integer = paneStyleRef.Style.EdgeHeight + paneBorderRef.Style.EdgeHeight + paneSurroundRef.Style.EdgeHeight
            ' Each size is adjusted only if it is in pixels, so a pixel width with a percentage
            ' height changes only the width.
            If edgeWidth <> 0 And width.Type = UnitType.Pixel Then
                width = Unit.Pixel(CInt(width.Value + edgeWidth))
            End If
            If edgeHeight <> 0 And height.Type = UnitType.Pixel Then
                height = Unit.Pixel(CInt(height.Value + edgeHeight))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads the item's control with a context naming this pane and gives it the pane's ShowMode.
    ''' In detail mode a notice takes its place when nothing loads or loading throws; in other modes
    ''' a failure leaves no sub-pane. A sub-pane that is a Control gets the ID s, so its client IDs
    ''' sit under the pane's.
    ''' </summary>
    Private Sub CreateSubPane()
        If Not Me.HideSubPanes Then
            Try
                ' Before the pane is on a page, the host page comes from the site, which is either
                ' a Page or a control on one.
                Dim hostPage As Page = Me.Page
                If hostPage Is Nothing Then
                    If TypeOf (Me.PaneContext.Site) Is Page Then
                        hostPage = CType(Me.PaneContext.Site, Page)
                    Else
                        hostPage = CType(Me.PaneContext.Site, Control).Page
                    End If
                End If
                _dataItem = Me.PaneContext.DataItem
                _subPane = _paneItem.LoadControl(New PortalData.DataContext(PaneContext, PaneContext.Item, PaneContext.DataItem, Me), hostPage, Nothing, _dataItem)

                If Not _subPane Is Nothing Then
                    If TypeOf _subPane Is ISubLayoutPane Then
                        DirectCast(_subPane, ISubLayoutPane).ShowMode = ShowMode
                    End If
                ElseIf ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL Then
                    _subPane = New Cybetec.PortalNoticeControl(New PortalNotice("Notice_PaneMissing", Nothing), PaneContext)
                End If
            Catch ex As Exception
                ' The notice shows the innermost exception rather than its wrappers.
                Do While Not ex.InnerException Is Nothing
                    ex = ex.InnerException
                Loop
                If ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL Then
                    _subPane = New Cybetec.PortalNoticeControl(New PortalNotice("Notice_PaneLoadFailure", Nothing, ex), PaneContext)
                End If
            End Try
            If Not _subPane Is Nothing AndAlso TypeOf _subPane Is Control Then
                ' Setting ID through an Object reference is a late-bound call, which Option Strict
                ' Off allows.
                _subPane.ID = "s"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Needs a context, an item and a site. It disposes of the current children, creates the
    ''' sub-pane, and places it inside a new conditional update panel when AJAX-updateable, or
    ''' directly under this pane otherwise. It then resolves the pane and border styles.
    ''' </summary>
    Private Sub BuildControls()
        If PaneContext Is Nothing Then Exit Sub
        If _paneItem Is Nothing Then Exit Sub
        If PaneContext.Site Is Nothing Then Exit Sub

        PortalHelper.DisposeOfControls(Me)
        m_updatePanel = Nothing

        CreateSubPane()

        If Not _subPane Is Nothing AndAlso TypeOf _subPane Is Control Then
            If AjaxUpdateable Then
                m_updatePanel = New PortalUpdatePanel
                ' With Conditional mode and ChildrenAsTriggers False, the panel refreshes only
                ' when Update is called on it, as PortalPane.Update does after a change.
                m_updatePanel.UpdateMode = UpdatePanelUpdateMode.Conditional
                ' Block renders the panel as a div and Inline as a span, matching whether the
                ' sub-pane is a block element.
                m_updatePanel.RenderMode = CType(IIf(IsBlockControl, UpdatePanelRenderMode.Block, UpdatePanelRenderMode.Inline), UpdatePanelRenderMode)
                m_updatePanel.ChildrenAsTriggers = False
                m_updatePanel.ID = "up"
                ' Added content goes into ContentTemplateContainer, because an UpdatePanel's own
                ' Controls collection does not accept additions.
                m_updatePanel.ContentTemplateContainer.Controls.Add(_subPane)
                Me.Controls.Add(m_updatePanel)
            Else
                If Not _subPane Is Nothing Then
                    Controls.Add(_subPane)
                End If
            End If
        End If
        DetermineStyles()

    End Sub


    ''' <summary>
    ''' Writes a td with the given class and colspan. With forceSizeWithImage, the cell holds a
    ''' spacer image from Images/spacer.gif so it keeps a size.
    ''' </summary>
    Private Sub WriteTrimCell(ByVal writer As HtmlTextWriter, ByVal styleclass As String, Optional ByVal colspan As Integer = 1, Optional ByVal forceSizeWithImage As Boolean = False)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, styleclass)
        If colspan <> 1 Then
            writer.AddAttribute(HtmlTextWriterAttribute.Colspan, colspan.ToString())
        End If
        writer.RenderBeginTag(HtmlTextWriterTag.Td)
        If forceSizeWithImage Then
            'added a spacer image designed to fill up the admin outline
            'useful for when colspans of different widths exist
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "spacer")
            writer.AddAttribute(HtmlTextWriterAttribute.Src, "Images/spacer.gif")
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.RenderEndTag()
        End If
        writer.RenderEndTag()
    End Sub
    Protected m_styleReference As PortalStyles.PortalStyleReference = Nothing
    Protected m_borderStyleReference As PortalStyles.PortalStyleReference = Nothing

    ''' <summary>
    ''' Resolves the themed pane and border styles into the two references RenderWithDecorations
    ''' reads. Either may be Nothing when no style resolves.
    ''' </summary>
    Protected Sub DetermineStyles()
        Dim styles As PortalStyles = PaneContext.Site.Styles
        If Not styles Is Nothing Then
            Me.m_styleReference = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Pane, _paneItem, Me.PaneContext, "PaneStyle", True)
            Me.m_borderStyleReference = styles.ThemedStyle(_paneItem, PortalStyleThemeComponent.Border, _paneItem, Me.PaneContext, "PaneBorderStyle", True)
        End If
    End Sub

    ''' <summary>
    ''' The element with ID ClientID plus "_move" starts a drag through plp_DragPane. When moves
    ''' post back, plp_notifyChange is passed as the callback.
    ''' </summary>
    Private Sub WriteMoveClientEvent(ByVal writer As HtmlTextWriter)
        Dim ctrlName As String = String.Format("{0}_move", ClientID)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ctrlName)
        If m_postbackOnMove Then
            writer.AddAttribute("onmousedown", "plp_DragPane('" & ctrlName & "','" & ClientID & "', plp_notifyChange );")
        Else
            writer.AddAttribute("onmousedown", "plp_DragPane('" & ctrlName & "','" & ClientID & "' );")
        End If
    End Sub

    ''' <summary>
    ''' Skips Nothing and empty values. An empty Unit gives an empty string from ToString, so an
    ''' unset width or height writes nothing, and IIf can pass Nothing to leave an attribute out.
    ''' </summary>
    Private Sub AddStyleAttribute(ByVal writer As HtmlTextWriter, ByVal name As String, ByVal value As Object)
        If Not value Is Nothing AndAlso value <> "" Then
            writer.AddStyleAttribute(name, CStr(value))
        End If
    End Sub

    Private Sub AddStyleAttribute(ByVal writer As HtmlTextWriter, ByVal key As HtmlTextWriterStyle, ByVal value As Object)
        If Not value Is Nothing AndAlso value <> "" Then
            writer.AddStyleAttribute(key, CStr(value))
        End If
    End Sub

    Protected m_toolbarControls As PortalToolbarControlCollection = Nothing

    ''' <summary>
    ''' Writes the pane in up to four nested layers. An optional hidden input carries the position,
    ''' and an optional margin div comes next. The border table holds the admin handle, heading and
    ''' foot rows and trim cells. The contents element carries the size, overflow, padding and
    ''' position styles around the sub-pane or its update panel. The border table appears in admin
    ''' mode, when a border style resolves, or when padding is set and not yet written.
    ''' </summary>
    Private Sub RenderWithDecorations(ByVal writer As HtmlTextWriter)

        If Me.PaneContext Is Nothing Then Exit Sub
        ' Styles are resolved again at render time, so style settings changed since BuildControls
        ' take effect.
        DetermineStyles()
        'Collects info about what to render before we do any rendering
        Dim styles As PortalStyles
        Dim paneBorderStyleRef As PortalStyles.PortalStyleReference
        Dim paneBorderClass As String
        Dim headingVisible As Boolean
        Dim topVisible As Boolean
        Dim bottomVisible As Boolean
        Dim haveHead As Boolean
        Dim haveFoot As Boolean
        Dim haveTop As Boolean
        Dim haveTitle As Boolean
        Dim suggestWidth As Unit
        Dim usingSuggestedWidth As Boolean
        Dim usingFixedHeight As Boolean
        Dim suggestHeight As Unit
        Dim paneClass As String
        Dim usingEllipsesWidth As Boolean
        Dim needLineBreaks As Boolean
        Dim needOverflow As Boolean
        Dim needContentsElement As Boolean
        Dim paneStyleRef As PortalStyles.PortalStyleReference
        Dim needsAbsolutePosition As Boolean
        Dim absoluteDone As Boolean
        Dim moveDone As Boolean
        Dim paneRect As Rectangle

        Dim portalSite As IPortalSite = PaneContext.Site
        If _paneItem Is Nothing Or portalSite Is Nothing Then
            Exit Sub
        End If

        ' A hidden pane still renders in admin mode, with "(Not Visible)" added to its handle
        ' title.
        Dim isVisible As Boolean = _paneItem.IsVisible(PaneContext, Nothing, Nothing)
        Dim showAdminMode As Boolean = ShowAdmin
        If Not isVisible AndAlso Not showAdminMode Then
            Exit Sub
        End If

        paneBorderStyleRef = Me.m_borderStyleReference
        Dim paneStyleRef2 As PortalStyles.PortalStyleReference = Me.m_styleReference
        paneBorderClass = CStr(PaneBorderStyle)
        paneClass = CStr(PaneStyle)

        ' Padding from the item's Padding settings. The border cell writes it, and the contents
        ' element writes it only while IsWritten is still False.
        Dim padding As New RectSizes(_paneItem, "Padding")
        Dim margin As RectSizes = Nothing ' let the layout add margins...

        suggestWidth = Unit.Empty
        suggestHeight = Unit.Empty
        Dim widthModeStr As String = _paneItem.Value("WidthMode")
        Dim heightModeStr As String = _paneItem.Value("HeightMode")

        'Width
        Select Case widthModeStr
            ' fullsize gives 100%, and normal or empty leaves the size unset. The custom modes
            ' evaluate PaneWidth as a script and convert it to a Unit, so a width can depend on
            ' the context.
            Case "fullsize"
                suggestWidth = Unit.Percentage(100)
            Case "normal", ""
            Case "custom", "fixed", "ellipsis"
                suggestWidth = SafeCWebUnit(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneWidth", ""), Me.PaneContext, Nothing, Nothing, Nothing), Unit.Empty)
        End Select

        'Height
        Select Case heightModeStr
            Case "fullsize"
                suggestHeight = Unit.Percentage(100)
            Case "normal", ""
            Case "custom", "fixed"
                suggestHeight = SafeCWebUnit(PortalScript.PortalScriptedValue.Eval(_paneItem.Value("PaneHeight", ""), Me.PaneContext, Nothing, Nothing, Nothing), Unit.Empty)
        End Select

        styles = portalSite.Styles
        Dim classSuffix As String = ""
        paneStyleRef = Nothing
        Dim useSuggestedWidth As Unit = suggestWidth
        Dim useSuggestedHeight As Unit = suggestHeight
        ' Read from the context's item. For a moveable pane the rectangle is evaluated here, which
        ' also sets m_moveableAllowed before it is tested below.
        needsAbsolutePosition = PaneContext.Item.ItemSettings.GetBooleanSetting("PaneMoveable", False)
        absoluteDone = False
        moveDone = False
        If needsAbsolutePosition Then
            paneRect = PaneRectangle
        End If

        ' The hidden input's name is the pane's UniqueID, so LoadPostData receives
        ' left,top,width,height on the next postback. Example: a pane at 120,40 with the default 1
        ' by 1 size writes 120,40,1,1.
        If Me.m_moveableAllowed Then
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, Me.UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, Me.ClientID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, String.Concat(paneRect.Left.ToString, ",", paneRect.Top.ToString, ",", paneRect.Width.ToString, ",", paneRect.Height.ToString))
            writer.AddAttribute(HtmlTextWriterAttribute.Style, "position:absolute;left:0px;top:0px;")
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
        End If

        If showAdminMode OrElse Not paneBorderStyleRef Is Nothing OrElse (padding.IsWritten = False AndAlso padding.IsEmpty = False) Then
            If paneBorderStyleRef Is Nothing Then
                paneBorderStyleRef = styles.DefaultBorderStyle
            End If
            ' A bordered pane with no width set takes 100%.
            If suggestWidth = Unit.Empty Then suggestWidth = Unit.Percentage(100)

            headingVisible = _paneItem.ItemSettings.GetBooleanSetting("HeadingVisible", False)
            topVisible = _paneItem.ItemSettings.GetBooleanSetting("TopVisible", True)
            bottomVisible = _paneItem.ItemSettings.GetBooleanSetting("BottomVisible", True)
            ' A head row needs the style to offer a head and TopVisible to be set. A title needs
            ' the head and HeadingVisible, and a foot needs the style's foot and BottomVisible.
            haveHead = paneBorderStyleRef.Style.HeadAvailable AndAlso topVisible
            haveTitle = paneBorderStyleRef.Style.HeadAvailable AndAlso headingVisible
            haveFoot = paneBorderStyleRef.Style.FootAvailable AndAlso bottomVisible
            haveTop = showAdminMode
            paneBorderClass = paneBorderStyleRef.CSSClass
            ' The body cell uses the pane style's class when one resolves, and the border class
            ' otherwise.
            If paneStyleRef2 Is Nothing Then
                paneClass = paneBorderClass
            Else
                paneClass = paneStyleRef2.CSSClass
            End If
            ' An absolutely placed pane gets no margin div.
            If Not needsAbsolutePosition Then
                margin = New RectSizes(_paneItem, "Margin")
                ' A margin is written as padding on a wrapping div. When the pane has a size, the
                ' div's size goes to 100% so the table fills it.
                If margin.IsEmpty = False Then

                    If suggestWidth.IsEmpty = False Then
                        AddStyleAttribute(writer, HtmlTextWriterStyle.Width, "100%")
                    End If
                    If suggestHeight.IsEmpty = False Then
                        AddStyleAttribute(writer, HtmlTextWriterStyle.Height, "100%")
                    End If
                    margin.AddStyleAttributes(writer, "padding")
                    writer.RenderBeginTag(HtmlTextWriterTag.Div)
                End If
                AddStyleAttribute(writer, HtmlTextWriterStyle.Width, suggestWidth.ToString)
                AddStyleAttribute(writer, HtmlTextWriterStyle.Height, suggestHeight.ToString)
                ' Detail mode leaves table-layout automatic. Other modes set it to fixed, so
                ' column widths follow the table's width rather than its contents.
                AddStyleAttribute(writer, "table-layout", IIf(ShowMode = ISubLayoutPane.ShowModeTypes.SHOW_DETAIL, Nothing, "fixed"))
            Else
                AddStyleAttribute(writer, HtmlTextWriterStyle.Width, suggestWidth.ToString)
                AddStyleAttribute(writer, HtmlTextWriterStyle.Height, suggestHeight.ToString)
                AddStyleAttribute(writer, HtmlTextWriterStyle.Position, "absolute")
                AddStyleAttribute(writer, HtmlTextWriterStyle.Left, paneRect.Left.ToString & "px")
                AddStyleAttribute(writer, HtmlTextWriterStyle.Top, paneRect.Top.ToString & "px")
                AddStyleAttribute(writer, HtmlTextWriterStyle.ZIndex, IIf(showAdminMode, "5001", "5000"))
                '5000 is a hint to reposition later using DHTML
                '5001 is because the handler will open up under the control you are clicking on
                AddStyleAttribute(writer, "table-layout", IIf(suggestWidth = Unit.Empty, Nothing, "fixed"))
                absoluteDone = True
            End If

            writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
            writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")

            If showAdminMode Then
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_handle")
            End If

            ' With trim cells the outer table becomes the admin handle frame, and the border table
            ' is nested in its second row.
            If haveTop AndAlso paneBorderStyleRef.Style.EdgeTrimCells Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_handle")
            Else
                writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & classSuffix)
            End If

            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            Dim titleStrBase As String = PaneTitle
            ' The heading shows the title evaluated as a script, while the admin handle shows the
            ' raw title.
            Dim titleStr As String = PortalScript.PortalScriptedValue.EvalToString(titleStrBase, Me.PaneContext, Nothing, Nothing, Nothing)
            If haveTop Then
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_handle_text")
                ' The toolbar is serialized into the plp_Select call made when the handle is
                ' clicked. haveTop means admin mode, so ToolbarControls is not Nothing here.
                Dim toolbarScript As String = ToolbarControls.SerializeToJScript()
                Dim command As String = String.Concat("plp_Select('", Me.ClientID, "_handle','", Me.UniqueID, "','", Me.ChildLayoutClientID, "','", Me.ThemeStyleFlavour, "','", toolbarScript, "' );")
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, String.Concat(command, " return false;"))
                AddStyleAttribute(writer, HtmlTextWriterStyle.Cursor, "pointer")
                writer.AddAttribute("ondblclick", "plp_RulerCommand( 'pane_admin', plp_editItem ); return false;")
                writer.AddAttribute(HtmlTextWriterAttribute.Title, "Click to Select, Double Click for Properties")
                ' The startup script selects the highlighted pane again after the page loads (or after an
                ' asynchronous postback, through the ScriptManager).
                If Me.ClientID & "_handle" = PaneContext.Site.InstanceCache.Item("HighlightedPane") Then
                    'setup the pane to highlight
                    ScriptManager.RegisterStartupScript(Me, Me.GetType, "PortalPaneHighlight", command, True)
                End If
                writer.RenderBeginTag(HtmlTextWriterTag.Td)
                writer.RenderBeginTag(HtmlTextWriterTag.Span)
                If Not isVisible Then
                    writer.Write(titleStrBase & " (Not Visible)")
                Else
                    writer.Write(titleStrBase)
                End If

                writer.RenderEndTag()
                writer.RenderEndTag()
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "admin_handle_buttons")
                writer.RenderBeginTag(HtmlTextWriterTag.Td)
                Dim button As Control
                ' BuildActionButtons added these buttons to Controls, but they are written here,
                ' inside the handle's button cell.
                For Each button In m_actionButtons
                    button.RenderControl(writer)
                Next
                writer.RenderEndTag()
                writer.RenderEndTag()
                If paneBorderStyleRef.Style.EdgeTrimCells Then
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                    writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.AddAttribute(HtmlTextWriterAttribute.Cellpadding, "0")
                    writer.AddAttribute(HtmlTextWriterAttribute.Cellspacing, "0")
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Width, "100%")
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & classSuffix)
                    writer.RenderBeginTag(HtmlTextWriterTag.Table)
                End If
            End If
            ' A top row is written for a title, or for a head bar when the style uses trim cells.
            If haveTitle OrElse (haveHead AndAlso paneBorderStyleRef.Style.EdgeTrimCells) Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & classSuffix)
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                ' Example: with a title the classes are the border class plus _head, _head_l and
                ' _head_r. A bar without a title uses _top in their place.
                Dim headOrBar As String = CStr(IIf(haveTitle, "_head", "_top"))

                If paneBorderStyleRef.Style.EdgeTrimCells Then
                    ' A title without a visible top uses the plain side classes, so no top-bar
                    ' corner shows beside the heading.
                    If haveTitle And Not topVisible Then
                        WriteTrimCell(writer, paneBorderClass & "_l" & classSuffix, 1, False)
                    Else
                        WriteTrimCell(writer, paneBorderClass & headOrBar & "_l" & classSuffix, 1, False)
                    End If
                End If

                If haveTitle Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
                    writer.AddAttribute("unselectable", "on")
                    writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & headOrBar & classSuffix)
                    ' Only the first drag handle written gets the ID and handler. moveDone stops
                    ' the contents element from adding a second one.
                    If m_moveableAllowed Then
                        WriteMoveClientEvent(writer)
                        moveDone = True
                        AddStyleAttribute(writer, HtmlTextWriterStyle.Cursor, "move")
                    End If
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.RenderBeginTag(HtmlTextWriterTag.Span)
                    writer.Write(titleStr)
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Else
                    writer.AddAttribute(HtmlTextWriterAttribute.Align, "right")
                    writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
                    writer.AddAttribute("unselectable", "on")
                    If m_moveableAllowed Then
                        AddStyleAttribute(writer, HtmlTextWriterStyle.Cursor, "move")
                        WriteMoveClientEvent(writer)
                        moveDone = True
                    End If
                    writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & headOrBar & classSuffix)
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.RenderEndTag()
                End If
                If paneBorderStyleRef.Style.EdgeTrimCells Then
                    If haveTitle And Not topVisible Then
                        WriteTrimCell(writer, paneBorderClass & "_r" & classSuffix, 1, False)
                    Else
                        WriteTrimCell(writer, paneBorderClass & headOrBar & "_r" & classSuffix, 1, False)
                    End If
                End If

                writer.RenderEndTag()
            End If

            writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & classSuffix)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)

            If paneBorderStyleRef.Style.EdgeTrimCells Then
                WriteTrimCell(writer, paneBorderClass & "_l" & classSuffix, 1, True)
            End If

            writer.AddAttribute(HtmlTextWriterAttribute.Class, paneClass)
            writer.AddAttribute(HtmlTextWriterAttribute.Valign, "top")
            writer.AddAttribute(HtmlTextWriterAttribute.Colspan, "2")

            padding.AddStyleAttributes(writer, "padding")
            writer.RenderBeginTag(HtmlTextWriterTag.Td)

            ' Inside the border cell the contents take no width of their own and fill the cell's
            ' height.
            useSuggestedWidth = Unit.Empty
            useSuggestedHeight = Unit.Percentage(100)
        Else
            'in this case, the handler is not participating
            'need to set up stuff as if the paintbody is rendered as one div level
            'renders with the paneclass of the body, before having rendered any
            'margin or handlers.
            If Not paneStyleRef2 Is Nothing Then
                ' Without a border table, the pane's style class moves to the contents element,
                ' which then has to be written.
                paneStyleRef = paneStyleRef2
            End If
        End If

        needOverflow = _paneItem.ItemSettings.GetBooleanSetting("Scrollable", False)
        needLineBreaks = _paneItem.ItemSettings.GetBooleanSetting("NoBreaks", False)
        ' fixed and ellipsis clip horizontally, and a fixed height clips vertically.
        usingSuggestedWidth = (widthModeStr = "fixed" Or widthModeStr = "ellipsis")
        usingEllipsesWidth = (widthModeStr = "ellipsis")
        usingFixedHeight = (heightModeStr = "fixed")

        ' A contents element is needed for clipping, scrolling, nowrap or a style class. It is
        ' also needed for an explicit size other than 100% height, and for a drag handle or
        ' absolute position the border table did not already place.
        needContentsElement = needOverflow OrElse _
           usingSuggestedWidth OrElse _
           usingFixedHeight OrElse _
           needLineBreaks OrElse _
           Not paneStyleRef Is Nothing OrElse _
           useSuggestedWidth <> Unit.Empty OrElse _
           (useSuggestedHeight <> Unit.Empty AndAlso useSuggestedHeight <> Unit.Percentage(100)) OrElse _
           (m_moveableAllowed AndAlso Not moveDone) OrElse _
           (needsAbsolutePosition AndAlso Not absoluteDone)

        Dim nameOfPaneContentsElement As String = Nothing
        If needContentsElement Then

            nameOfPaneContentsElement = "div" 'default, but turns to span there are no paddings or margins
            ' Example: with no scrolling, padding already written on the cell and an inline
            ' sub-pane, the element is a span. A block sub-pane or scrolling keeps a div.
            If needOverflow = False AndAlso Not _subPane Is Nothing Then
                If padding.IsWritten OrElse padding.IsEmpty Then
                    If IsBlockControl = False Then
                        nameOfPaneContentsElement = "span"
                    End If
                End If
            End If
            If Not paneStyleRef Is Nothing Then
                paneClass = paneStyleRef.CSSClass
                writer.AddAttribute(HtmlTextWriterAttribute.Class, paneClass)
            End If
            If usingSuggestedWidth Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.OverflowX, "hidden")
                ' A percentage becomes 100% of the parent, and other units are written as given.
                If useSuggestedWidth.Type = UnitType.Percentage Then
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Width, "100%")
                Else
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Width, useSuggestedWidth.ToString)
                End If
            Else
                AddStyleAttribute(writer, HtmlTextWriterStyle.Width, useSuggestedWidth.ToString)
            End If
            If usingFixedHeight Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.OverflowY, "hidden")
                If useSuggestedHeight.Type = UnitType.Percentage Then
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Height, "100%")
                Else
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Height, useSuggestedHeight.ToString)
                End If
            End If
            ' Scrolling sets its own height after any fixed-height one, and the relative position
            ' makes absolutely placed children scroll with the content.
            If needOverflow Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.OverflowY, "auto")
                AddStyleAttribute(writer, HtmlTextWriterStyle.OverflowX, Nothing)
                AddStyleAttribute(writer, HtmlTextWriterStyle.Position, "relative")
                If useSuggestedHeight.Type = UnitType.Percentage Then
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Height, "100%")
                Else
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Height, useSuggestedHeight.ToString)
                End If
            End If
            ' Without clipping or scrolling the height is written as it is, for example 100%
            ' inside a border cell.
            If usingFixedHeight = False And needOverflow = False Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.Height, useSuggestedHeight.ToString)
            End If
            If m_moveableAllowed AndAlso moveDone = False Then
                WriteMoveClientEvent(writer)
                moveDone = True
            End If
            ' Reached for a moveable pane that has no border table. It gets z-index 5000, as a
            ' bordered pane does outside admin mode.
            If needsAbsolutePosition AndAlso absoluteDone = False Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.Position, "absolute")
                AddStyleAttribute(writer, HtmlTextWriterStyle.Left, paneRect.Left.ToString & "px")
                AddStyleAttribute(writer, HtmlTextWriterStyle.Top, paneRect.Top.ToString & "px")
                If m_moveableAllowed Then
                    AddStyleAttribute(writer, HtmlTextWriterStyle.Cursor, "move")
                End If
                AddStyleAttribute(writer, HtmlTextWriterStyle.ZIndex, "5000")
            End If

            ' Padding goes here only if the border cell did not write it.
            If padding.IsWritten = False Then
                padding.AddStyleAttributes(writer, "padding")
            End If
            If needLineBreaks Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.WhiteSpace, "nowrap")
            End If
            If usingEllipsesWidth Then
                AddStyleAttribute(writer, HtmlTextWriterStyle.TextOverflow, "ellipsis")
            End If
            writer.RenderBeginTag(nameOfPaneContentsElement)
        End If
        ' When the pane has a size, width and height of 100% are queued for sub-panes that call
        ' AddChildRenderAttributes.
        If Not _subPane Is Nothing AndAlso TypeOf _subPane Is Control Then
            If suggestWidth <> Unit.Empty Then
                m_childRenderStyleAttributes.Add(New NameValue("width", Unit.Percentage(100)))
            End If
            If suggestHeight <> Unit.Empty Then
                m_childRenderStyleAttributes.Add(New NameValue("height", Unit.Percentage(100)))
            End If
            ' With an update panel, the panel is rendered so the sub-pane sits inside its wrapper
            ' element.
            If Not m_updatePanel Is Nothing Then
                m_updatePanel.RenderControl(writer)
            Else
                CType(_subPane, Control).RenderControl(writer)
            End If
        End If
        If needContentsElement Then
            writer.RenderEndTag()
        End If
        ' Closes the body cell and its row, the foot row if any, the border table, then the outer
        ' handle table and the margin div, in reverse order of opening.
        If showAdminMode OrElse Not paneBorderStyleRef Is Nothing Then
            writer.RenderEndTag()
            If paneBorderStyleRef.Style.EdgeTrimCells Then
                WriteTrimCell(writer, paneBorderClass & "_r" & classSuffix, 1, True)
            End If
            writer.RenderEndTag()

            ' The foot row is written only with trim cells: a left corner, a middle cell spanning
            ' two columns with a spacer, and a right corner.
            If haveFoot AndAlso paneBorderStyleRef.Style.EdgeTrimCells Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, paneBorderClass & "_foot" & classSuffix)
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                WriteTrimCell(writer, paneBorderClass & "_foot_l" & classSuffix, 1, False)
                WriteTrimCell(writer, paneBorderClass & "_foot" & classSuffix, 2, True)
                WriteTrimCell(writer, paneBorderClass & "_foot_r" & classSuffix, 1, False)
                writer.RenderEndTag()
            End If


            writer.RenderEndTag()

            'administrative handle bar
            If haveTop AndAlso paneBorderStyleRef.Style.EdgeTrimCells Then
                ' Closes the cell and row holding the nested border table, then the outer handle
                ' table.
                writer.RenderEndTag()
                writer.RenderEndTag()
                writer.RenderEndTag()
            End If
            If margin Is Nothing = False AndAlso margin.IsEmpty = False Then
                writer.RenderEndTag()
            End If
        End If
    End Sub

    Private m_childRenderAttributes As New Generic.List(Of NameValue)
    Private m_childRenderStyleAttributes As New Generic.List(Of NameValue)

    ''' <summary>
    ''' Adds the queued attributes and style attributes to the writer, so they attach to the next
    ''' tag the caller begins.
    ''' </summary>
    Public Sub AddChildRenderAttributes(ByVal writer As System.Web.UI.HtmlTextWriter)
        For Each atr As NameValue In m_childRenderAttributes
            writer.AddAttribute(atr.Name, atr.Value.ToString)
        Next
        For Each atr As NameValue In m_childRenderStyleAttributes
            writer.AddStyleAttribute(atr.Name, atr.Value.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing outside admin mode. In admin mode each read builds a new collection: the
    ''' pane admin command, controls named after the current theme type and flavour, then entries
    ''' from the sub-pane and the parent container.
    ''' </summary>
    Protected ReadOnly Property ToolbarControls() As PortalToolbarControlCollection
        Get
            If ShowAdmin Then
                m_toolbarControls = New PortalToolbarControlCollection
                m_toolbarControls.Add(New PortalToolbarControl("pane_admin", "", "", True, AddressOf AdminButton_Click, Nothing))
                Dim styles As PortalStyles = PortalStyles.GetGlobalStyles()
                m_toolbarControls.Add(New PortalToolbarControl(styles.ThemePaneType(Me.PaneContext.Item, Me.PaneContext), "theme_panetype", "", True, AddressOf Me.ThemeStyle_Change, Nothing))
                m_toolbarControls.Add(New PortalToolbarControl(styles.ThemePaneFlavour(Me.PaneContext.Item, Me.PaneContext), "theme_flavour", "", True, AddressOf Me.ThemeFlavour_Change, Nothing))

                If (Not _subPane Is Nothing) AndAlso TypeOf _subPane Is IPortalAdminableToolbarControl Then
                    CType(_subPane, IPortalAdminableToolbarControl).EnumerateToolbarControls(m_toolbarControls)
                End If
                If Not _parentPane Is Nothing AndAlso TypeOf _parentPane Is IPortalAdminableToolbarContainer Then
                    CType(_parentPane, IPortalAdminableToolbarContainer).EnumerateToolbarControlsForChild(m_toolbarControls, _paneItem)
                End If
                Return m_toolbarControls
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The command name carries the chosen theme type, passed in by RaisePostBackEvent.
    ''' </summary>
    Public Sub ThemeStyle_Change(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        If Me.PaneContext Is Nothing Then Exit Sub
        Me.PaneContext.Item.Value("PaneThemeType") = e.CommandName
        ' Saving and then raising Change rebuilds the pane with the new theme through
        ' PaneItem_Changed; the site then loads its page again, as after the settings dialog's Apply.
        Me.PaneContext.Item.Save()
        Me.PaneContext.Item.Change()
        ReloadSitePanes()
    End Sub

    ''' <summary>
    ''' Same steps as ThemeStyle_Change, for the flavour.
    ''' </summary>
    Public Sub ThemeFlavour_Change(ByVal sender As Object, ByVal e As PortalActionButtonClickEventArgs)
        If Me.PaneContext Is Nothing Then Exit Sub
        Me.PaneContext.Item.Value("PaneThemeFlavour") = e.CommandName
        Me.PaneContext.Item.Save()
        Me.PaneContext.Item.Change()
        ReloadSitePanes()
    End Sub

    ''' <summary>
    ''' Only a PortalSite page can reload its panes; on any other page, only the pane's own rebuild
    ''' shows the change.
    ''' </summary>
    Private Sub ReloadSitePanes()
        If TypeOf Page Is PortalSite Then
            CType(Page, PortalSite).LoadPanes()
        End If
    End Sub

    ''' <summary>
    ''' Opens the site's admin page for this pane's item.
    ''' </summary>
    Private Sub AdminButton_Click(ByVal sender As Object, ByVal e As Cybetec.PortalActionButtonClickEventArgs)
        Me.PaneContext.Site.ChangeAdminPage(Nothing, Me._paneItem)
    End Sub

    ''' <summary>
    ''' Controls created by BuildActionButtons, kept so the next build can first remove them from
    ''' Controls.
    ''' </summary>
    Protected m_actionButtons As New ArrayList

    ''' <summary>
    ''' Creates the children if needed, data-binds the sub-pane on the first request only, and
    ''' builds the action buttons. Any failure replaces the sub-pane with an error control showing
    ''' the HTML-encoded message.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        If _paneItem Is Nothing Then
            Exit Sub
        End If
        Try
            EnsureChildControls()

            ' LoadViewState clears FirstTime on postbacks that restore view state, so this bind
            ' runs only when the pane first appears.
            If FirstTime AndAlso Not Me.SubPane Is Nothing Then
                Me.SubPane.DataBind()
                Me.FirstTime = False
            End If

            BuildActionButtons()
        Catch ex As Exception
            Dim ctrl As Control = Nothing
            If Not _subPane Is Nothing AndAlso TypeOf _subPane Is Control Then
                ' The error control joins the sub-pane's parent, which is this pane or the update
                ' panel's container. With no sub-pane control it joins this pane.
                ctrl = CType(_subPane.Parent, Control)
            End If
            If ctrl Is Nothing Then ctrl = Me
            _subPane = New Cybetec.PortalErrorCtrl("Error Loading Pane<pre>" & HttpUtility.HtmlEncode(ex.Message) & "</pre>")
            ctrl.Controls.Add(_subPane)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the action buttons again, so they reflect changes made during postback events. In
    ''' admin mode it marks the site as needing admin support and sends the highlighted pane's ID in
    ''' plp_lastHighlight.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)

        If PaneContext Is Nothing Then Return
        If _paneItem Is Nothing Then Return
        Dim isVisible As Boolean = _paneItem.IsVisible(PaneContext, Nothing, Nothing)

        BuildActionButtons()

        If ShowAdmin Then
            PaneContext.Site.AdminRequired = True
            Me.Page.ClientScript.RegisterHiddenField("plp_lastHighlight", CStr(Me.PaneContext.Site.InstanceCache.Item("HighlightedPane")))
        End If
    End Sub

    Protected m_redirectRenderTo As HtmlTextWriter = Nothing

    ''' <summary>
    ''' Later renders write the pane to this writer instead of the one ASP.NET passes, while the
    ''' markup from _info still goes to the passed writer.
    ''' </summary>
    Public Sub RedirectRenderTo(ByVal writer As HtmlTextWriter)
        m_redirectRenderTo = writer
    End Sub

    ''' <summary>
    ''' For a pane directly under the Page, _info writes the opening table before the pane and the
    ''' closing markup after it. The Finally writes the closing part even when rendering throws.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Try
            If TypeOf Me.ParentPane Is Page Then
                _SWLicenseTest(writer)
            End If

            If m_redirectRenderTo IsNot Nothing Then
                RenderWithDecorations(m_redirectRenderTo)
            Else
                RenderWithDecorations(writer)
            End If
        Finally
            If TypeOf Me.ParentPane Is Page Then
                _SWLicenseAct(writer)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Gathers fields from the sub-pane and, in admin mode, from the sub-pane's admin list and the
    ''' parent container. It creates a control for each field and adds it both to m_actionButtons
    ''' and to Controls, so the control takes part in postbacks.
    ''' </summary>
    Private Sub BuildActionButtons()
        If _paneItem Is Nothing Then Exit Sub

        ' Removed and cleared so that buttons created in OnLoad are not listed twice.
        For Each oldButton As Control In m_actionButtons
            Controls.Remove(oldButton)
        Next
        m_actionButtons.Clear()

        ' One context is shared by every button; it names the pane item, the data item and the
        ' sub-pane.
        Dim buttonContext As New PortalData.DataContext(PaneContext, _paneItem, DataItem, _subPane)

        If TypeOf (Me._subPane) Is IPortalItemControlWithButtons Then
            For Each field As PortalFieldBase In CType(Me._subPane, IPortalItemControlWithButtons)(buttonContext)
                Dim item As Control = field.CreateControl(Page, True)
                m_actionButtons.Add(item)
                Controls.Add(item)
            Next
        End If
        If ShowAdmin Then
            If TypeOf (Me._subPane) Is IPortalAdminableControlWithButtons Then
                For Each field As PortalFieldBase In CType(Me._subPane, IPortalAdminableControlWithButtons)(buttonContext)
                    Dim item As Control = field.CreateControl(Page, True)
                    m_actionButtons.Add(item)
                    Controls.Add(item)
                Next
            End If
            If Not _parentPane Is Nothing And TypeOf _parentPane Is IPortalAdminableContainerWithSubButtons Then
                For Each field As PortalFieldBase In CType(Me._parentPane, IPortalAdminableContainerWithSubButtons)(_paneItem, buttonContext)
                    Dim item As Control = field.CreateControl(Page, True)
                    m_actionButtons.Add(item)
                    Controls.Add(item)
                Next
            End If
        End If

    End Sub

#Region "licenceinfotest"

    Private Sub _SWLicenseTest(ByVal writer As HtmlTextWriter)
        _info.Test(writer)
    End Sub

    Private Sub _SWLicenseAct(ByVal writer As HtmlTextWriter)
        _info.Act(writer)
    End Sub

#End Region

    ''' <summary>
    ''' One Info for the whole application domain, created when the type is initialized, so its
    ''' constructor reads the machine values only once.
    ''' </summary>
    Private Shared _info As New Info

    ''' <summary>
    ''' sitename is passed by reference, so Info.TestValidSite can replace it for requests from
    ''' other machines.
    ''' </summary>
    Public Shared Sub SetSite(ByRef sitename As String, ByVal site As PortalSite)
        _info.TestValidSite(sitename, site)
    End Sub

#Region "Strings"

    ''' <summary>
    ''' Setting and registry value names, each built once from a byte table when the type is
    ''' initialized. ActiveInfo uses them as item setting names, and Info uses them as registry
    ''' value names.
    ''' </summary>
    Protected Friend Shared ContractIDString As String = DecodeString.Decode(New Byte() {213, 249, 248, 226, 228, 247, 245, 226, 223, 210})
    Protected Friend Shared LicensedToString As String = DecodeString.Decode(New Byte() {218, 255, 245, 243, 248, 229, 243, 242, 194, 249})
    Protected Friend Shared ProductIDString As String = DecodeString.Decode(New Byte() {198, 228, 249, 242, 227, 245, 226, 223, 210})
    Protected Friend Shared VersionMajorString As String = DecodeString.Decode(New Byte() {192, 243, 228, 229, 255, 249, 248, 219, 247, 252, 249, 228})
    Protected Friend Shared VersionMinorString As String = DecodeString.Decode(New Byte() {192, 243, 228, 229, 255, 249, 248, 219, 255, 248, 249, 228})
    Protected Friend Shared RequestTicketString As String = DecodeString.Decode(New Byte() {196, 243, 231, 227, 243, 229, 226, 194, 255, 245, 253, 243, 226})
    Protected Friend Shared TicketExistsString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 211, 238, 255, 229, 226, 229})
    ''' <summary>
    ''' Built from the same byte table as the registry value that ClearTicket deletes.
    ''' </summary>
    Protected Friend Shared ActiveTicketString As String = DecodeString.Decode(New Byte() {215, 245, 226, 255, 224, 243, 194, 255, 245, 253, 243, 226})
    Protected Friend Shared NeedContractIDString As String = DecodeString.Decode(New Byte() {216, 243, 243, 242, 213, 249, 248, 226, 228, 247, 245, 226, 223, 210})
    Protected Friend Shared NeedLicensedToString As String = DecodeString.Decode(New Byte() {216, 243, 243, 242, 218, 255, 245, 243, 248, 229, 243, 242, 194, 249})
    Protected Friend Shared NeedActiveTicketString As String = DecodeString.Decode(New Byte() {216, 243, 243, 242, 215, 245, 226, 255, 224, 243, 194, 255, 245, 253, 243, 226})
    Protected Friend Shared TicketExpiredString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 211, 238, 230, 255, 228, 243, 242})
    Protected Friend Shared TicketExpiresString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 211, 238, 230, 255, 228, 243, 229})
    Protected Friend Shared TicketExpiresSoonString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 211, 238, 230, 255, 228, 243, 229, 197, 249, 249, 248})
    Protected Friend Shared TicketInvalidString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 223, 248, 224, 247, 250, 255, 242})
    Protected Friend Shared MachineChangedString As String = DecodeString.Decode(New Byte() {219, 247, 245, 254, 255, 248, 243, 213, 254, 247, 248, 241, 243, 242})
    Protected Friend Shared ExceedsLimitsString As String = DecodeString.Decode(New Byte() {211, 238, 245, 243, 243, 242, 229, 218, 255, 251, 255, 226, 229})
    Protected Friend Shared InvalidKeyString As String = DecodeString.Decode(New Byte() {223, 248, 224, 247, 250, 255, 242, 221, 243, 239})
    Protected Friend Shared StoreLinkString As String = DecodeString.Decode(New Byte() {197, 226, 249, 228, 243, 218, 255, 248, 253})
    Protected Friend Shared MessageString As String = DecodeString.Decode(New Byte() {219, 243, 229, 229, 247, 241, 243})
    Protected Friend Shared TypeString As String = DecodeString.Decode(New Byte() {194, 239, 230, 243})
    ''' <summary>
    ''' Name of the single item that ActiveInfo creates.
    ''' </summary>
    Protected Friend Shared TicketString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226})
    Protected Friend Shared TicketExpiresOnString As String = DecodeString.Decode(New Byte() {194, 255, 245, 253, 243, 226, 211, 238, 230, 255, 228, 243, 229, 217, 248})
    Protected Friend Shared ClearLicensedToString As String = DecodeString.Decode(New Byte() {213, 250, 243, 247, 228, 218, 255, 245, 243, 248, 229, 243, 242, 194, 249})
    Protected Friend Shared ClearContractIDString As String = DecodeString.Decode(New Byte() {213, 250, 243, 247, 228, 213, 249, 248, 226, 228, 247, 245, 226, 223, 210})
    Protected Friend Shared TrialString As String = DecodeString.Decode(New Byte() {194, 228, 255, 247, 250})
    Protected Friend Shared ActivateString As String = DecodeString.Decode(New Byte() {215, 245, 226, 255, 224, 247, 226, 243})
    Protected Friend Shared BuyNowString As String = DecodeString.Decode(New Byte() {212, 227, 239, 216, 249, 225})

#End Region

End Class
