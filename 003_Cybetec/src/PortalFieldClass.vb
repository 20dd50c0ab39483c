' Lets the user pick the class an item inherits from. DataBind rebuilds the list from the
' recommended classes: "Custom" with an empty value, then suggested classes under one separator
' and the others under a second, with the current class selected. Each change posts back, and
' Update writes the chosen name into the item and reconnects its inheritance. The separator
' entries are skipped.
Imports System.Web.UI
Public Class PortalFieldClass
    Inherits PortalFieldBase

    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor)
        MyBase.New(_item, _settingName, description)
    End Sub
    Public WithEvents ctrl As DHTMLControls.ComboBox
    Public Overrides Function CreateControl(ByVal p As System.Web.UI.Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
        If ctrl Is Nothing Then
            ctrl = New DHTMLControls.ComboBox
            ' Every change posts back and reaches OnChange through ServerChange.
            ctrl.AutoPostBack = True
            ctrl.ID = ControlID
            ctrl.Size = 0
            AddHandler ctrl.ServerChange, AddressOf OnChange
            ctrl.Enabled = Enabled
            ctrl.EnableViewState = Enabled
            ctrl.ToolTip = Hint
            If preventAsync Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)

            FieldClass = "field"
        End If
        Return ctrl
    End Function
    ''' <summary>
    ''' Example: classes at levels 2 and 0 give "Custom", "--Suggested------", the level 2 class,
    ''' "--Other----------", then the level 0 class. With no recommendations, neither separator
    ''' appears.
    ''' </summary>
    Public Overrides Sub DataBind()
        MyBase.DataBind()
        If ctrl IsNot Nothing Then
            ctrl.Items.Clear()
            ctrl.Items.Add(New Web.UI.WebControls.ListItem("Custom", ""))
            Dim classes As IList = PortalItemHelper.ChooseRecommendedClasses(Item)
            Dim added As Boolean = False
            Dim current As String = Item.InheritsFromName
            ctrl.Value = current
            If classes.Count > 0 Then
                ctrl.Items.Add(New Web.UI.WebControls.ListItem("--Suggested------", "sepSug"))
                For Each cls As PortalItemHelper.ClassRecommendation In classes
                    If cls.Level > 0 Then
                        Dim li As New Web.UI.WebControls.ListItem(cls.ClassItem.Title, cls.FullName)
                        ' added records that the current class is already selected, so the second
                        ' pass does not select it again.
                        If current = cls.FullName Then
                            li.Selected = True
                            added = True
                        End If
                        ctrl.Items.Add(li)


                    End If
                Next
                ctrl.Items.Add(New Web.UI.WebControls.ListItem("--Other----------", "sepOther"))
            End If
            For Each cls As PortalItemHelper.ClassRecommendation In classes
                If cls.Level <= 0 Then
                    Dim li As New Web.UI.WebControls.ListItem(cls.ClassItem.Title, cls.FullName)
                    If Not added AndAlso current = cls.FullName Then
                        li.Selected = True
                        added = True
                    End If
                    ctrl.Items.Add(li)
                End If
            Next
            ' A current class that is not among the recommendations is still shown and selected,
            ' inserted just after "Custom".
            If Item.InheritsFromName <> "" AndAlso Not added Then
                Dim li As New Web.UI.WebControls.ListItem(Item.InheritsFromName, Item.InheritsFromName)
                li.Selected = True
                ctrl.Items.Insert(1, li)
            End If
        End If
    End Sub

    Public Overrides Sub Update()
        ' Separator values are ignored, so choosing one leaves the item unchanged.
        If Enabled AndAlso ctrl IsNot Nothing AndAlso ctrl.Value <> "sepSug" AndAlso ctrl.Value <> "sepOther" Then
            Value = ctrl.Value
        End If
    End Sub
    ''' <summary>
    ''' Reads and writes the item directly; the list only mirrors the item.
    ''' </summary>
    Public Overrides Property Value() As Object
        Get
            Return Item.InheritsFromName
        End Get
        Set(ByVal value As Object)

            ' Choosing a class clears the item's pane class; an empty name leaves it as it is.
            If value <> "" Then Me.Item.ItemPaneClass = Nothing
            Item.InheritsFromName = value.ToString
            PortalItemHelper.ConnectInheritance(Item, Inheritance.ConnectParent) 'update inheritance and the classes used for inheritance
        End Set
    End Property


End Class
