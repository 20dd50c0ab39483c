Imports System.Web
Imports System.Web.SessionState
Imports System.ComponentModel

Public Class [Global]
    Inherits System.Web.HttpApplication
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    '''Required by the component designer.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
    End Sub

#Region " System Generierter Code "


#End Region

    Public Sub Application_Start(sender As Object, e As EventArgs)
        ' Wird ausgelöst, wenn die erste Instanz der Webanwendung gestartet wird
    End Sub

    Public Shared ReadOnly Property Current() As [Global]
        Get
            ' Depends on HttpContext.Current, so it throws where no request is active, as in
            ' Session_End.
            Return CType(System.Web.HttpContext.Current.ApplicationInstance, [Global])
        End Get
    End Property

    Public Sub Session_Start(sender As Object, e As EventArgs)

        ' Wird ausgelöst, wenn die Sitzung gestartet wird


    End Sub

    Public Sub Application_BeginRequest(sender As Object, e As EventArgs)
        ' Wird am Beginn jeder Anforderung ausgelöst


    End Sub

    Public Sub Application_AuthenticateRequest(sender As Object, e As EventArgs)

        ' Wird bei einem Authentifizierungsversuch für die Anwendung ausgelöst

    End Sub

    Public Sub Application_Error(sender As Object, e As EventArgs)

        ' Wird ausgelöst, wenn ein Fehler auftritt

    End Sub

    ''' <summary>
    ''' Wird ausgelöst, wenn die Sitzung beendet wird
    ''' </summary>
    Public Sub Session_End(sender As Object, e As EventArgs)
        ' Session_End is raised only for in-process session state and runs without a current
        ' request, so the session is passed in directly instead of being reached through Current.
        PortalUser.SessionTimeout(Me.Session)
    End Sub

    Public Sub Application_End(sender As Object, e As EventArgs)
        ' Wird ausgelöst, wenn die Anwendung beendet wird

    End Sub

End Class
