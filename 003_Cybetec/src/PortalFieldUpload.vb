' A portal field that shows a file upload input and keeps the uploaded bytes in a temporary cache
' entry, created with a 30-minute TimeSpan. Across postbacks it carries only the cache key and the
' file name, in view state. CreateControl builds the nested input only while the field is enabled.
' On Load, that input copies any posted file into the cache. Update then writes the file name and
' size into the context under the configured setting keys and passes the cached bytes to UpdateTo.
Imports System.Resources
Imports System.Web
Imports System.Web.UI

Public Class PortalFieldUpload
    Inherits PortalFieldBase
#Region " Properties "

    ''' <summary>
    ''' Stays Nothing until CreateControl runs with the field enabled, which is why every member
    ''' below checks it before use.
    ''' </summary>
    Public WithEvents ctrl As HtmlInputFileWithPostback

    ''' <summary>
    ''' The settings key to gets/sets the stored filename from. Gets/Sets nothing if equals ""
    ''' </summary>
    Private m_settingNameFilename As String
    Public Property SettingNameFilename() As String
        Get
            Return m_settingNameFilename
        End Get
        Set(ByVal value As String)
            m_settingNameFilename = value
        End Set
    End Property

    ''' <summary>
    ''' The settings key to get/sets the stored filesize of to. Gets/set nothing if equals ""
    ''' </summary>
    Private m_settingNameSize As String
    Public Property SettingNameSize() As String
        Get
            Return m_settingNameSize
        End Get
        Set(ByVal value As String)
            m_settingNameSize = value
        End Set
    End Property

    ''' <remarks>Whether the linked image link follows on user click</remarks>
    Public Clickable As Boolean = False

    ''' <remarks>Does the client comunicate back an Action to the server when the value has changed?</remarks>
    Public ReportChange As Boolean = False

#End Region

#Region " Overrides "

    Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal description As FieldDescriptor, ByVal settingNameFilename As String, ByVal settingNameSize As String)
        MyBase.New(item, settingName, description)
        Me.SettingNameFilename = settingNameFilename
        Me.SettingNameSize = settingNameSize
    End Sub

    ''' <summary>
    ''' The input is built once and reused on later calls. While disabled, each call returns a fresh
    ''' empty literal and ctrl stays Nothing, so Value and ValueExists report no file.
    ''' </summary>
    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
        If ctrl Is Nothing Then

            If MyBase.Enabled Then
                ctrl = New HtmlInputFileWithPostback
                ctrl.ID = ControlID
                ctrl.EnableViewState = True
                ctrl.ToolTip = Me.Hint
                ctrl.Style("width") = "100%"
                ' This needs a ScriptManager on the page. Registering the input forces a full
                ' postback, so the file is sent with the form instead of through an asynchronous
                ' request.
                If preventAsync Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)

                Me.FieldClass = "field"
            Else
                Me.FieldClass = "field_notext"

                Return New LiteralControl("")
            End If
        End If

        Return ctrl
    End Function

    ''' <summary>
    ''' Only base binding happens here, because the bytes are read from the cache on demand through
    ''' Value rather than bound into the control.
    ''' </summary>
    Public Overrides Sub DataBind()
        MyBase.DataBind()

        Try
            'I see no reason to keep the value in the control itself. 
            'Rather, we'll just load the file from the filesystem on demand!
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub Update()
        If Not Context Is Nothing AndAlso Not ctrl Is Nothing Then
            Try
                ' An empty setting name skips that write. A conversion failure on either write is
                ' recorded through AddError and does not stop the call to UpdateTo below.
                If SettingNameFilename <> "" Then Context.SetValue(SettingNameFilename, ctrl.Filename, False)
                ' If no cache entry is found, Filesize yields 0, so a size of 0 is stored rather
                ' than nothing.
                If SettingNameSize <> "" Then Context.SetValue(SettingNameSize, ctrl.Filesize, False)
            Catch ex As Exception
                'Probably fail value type conversion
                AddError(ex)
            End Try
        End If

        ' This runs even when ctrl is Nothing or there is no context. In that case Value is
        ' Nothing.
        UpdateTo(ctrl, Value)
    End Sub

    ''' <summary>
    ''' Whether the server-side control actually has a client-posted value.
    ''' </summary>
    Public Overrides Function ValueExists() As Boolean
        ' The outer AndAlso stops ctrl.ValueExists from being reached when ctrl is Nothing. True
        ' only while the cache entry for the current CacheID can still be looked up.
        Return (Not ctrl Is Nothing And Me.Enabled) _
            AndAlso ctrl.ValueExists()
    End Function

#End Region

#Region " Custom properties "

    ''' <summary>
    ''' The setter discards its argument, so this field's value can come only from an upload held in
    ''' the cache.
    ''' </summary>
    Public Overrides Property Value() As Object
        Get
            If Not ctrl Is Nothing And Me.Enabled Then
                Return ctrl.Value

            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

#End Region

#Region " HTML Control for file input "

    ''' <summary>
    ''' Serves as a file input html control that 
    ''' preserves states.
    ''' </summary>
    Public Class HtmlInputFileWithPostback
        Inherits HtmlControls.HtmlInputFile

        Private m_cacheID As String
        Protected m_tooltip As String = Nothing


        'Handles file-uploaded

        Private Sub HtmlInputFileWithPostback_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

            'Recheck
            If MyBase.PostedFile IsNot Nothing AndAlso Not String.IsNullOrEmpty(MyBase.PostedFile.FileName) Then

                'Get the file contents
                Dim cache As New PortalHelper.CachedTempFile("Upload",
                                                            New TimeSpan(0, 30, 0),
                                                            MyBase.PostedFile.InputStream,
                                                            Nothing)

                ' In the page lifecycle, Load follows LoadViewState, so a new upload replaces the
                ' CacheID restored from the previous postback.
                Me.CacheID = cache.UniqueCacheID
                ' Strips any client-side folder, e.g. "C:\docs\a.pdf" becomes "a.pdf".
                Me.Filename = IO.Path.GetFileName(MyBase.PostedFile.FileName)
            End If
        End Sub


        ''' <summary>
        ''' Stores cacheID so that can transpass postbacks
        ''' </summary>
        Property CacheID() As String
            Get
                Return m_cacheID
            End Get
            Set(ByVal value As String)
                m_cacheID = value
            End Set
        End Property

        Property ToolTip() As String
            Get
                Return m_tooltip
            End Get
            Set(ByVal value As String)
                m_tooltip = value
            End Set
        End Property

#Region " Value transfers "

        ''' <summary>
        ''' Load cacheID and Filename
        ''' </summary>
        ''' <param name="savedState"></param>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            ' The array layout must match SaveViewState: slot 0 is the base state, slot 1 is
            ' CacheID and slot 2 is Filename.
            Dim states As Object() = savedState

            Me.CacheID = states(1)
            Me.Filename = states(2)

            ' The base state is restored from its own slot, so the base class never sees the extra
            ' entries.
            MyBase.LoadViewState(states(0))
        End Sub

        ''' <summary>
        ''' Save cacheID and Filename
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            ' Upper bound 2 gives three slots, indexes 0 to 2.
            Dim states(2) As Object

            states(0) = MyBase.SaveViewState
            states(1) = Me.CacheID
            states(2) = Me.Filename

            Return states
        End Function

        ''' <summary>
        ''' Bytevalue of file contents
        ''' </summary>
        Public Shadows Property Value() As Byte()
            Get
                ' The bytes are fetched from the cache on every read. The result is Nothing when
                ' the entry has expired or no CacheID has been set.
                Dim tmp As PortalHelper.CachedTempFile = PortalHelper.CachedTempFile.Lookup(Me.CacheID)
                If tmp IsNot Nothing Then
                    Return tmp.GetBytes()
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal value As Byte())
                ' The bytes are stored as a new cache entry and the key is switched to it.
                ' Filename is left unchanged.
                Dim cache As New PortalHelper.CachedTempFile("Upload",
                                                         New TimeSpan(0, 30, 0),
                                                         value,
                                                         Nothing)
                Me.CacheID = cache.UniqueCacheID
            End Set
        End Property

        Public ReadOnly Property ValueExists() As Boolean
            Get
                Dim tmp As PortalHelper.CachedTempFile = PortalHelper.CachedTempFile.Lookup(Me.CacheID)
                If tmp IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#Region " Filename "

        Private m_filename As String

        Public Property Filename() As String
            Get
                Return m_filename
            End Get
            Set(ByVal value As String)
                m_filename = value
            End Set
        End Property

#End Region

#Region " Filesize "
        Public ReadOnly Property Filesize() As Long
            Get
                Dim tmp As PortalHelper.CachedTempFile = PortalHelper.CachedTempFile.Lookup(Me.CacheID)
                If tmp IsNot Nothing Then
                    Return tmp.GetSize()
                Else
                    ' Nothing converts to 0 for a Long, so a missing entry reads as size 0.
                    Return Nothing
                End If
            End Get
        End Property
#End Region

        Protected Overrides Sub RenderBeginTag(ByVal writer As System.Web.UI.HtmlTextWriter)
            ' Nothing and "" compare equal in VB, so the title attribute is written only for a
            ' real tooltip.
            If Me.ToolTip <> "" Then
                writer.AddAttribute("title", Me.ToolTip)
            End If

            MyBase.RenderBeginTag(writer)
        End Sub
    End Class
#End Region

End Class
