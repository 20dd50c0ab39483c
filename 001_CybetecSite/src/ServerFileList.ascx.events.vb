Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class ServerFileList

#Region "Special file events"
    ' ServerFiles events
    Public Class FileEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Holds the value from GetResourceUrl when an event is raised, so it carries the file's
        ''' resource URL rather than a local disk path.
        ''' </summary>
        Public Path As String
    End Class

    Public Delegate Sub FileClickHandler(ByVal sender As Object, ByVal args As FileEventArgs)

    ''' <summary>
    ''' Raised on a SELECTDONE row command, and after an upload when the folder list is switched
    ''' off, each time with the file's resource URL.
    ''' </summary>
    Public Event FileClick As FileClickHandler
    Public Event FileUpload As FileClickHandler

#End Region

End Class
