' HTTP module that keeps the application it is initialised with, which attaches its BeginRequest
' handler; that handler and Dispose are empty, so requests pass through unchanged.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web

Public Class PortalModule
    Implements IHttpModule

    Private WithEvents m_application As HttpApplication

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

    Public Sub Init(ByVal application As System.Web.HttpApplication) Implements IHttpModule.Init
        ' Assigning the WithEvents field is what connects OnBeginRequest to the application's
        ' BeginRequest event.
        m_application = application
    End Sub

    Public Sub OnBeginRequest(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_application.BeginRequest
    End Sub
End Class
