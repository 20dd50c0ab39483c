''' <summary>
''' Describes one admin field: the subgroup it is listed under, its label and its place in the
''' subgroup. The shared helpers filter and sort lists of PortalFieldBase by their descriptors.
''' </summary>
Public Class FieldDescriptor
    Public Group As FieldSubGroup
    Public Label As String
    Public ExtraHTML As String
    Public Order As Integer
    ''' <summary>
    ''' Part of the setting name that the help topic leaves out, e.g. an action's name.
    ''' </summary>
    Public FieldNamePrefix As String = Nothing
    Public NoHelp As Boolean = False

    Public Sub New(ByVal subGroup As FieldSubGroup, ByVal label As String, ByVal order As Integer)
        Me.New(subGroup, label, Nothing, order)
    End Sub

    Public Sub New(ByVal subGroup As FieldSubGroup, ByVal label As String, ByVal extraHtml As String, ByVal order As Integer)
        Me.Group = subGroup
        Me.Label = label
        Me.ExtraHTML = extraHtml
        Me.Order = order
    End Sub

    ''' <summary>
    ''' Removes from the list every field whose group is not groupName. Nothing keeps every field.
    ''' </summary>
    Public Shared Sub FilterByGroup(ByVal list As IList, ByVal groupName As String)
        If groupName Is Nothing Then Return
        Dim i As Integer = 0
        While i < list.Count
            If CType(list(i), PortalFieldBase).FieldDescription.Group.ParentGroup.GroupName = groupName Then
                i += 1
            Else
                list.RemoveAt(i)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Sorts by group order, so the fields of each group form one run; fields keep their order
    ''' within a group.
    ''' </summary>
    Public Shared Sub SortByGroup(ByVal list As ArrayList)
        StableSort(list, False)
    End Sub

    ''' <summary>
    ''' Sorts by group, then subgroup, then the descriptor's order and label.
    ''' </summary>
    Public Shared Sub SortBySubGroupThenLabel(ByVal list As IList)
        StableSort(list, True)
    End Sub

    Private Shared Sub StableSort(ByVal list As IList, ByVal bySubGroup As Boolean)
        Dim fields(list.Count - 1) As PortalFieldBase
        Dim keys(list.Count - 1) As Integer
        list.CopyTo(fields, 0)
        For i As Integer = 0 To keys.Length - 1
            keys(i) = i
        Next
        Array.Sort(keys, New FieldComparer(fields, bySubGroup))
        For i As Integer = 0 To keys.Length - 1
            list(i) = fields(keys(i))
        Next
    End Sub

    ''' <summary>
    ''' Compares positions in the field array; equal fields keep their original order.
    ''' </summary>
    Private Class FieldComparer
        Implements IComparer

        Private m_fields() As PortalFieldBase
        Private m_bySubGroup As Boolean

        Public Sub New(ByVal fields() As PortalFieldBase, ByVal bySubGroup As Boolean)
            m_fields = fields
            m_bySubGroup = bySubGroup
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim a As FieldDescriptor = m_fields(CInt(x)).FieldDescription
            Dim b As FieldDescriptor = m_fields(CInt(y)).FieldDescription
            Dim result As Integer = a.Group.ParentGroup.Order.CompareTo(b.Group.ParentGroup.Order)
            If result = 0 Then result = String.Compare(a.Group.ParentGroup.GroupName, b.Group.ParentGroup.GroupName, StringComparison.Ordinal)
            If m_bySubGroup Then
                If result = 0 Then result = a.Group.Order.CompareTo(b.Group.Order)
                If result = 0 Then result = String.Compare(a.Group.GroupName, b.Group.GroupName, StringComparison.Ordinal)
                If result = 0 Then result = a.Order.CompareTo(b.Order)
                If result = 0 Then result = String.Compare(a.Label, b.Label, StringComparison.CurrentCultureIgnoreCase)
            End If
            If result = 0 Then result = CInt(x).CompareTo(CInt(y))
            Return result
        End Function
    End Class
End Class
