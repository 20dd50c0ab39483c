' Control that turns client-side navigation and action links into postbacks carrying site, page,
' path and name values. A top-level instance adds a child instance with ID "ASYNC" in OnLoad, and
' the child registers itself with the ScriptManager for async postbacks. The child emits the
' __Nav, __Navigate and __Action script, which fills the parent's hidden inputs and posts back
' through the child for a partial postback or through the parent for a full one. On postback, a
' non-empty method field leads through LoadPostData and RaisePostDataChangedEvent to OnNavigate,
' which reads the hidden fields and raises Navigate. The page needs a ScriptManager and a form
' named PageForm.
Imports System.Web.UI

Public Class PortalNavigateCtrl
    Inherits UserControl
    Implements IPostBackDataHandler

    ''' <summary>
    ''' True only for the child instance built by the parent-taking constructor.
    ''' </summary>
    Dim m_async As Boolean = False
    Dim m_parent As PortalNavigateCtrl = Nothing

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The child gets the fixed ID "ASYNC"; each parent adds one such child, so the ID does not
    ''' clash among its controls.
    ''' </summary>
    Public Sub New(ByVal parent As PortalNavigateCtrl)
        m_async = True   ' Asynchronous
        Me.ID = "ASYNC"
        m_parent = parent
    End Sub

    Public Event Navigate(ByVal sender As Object, ByVal ne As NavigateEventArgs)

    Public Function BuildUrl(ByVal context As PortalData.DataContext, ByVal sitename As String, ByVal path As String) As String
        ' async is True when sitename qualifies to a different site than the current one, and the
        ' script receives the inverse. For example, a same-site link passes "true" and posts
        ' through the async child, while another site passes "false" and posts through the parent
        ' as a full postback.
        Dim async As Boolean = (context.Site.SiteInfo.QualifiedName <> context.GetQualifiedSiteName(sitename))
        Return "javascript:__Navigate(" & IIf(async, "false", "true") & ",'" & ClientID & "','" & sitename & "','','" & path & "');"
    End Function

    ''' <summary>
    ''' Uses the same inverted flag: an action that prevents async links passes "false" and forces a
    ''' full postback. Site and page come from the session's "Site" and "Page" selectors.
    ''' </summary>
    Public Function BuildActionUrl(ByVal context As PortalData.DataContext, ByVal action As PortalAction, ByVal path As String)
        Dim async As Boolean = action.PreventAsyncLink(context)
        Return "javascript:__Action(" & IIf(async, "false", "true") & ",'" & ClientID & "','" & context.SessionContext.Selectors("Site").Value & "','" & context.SessionContext.Selectors("Page").Value & "','" & path & "','" & action.Name & "');"
    End Function

    ''' <summary>
    ''' Method holds the type set by the script ("Navigate" or "Action"); Name is the action name
    ''' and is empty for plain navigation.
    ''' </summary>
    Public Class NavigateEventArgs
        Public Method As String
        Public Site As String
        Public Page As String
        Public Path As String
        Public Name As String
    End Class

    ''' <summary>
    ''' A child forwards to its parent, so Navigate is raised only by a top-level instance, with
    ''' values read from its own hidden fields.
    ''' </summary>
    Protected Overloads Sub OnNavigate(ByVal ne As NavigateEventArgs)
        If m_parent IsNot Nothing Then
            m_parent.OnNavigate(ne)
        Else
            ne.Site = Request.Params(UniqueID & "_Site")
            ne.Page = Request.Params(UniqueID & "_Page")
            ne.Path = Request.Params(UniqueID & "_Path")
            ne.Name = Request.Params(UniqueID & "_Name")

            RaiseEvent Navigate(Me, ne)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when this control's hidden field is non-empty, which makes ASP.NET call
    ''' RaisePostDataChangedEvent; no value is stored here.
    ''' </summary>
    Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        Dim theval As String
        theval = postCollection.Item(postDataKey)
        Return (theval <> "")
    End Function

    Public Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
        Dim ne As New NavigateEventArgs

        ne.Method = Request.Params(UniqueID)
        OnNavigate(ne)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Ensures LoadPostData is called on each postback for this control.
        Page.RegisterRequiresPostBack(Me)

        ' The child is marked for async postbacks, which needs a ScriptManager on the page. A
        ' top-level instance adds its child here, and the child then catches up through its own
        ' OnLoad.
        If m_async Then
            ScriptManager.GetCurrent(Page).RegisterAsyncPostBackControl(Me)
        Else
            Controls.Add(New PortalNavigateCtrl(Me))
        End If
    End Sub

    ''' <summary>
    ''' Only the child registers the script, keyed by the control type and "Base", so it is emitted
    ''' once. It posts through either this child or its parent and clears the type field after
    ''' posting.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        If m_parent IsNot Nothing Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "Base", _
              "<script language=""javascript"">" & vbCrLf & _
              "<!--" & vbCrLf & _
              vbTab & "function __Nav( _async, _id, _site, _page, _path, _name, _type )" & vbTab & "{" & _
              vbTab & vbTab & "var theform;" & _
              vbTab & vbTab & "if (window.navigator.appName.toLowerCase().indexOf('netscape') > -1) {" & _
              vbTab & vbTab & vbTab & "theform = document.forms['PageForm'];" & _
              vbTab & vbTab & "} else {" & _
              vbTab & vbTab & vbTab & "theform = document.PageForm;" & _
              vbTab & vbTab & "}" & _
              vbTab & vbTab & "theform.elements[_id+'_Site'].value = _site;" & _
              vbTab & vbTab & "theform.elements[_id+'_Page'].value = _page;" & _
              vbTab & vbTab & "theform.elements[_id+'_Path'].value = _path;" & _
              vbTab & vbTab & "theform.elements[_id+'_Name'].value = _name;" & _
              vbTab & vbTab & "theform.elements[_id].value = _type;" & _
            "       if( _async )" & _
              vbTab & vbTab & "    " & Page.ClientScript.GetPostBackEventReference(Me, Nothing) & ";" & _
            "       else" & _
              vbTab & vbTab & "    " & Page.ClientScript.GetPostBackEventReference(m_parent, Nothing) & ";" & _
              vbTab & vbTab & "theform.elements[_id].value = '';" & _
              vbTab & "}" & vbCrLf & _
              vbTab & "function __Navigate( _async, _id, _site, _page, _path )" & _
              vbTab & "{" & _
              "       return __Nav( _async, _id, _site, _page, _path, '', 'Navigate' );" & _
              vbTab & "}" & _
              vbTab & "function __Action( _async, _id, _site, _page, _path, _name )" & _
              vbTab & "{" & _
              "       return __Nav( _async, _id, _site, _page, _path, _name, 'Action' );" & _
              vbTab & "}" & vbCrLf & _
              "// -->" & _
              "</" & "script>")

        End If
        MyBase.OnPreRender(e)
    End Sub

    ''' <summary>
    ''' A top-level instance writes five hidden inputs (its UniqueID alone and with "_Site",
    ''' "_Page", "_Path" and "_Name"), while the child writes only its own. The inputs come before
    ''' child controls in the output.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim sx As String
        Dim inputs() As String
        If m_parent Is Nothing Then
            inputs = New String() {"", "_Site", "_Page", "_Path", "_Name"}
        Else
            inputs = New String() {""}
        End If

        For Each sx In inputs
            writer.WriteBeginTag("input")
            writer.WriteAttribute("type", "hidden")
            writer.WriteAttribute("name", UniqueID & sx)
            writer.WriteAttribute("id", ClientID & sx)
            writer.Write(" />")
        Next

        MyBase.Render(writer)
    End Sub

End Class
