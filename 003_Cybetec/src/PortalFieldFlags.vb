' Edits a comma-separated set of names as a list of checkboxes, one per name taken from an enum or
' a string array. The Value setter both fills the list and ticks the entries named in the stored
' value. So it is DataBind, reading the setting and assigning it, that populates the empty list
' CreateControl builds. The Value getter joins the ticked entries back into one string, which
' Update passes to UpdateTo.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldFlags
    Inherits PortalFieldBase

    Public ctrl As CheckBoxList
    Public Clickable As Boolean = False
    Public ReportChange As Boolean = False
    Public EnumType As Type

    ''' <summary>
    ''' Names shown as list entries, in this order; they are also the only names the getter can
    ''' emit.
    ''' </summary>
    Public strings() As String

	Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal enumtype As Type, Optional ByVal _clickable As Boolean = False, Optional ByVal _reportchange As Boolean = False)
		MyBase.New(_item, _settingName, description)
		Me.Clickable = _clickable
		Me.ReportChange = _reportchange
		' Only the member names are kept, so the field stores names, not numeric values.
		Me.strings = System.Enum.GetNames(enumtype)
    End Sub
    Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, ByVal strings() As String, Optional ByVal _clickable As Boolean = False, Optional ByVal _reportchange As Boolean = False)
        MyBase.New(_item, _settingName, description)
        Me.Clickable = _clickable
        Me.ReportChange = _reportchange
        Me.strings = strings
    End Sub
    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
		If (ctrl Is Nothing) Then
			ctrl = New CheckBoxList
			ctrl.ID = ControlID
			ctrl.AutoPostBack = ReportChange
			ctrl.Enabled = MyBase.Enabled
			AddHandler CType(ctrl, CheckBoxList).SelectedIndexChanged, AddressOf OnChange

            If (preventAsync) Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
            ctrl.EnableViewState = Enabled
            ctrl.ToolTip = Hint
            Me.FieldClass = "field_notext"
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        ' An empty default leaves every entry unticked when the setting is missing.
        Me.Value = ReadValue("")
    End Sub


	Public Overrides Sub Update()
		UpdateTo(ctrl, Me.Value)
	End Sub

    Public Overrides Property Value() As Object
        Get

            Dim enumstring As String = ""
            ' A disabled or not yet created list reads as the empty string.
            If (Not ctrl Is Nothing) And (Enabled) Then

                Dim li As ListItem
                For Each li In ctrl.Items
                    If li.Selected Then
                        If enumstring <> "" Then
                            enumstring += ","
                        End If
                        ' With "Read" and "Delete" ticked, the getter builds "Read,Delete".
                        enumstring += li.Text
                    End If
                Next
            End If
            Return enumstring
        End Get
        Set(ByVal Value As Object)
            If ctrl Is Nothing Then Exit Property

            Dim s As String
            Dim v As String
            Dim vallist() As String = Value.Split(",")

            For Each s In strings

                Dim li As New ListItem(s)
                For Each v In vallist
                    ' Matching trims spaces and ignores case, so a stored "read, DELETE" ticks
                    ' Read and Delete; names in the value that are not in strings are dropped.
                    If String.Compare(v.Trim, s, True) = 0 Then
                        li.Selected = True
                    End If
                Next
                ctrl.Items.Add(li)

            Next
        End Set
    End Property
End Class
