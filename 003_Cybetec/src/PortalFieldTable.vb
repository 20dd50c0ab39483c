' Lays out the fields of one portal item as an HTML table with label, value and help columns, and
' writes their edits back. BuildFieldsTable filters and sorts FieldList and creates each field's
' control with OnChange as its change handler. It then data-binds each field so its control shows
' the stored value. OnChange writes every field back through Update, raises ItemUpdated and
' rebuilds the table, so the layout reflects the new values. Item, FieldList and PaneContext must
' be set before building; Clear drops the first two and empties the table.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldTable
    Inherits System.Web.UI.UserControl

	Private _item As IPortalItem
	Private _fieldList As ArrayList

    Public Property Item() As IPortalItem
        Get
            Return _item
        End Get
        Set(ByVal value As IPortalItem)
            _item = value
            If _item IsNot Nothing Then
                ' The control ID follows the item, so tables for different items get distinct IDs.
                ID = "i" & _item.ItemID
            End If
        End Set
    End Property

	Private _fieldTable As New HtmlControls.HtmlTable

    Private _holdvalue As Object

	Private m_context As PortalData.DataContext

    Public Overridable Property PaneContext() As PortalData.DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As PortalData.DataContext)
            m_context = value
        End Set
    End Property

	Public Property FieldList() As ArrayList
		Get
			Return _fieldList
		End Get
		Set(ByVal value As ArrayList)
			_fieldList = value
		End Set
	End Property

    Public Sub Update()
        Dim field As PortalFieldBase

        Dim fp As PortalFieldBase = Nothing

        If _fieldList IsNot Nothing Then
            For Each field In _fieldList
                ' The field with setting name Pane/Class is held back and written after all the
                ' others.
                If field.SettingName = "Pane/Class" Then
                    fp = field
                Else
                    field.Update()
                End If
            Next
        End If
        If fp IsNot Nothing Then
            fp.Update()
        End If
    End Sub

    Public Sub Clear()
        _fieldList = Nothing
        _item = Nothing
        _fieldTable.Rows.Clear()
    End Sub


    Private m_showSingleGroup As String

    Public Property ShowSingleGroup() As String
        Get
            Return m_showSingleGroup
        End Get
        Set(ByVal Value As String)
            m_showSingleGroup = Value
        End Set
    End Property


    Event ItemUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
    Sub OnChange(ByVal sender As Object, ByVal e As EventArgs)
        Update()
        RaiseEvent ItemUpdated(Me, e)
		BuildFieldsTable()
    End Sub

	Public Sub BuildFieldsTable(Optional ByVal separateRowForGroup As Boolean = True)

        Dim showGroup As String = ShowSingleGroup

        ' Uses PaneContext and its Item, so PaneContext must be set before building.
        Dim vcontext As PortalData.DataContext = New PortalData.DataContext(PaneContext, PaneContext.Item, Item, Me)
        EnableViewState = True
        _fieldTable.Style("table-layout") = "fixed"

        Controls.Add(_fieldTable)

        Dim enlist As Hashtable = New Hashtable()
		' Items that are not adminable get no rows.
		If Item.IsAdminable Then

        ' Sort fields by ... let's say... subgroup first, then label

        Dim sortedFields As ArrayList = New ArrayList()
        Dim fev As PortalFieldBase
        For Each fev In FieldList
            If Not (TypeOf (fev) Is PortalFieldActionButton) Then
                ' With ShowSingleGroup set, only fields whose group's parent group has that name
                ' are shown; Nothing shows all fields.
                If showGroup Is Nothing OrElse fev.FieldDescription.Group.ParentGroup.GroupName = showGroup Then
                    sortedFields.Add(fev)
                End If
            End If
        Next

        FieldDescriptor.SortBySubGroupThenLabel(sortedFields)
        ' Starts from a sentinel group name so the first field always opens a group heading.
        Dim cgrp As String = "_invalid_"
        Dim trGroup As HtmlTableCellNoViewstate = Nothing
        Dim rowsInGroup As Integer = 0

        _fieldTable.Rows.Clear()
        Dim rowIndex As Integer = 0

        ' loop through each field in the field list and append to the table

        For Each fev In sortedFields

            If TypeOf fev Is PortalFieldActionButton Then Continue For

            Dim firstRowNoLabel As Object = True

            Dim setting = fev.FieldDescription

            Dim row As New HtmlControls.HtmlTableRow()
            row.EnableViewState = False

            _fieldTable.Rows.Insert(rowIndex, row)
            rowIndex += 1

            Dim tdLabel As New HtmlTableCellNoViewstate
            Dim tdValue As New HtmlTableCellNoViewstate

            ' A heading is made each time the group name differs from the previous field's, so a
            ' group split by the sort order would get one heading per run.
            Dim sameGroup As Boolean = setting.Group.GroupName = cgrp

            ' this is the label column
            ' if necessary, create a label specifiying the group

            cgrp = setting.Group.GroupName

            Dim firstChildRow As Boolean = True

            If sameGroup Then

                rowsInGroup += 1

                If firstChildRow Then

                    If Not separateRowForGroup Then
                        ' Inline headings grow downward: in a group of three fields the heading
                        ' ends up spanning three rows.
                        trGroup.RowSpan = rowsInGroup
                    End If

                    trGroup.VAlign = "top"

                Else

                    trGroup.ColSpan = 3
                    row.Visible = False

                End If
            Else

                trGroup = New HtmlTableCellNoViewstate
                ' A separate heading takes rowspan 1 and colspan 3. An inline heading takes
                ' rowspan 1 and colspan 1, sharing its row with the first field.
                trGroup.RowSpan = 1
                ' A separate heading row spans all three columns; an inline heading takes one cell
                ' at the start of the field's row.
                trGroup.ColSpan = CInt(IIf(separateRowForGroup, 3, 1))
                trGroup.InnerHtml = cgrp
                trGroup.Attributes.Add("class", "admin_setting_group")
                row.Cells.Add(trGroup)
                rowsInGroup = 1

                If separateRowForGroup Then
                    ' create a preview row to add the labels to (the first row contians the group
                    ' and is excluded from step one below)
                    row = New HtmlControls.HtmlTableRow()
                    row.EnableViewState = False
                    ' The heading row is followed by a fresh row for the field itself.
                    _fieldTable.Rows.Insert(rowIndex, row)
                    rowIndex += 1
                End If

            End If

            firstRowNoLabel = firstChildRow

            ' set the properties of the label and add it to the row at hand

            tdLabel.InnerHtml = setting.Label + setting.ExtraHTML
            tdLabel.Attributes.Add("class", "admin_setting_title")

            ' this is the value column
            ' get the control and add it to a new cell which is added to the table

			vcontext.DataItem = fev.Item
			Dim ctl As Control = fev.CreateControlWithExtras(Me, vcontext, AddressOf OnChange, False)

            ' Controls without an ID get "f" so the duplicate check below can still number them.
            If ctl.ID Is Nothing Then ctl.ID = "f"

            If enlist.ContainsKey(ctl.ID) Then
                Dim i As Integer = CInt(enlist.Item(ctl.ID))
                enlist.Item(ctl.ID) = i + 1
                ' Repeated IDs get a counter: three controls with ID "f" end up as "f", "f2" and
                ' "f3".
                ctl.ID = ctl.ID & (i + 1).ToString()
            Else
                enlist.Item(ctl.ID) = 1
            End If

            ctl.EnableViewState = True
            tdValue.Controls.Add(ctl)
            tdValue.Attributes.Add("class", "admin_setting_value")

            Dim col0 = tdLabel
            Dim col1 = tdValue

            row.Cells.Add(tdLabel)
            row.Cells.Add(tdValue)

            ' this is the help cell
            Dim helpCell As New HtmlControls.HtmlTableCell

            If fev.SettingName <> "" AndAlso Not setting.NoHelp Then
                Dim helpid As String = fev.SettingName
                ' A name prefix from the descriptor is stripped for the help topic: prefix "P" and
                ' setting "PColor" give the topic "setting.Color".
                If setting.FieldNamePrefix IsNot Nothing AndAlso helpid.StartsWith(setting.FieldNamePrefix) Then helpid = fev.SettingName.Substring(setting.FieldNamePrefix.Length)
                helpCell.Controls.Add(New PortalHelpLink(PaneContext, "setting." & helpid, False))
            End If

            helpCell.Attributes.Add("class", "admin_setting_help")
            row.Cells.Add(helpCell)

            ' Binding after the control exists lets the field fill it with the stored value.
            fev.DataBind()
        Next

        Dim tdTemp As New HtmlTableCellNoViewstate
        Dim tdvTemp As New HtmlTableCellNoViewstate
        Dim tdhTemp As New HtmlTableCellNoViewstate
        Dim trTemp As New HtmlControls.HtmlTableRow

        tdvTemp.Attributes.Add("class", "admin_setting_value")
        tdTemp.Attributes.Add("class", "admin_setting_title")
        tdhTemp.Attributes.Add("class", "admin_setting_help")

        trTemp.Cells.Add(tdTemp)
        trTemp.Cells.Add(tdvTemp)
        trTemp.Cells.Add(tdhTemp)

        ' An empty row carrying the three column classes is placed first; with fixed table layout,
        ' the first row sets the column widths.
        _fieldTable.Rows.Insert(0, trTemp)

	End If


    End Sub
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
    End Sub

    Public Class ShowHideButton
        Inherits ImageButton

        Private _isShow As Boolean
        Public Property IsShow() As Boolean
            Get
                Return _isShow
            End Get
            Set(ByVal value As Boolean)
                _isShow = value
            End Set
        End Property
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            ' Shows a minus icon when IsShow is true and a plus icon otherwise, chosen just before
            ' rendering.
            ImageUrl = CStr(IIf(IsShow, "Icons\minus.gif", "Icons\plus.gif"))
            MyBase.OnPreRender(e)
        End Sub

    End Class

End Class
