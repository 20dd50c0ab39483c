' Login pane that checks a user name and password against portal users and reports the outcome.
' The click handler hashes the entered password with the hash expression configured on the pane
' item, then calls PortalUser.Login. On failure it stores an error message and runs the configured
' failed action. On success it runs the login action and reloads the page. The admin field list
' exposes both actions and the hash-expression setting, stored under "PasswordHash", which the
' click handler reads back.
Option Strict On

Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalLoginPane
    Inherits System.Web.UI.UserControl
    Implements IPortalItemControl, IPortalAdminableControl

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        ' Required by the Web Form Designer.
        '
        InitializeComponent()
    End Sub

    '<---- Manually Added Code ---->
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

#Region " IPortalItemControl Members "

    ''' <summary>
    ''' Each action contributes its own admin fields and is run after the matching login outcome.
    ''' </summary>
    Private m_loginAction As New PortalAction("Login", FieldGroups.ActionSuccessful)
    Private m_loginFailedAction As New PortalAction("LoginFailed", FieldGroups.ActionFailed)
    Public Overridable Property PaneContext() As PortalData.DataContext Implements IPortalItemControl.PaneContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As PortalData.DataContext)
            m_context = Value
        End Set
    End Property
    Private m_context As PortalData.DataContext

    Private Login As New FieldGroup("Login", 100)
    Private LoginGeneral As New FieldSubGroup(Login, "General", 100)
    Private LoginGeneralPasswordHash As New FieldDescriptor(LoginGeneral, "Password Hash Expression", 100)

#End Region

    ''' <summary>
    ''' Builds a fresh list on each call: the success-action fields, then the failure-action fields,
    ''' then the password-hash fields.
    ''' </summary>
    Public ReadOnly Property GetAdminFieldList(ByVal context As PortalData.DataContext) As System.Collections.ArrayList Implements IPortalAdminableControl.GetAdminFieldList
      Get
        Dim itemList As ArrayList = New ArrayList

        m_loginAction.GetAdminFieldList(itemList, context, Nothing)
        m_loginFailedAction.GetAdminFieldList(itemList, context, Nothing)

        PortalUser.AddHashPasswordFields(itemList, context, "PasswordHash", LoginGeneralPasswordHash)

        Return itemList
      End Get
    End Property

    Public Function AdminChanged() As Boolean Implements IPortalAdminableControl.AdminChanged
      Return False
    End Function

    ''' <summary>
    ''' Set only by a failed login during the current request. A new control instance starts with
    ''' Nothing, so the error shows just for that response.
    ''' </summary>
    Private m_additionalText As String = Nothing
    Public Overridable ReadOnly Property AdditionalText() As String
      Get
        If m_additionalText <> "" Then
          Return m_additionalText
        Else
          ' An empty identity name, or the name "guest" in any letter case, counts as not logged
          ' in.
          If HttpContext.Current.User.Identity.Name = "" Or HttpContext.Current.User.Identity.Name.ToLower() = "guest" Then
            Return "<br>You are not currently logged in."
          Else
            Return "<br>You are currently logged in."
          End If
        End If
      End Get
    End Property

    Private Sub LoginButtonLinkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoginButtonLinkButton.Click
      Dim context As PortalData.DataContext = Me.PaneContext
      ' The hash expression must be the one used when the stored hashes were made, otherwise no
      ' login can match. The expression text is passed as the second argument to Value.
      Dim pwhash As String = context.Item.Value("PasswordHash", "{=MD5String(Salt+Password)}")
      'hash the password that the user entered
      Dim shh As String = PortalUser.HashPassword(context, pwhash, PasswordTextBox.Text)
      If Not PortalUser.Login(context, UserNameTextBox.Text, shh, RememberCheckBox.Checked) Then
        m_additionalText = "<br><font color=red>Your login information is incorrect!</font>&nbsp;&nbsp;Please try again."
        m_loginFailedAction.PerformAction(context)
      Else
        m_loginAction.PerformAction(context)

        ' The page is reloaded only after the login action has run, so the action's effects happen
        ' before the new page state is shown.
        context.Site.ReloadPageNow()

      End If

    End Sub
  End Class
