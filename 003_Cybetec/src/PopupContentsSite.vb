' Collects popup controls and writes them after this control's own children. A popup whose
' DeferRender is true is not added as a child. Its PreRender handler records it instead, and
' Render later calls RenderNow on each recorded popup, so its markup comes at the end of this
' control's output.
Imports System.Web.UI

Public Class PopupContentsSite
    Inherits System.Web.UI.Control


    Protected Friend m_deferedPopups As New System.Collections.Generic.List(Of System.Web.UI.Control)

    Public Sub Popup_PreRender(ByVal sender As Object, ByVal args As System.EventArgs)
        m_deferedPopups.Add(sender)
    End Sub

    Public Sub AddPopup(ByVal ctrl As System.Web.UI.Control)
        If TypeOf ctrl Is IPortalDeferedRenderCtrl AndAlso CType(ctrl, IPortalDeferedRenderCtrl).DeferRender() Then
            AddHandler ctrl.PreRender, AddressOf Popup_PreRender
        Else
            ' Any existing child with the same ID is removed first, so adding a popup again
            ' replaces it rather than leaving two controls with one ID.
            Dim c As System.Web.UI.Control = Me.FindControl(ctrl.ID)
            If c IsNot Nothing Then
                Me.Controls.Remove(c)
            End If
            Me.Controls.Add(ctrl)
        End If
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        MyBase.Render(writer)

        Dim popup As System.Web.UI.Control
        For Each popup In m_deferedPopups
            CType(popup, IPortalDeferedRenderCtrl).RenderNow(writer)
        Next

    End Sub

End Class
