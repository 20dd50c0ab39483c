''' <summary>
''' Thrown when a site cannot be shown at all; PortalSite catches it and shows the error page of
''' the site's domain instead.
''' </summary>
Public Class PortalFatalErrorException
    Inherits Exception

    Private m_fatalError As PortalSiteBase.FatalError
    Private m_siteName As String

    Public Sub New(ByVal err As PortalSiteBase.FatalError, ByVal siteName As String)
        MyBase.New(err.ToString() & ": " & siteName)
        m_fatalError = err
        m_siteName = siteName
    End Sub

    Public ReadOnly Property FatalError() As PortalSiteBase.FatalError
        Get
            Return m_fatalError
        End Get
    End Property

    Public ReadOnly Property SiteName() As String
        Get
            Return m_siteName
        End Get
    End Property

End Class
