' Holds the single portal item that an add notification refers to; it does not derive from
' EventArgs.
Option Strict On
Option Explicit On

Imports System.Web.UI
Imports PortalData

Public Class PortalListItemAddEventArgs
    Public Item As IPortalItem
End Class
