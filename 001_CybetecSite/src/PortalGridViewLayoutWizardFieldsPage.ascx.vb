' Edits the ordered list of fields shown by a grid view pane. On the first load the available list
' is filled from the pane's data field list, and the selected list from fields read out of the
' pane body. Buttons copy, remove, reorder or add names in the selected list, and ViewState keeps
' the edits across postbacks. Apply turns the selected names into a comma-separated string of
' "name:type" entries and stores it in the pane item's "Fields" value.
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports PortalWizard

Public Class PortalGridViewLayoutWizardFieldsPage
    Inherits System.Web.UI.UserControl
    Implements IWizardPageUI

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ' Implement IWizardPageUI
    ' --------------------------------------------------
    Sub New()
        m_wizardPage.UIControl = Me
    End Sub

    Private WithEvents m_wizardPage As New WizardPage("List/Fields")

    Public ReadOnly Property WizardPage() As WizardPage Implements IWizardPageUI.WizardPage
        Get
            Return m_wizardPage
        End Get
    End Property

    ''' <summary>
    ''' Example: selected Id and Title, with "Id:Int32" in the typed list, gives
    ''' "Id:Int32,Title:String".
    ''' </summary>
    Public Sub Apply(ByVal sender As Object, ByVal args As WizardPage.ApplyEventArgs) Handles m_wizardPage.Apply
        Dim tmpString As New System.Text.StringBuilder

        Dim context = New PortalData.DataContext(PortalHelper.SiteContext(Me), m_wizardPage.PaneItem, m_wizardPage.UIControl)
        ' Entries of this list are matched below by the "name:" prefix, so they carry a type after
        ' the colon.
        Dim items As IList = PortalData.DataCollection.GetDataFieldList(m_wizardPage.PaneItem, context, True)

        For Each fieldItem As ListItem In lbxSelected.Items
            ' A comma goes before every entry except the first, so there is no trailing separator.
            If tmpString.Length > 0 Then
                tmpString.Append(",")
            End If

            ' Initialize field string with 'Default' type (String)
            Dim field As String
            Dim fieldstring As String = fieldItem.Text & ":String"

            ' Match the fieldstring against the database of 'Full' typed fieldnames
            For Each field In items
                ' The colon in the prefix keeps "Id" from matching "Identifier:…". The first match
                ' wins, and a name with no match keeps ":String".
                If field.StartsWith(fieldItem.Text & ":") Then
                    fieldstring = field
                    Exit For
                End If
            Next

            tmpString.Append(fieldstring)
        Next

        m_wizardPage.PaneItem.Value("Fields") = tmpString.ToString()
    End Sub

    Private Sub WizardPage_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.EnableViewState = True
        ' Binding happens only on the first request, so postbacks keep the list contents the user
        ' has edited.
        If Me.ViewState("firsttime") Is Nothing Then
            Dim selecteditems As New ArrayList

            ' Fill Available fields list
            Dim context = New PortalData.DataContext(PortalHelper.SiteContext(Me), m_wizardPage.PaneItem, m_wizardPage.UIControl)
            Dim items As IList = PortalData.DataCollection.GetDataFieldList(m_wizardPage.PaneItem, context, False)
            lbxAvailable.DataSource = items

            ' Put Selected fields in list
            PortalGridView.GetDataFieldListFromBody(selecteditems, m_wizardPage.PaneItem)
            lbxSelected.DataSource = selecteditems

            ' Bind
            Me.DataBind()
            ' DataBind on the whole control binds both list boxes to the sources set above.
            Me.ViewState("firsttime") = False
        End If
    End Sub

    Private Sub btnSelect_Click(ByVal sender As Object, _
        ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSelect.Click

        Dim listItem As ListItem
        For Each listItem In lbxAvailable.Items
            ' Only the text is copied, and the item stays in the available list, so selecting a
            ' name twice adds it twice.
            If listItem.Selected Then
                lbxSelected.Items.Add(listItem.Text)
            End If
        Next
    End Sub

    Private Sub btnUnselect_Click(ByVal sender As Object, _
        ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnUnselect.Click

        Dim listItem As ListItem

        Dim items As New ArrayList ' Temporary helper array
        ' The items are copied first because removing from lbxSelected.Items while looping over it
        ' would break the enumeration; removal then goes by text.
        items.AddRange(lbxSelected.Items)

        For Each listItem In items
            If listItem.Selected Then
                lbxSelected.Items.Remove(listItem.Text)
            End If
        Next
    End Sub

    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnUp.Click
        ' Each selected item whose upper neighbour is unselected swaps with that neighbour.
        ' Example: [A, B*, C*] becomes [B, A, C] at i=0, then [B, C, A] at i=1, so a selected
        ' block moves up together. A selected top item stays put.
        For i As Integer = 0 To (lbxSelected.Items.Count - 2)
            Dim selectedItem As ListItem = lbxSelected.Items(i + 1)
            If selectedItem.Selected AndAlso Not lbxSelected.Items(i).Selected Then
                Dim swapItem As ListItem = lbxSelected.Items(i)
                'SWAPS THE ITEMS
                lbxSelected.Items.RemoveAt(i)
                lbxSelected.Items.Insert(i + 1, swapItem)
            End If
        Next
    End Sub

    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDown.Click
        ' Mirrors btnUp, scanning from the bottom. The unselected item below a selected one is
        ' moved above it, so selected items move down one place and a selected bottom item stays
        ' put.
        For i As Integer = lbxSelected.Items.Count - 1 To 1 Step -1
            Dim selectedItem As ListItem = lbxSelected.Items(i - 1)
            If selectedItem.Selected AndAlso Not lbxSelected.Items(i).Selected Then
                Dim swapItem As ListItem = lbxSelected.Items(i)
                'SWAPS THE ITEMS
                lbxSelected.Items.RemoveAt(i)
                lbxSelected.Items.Insert(i - 1, swapItem)
            End If
        Next
    End Sub

    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnAdd.Click
        ' The typed text is added as is, with no check for blank or duplicate names; Apply gives
        ' it ":String" unless the typed field list has a match.
        lbxSelected.Items.Add(txtAddBox.Text)
    End Sub
End Class
