' Binds one choice of a setting to a radio button, so a setting with several choices is edited by
' several of these fields sharing one group. Each field holds its own ValueWhenChecked, and the
' fields of a setting and item are linked only through the group name given to their buttons. The
' nested button renders its input with that group name as the HTML name, so the browser allows one
' selection even across naming containers. On postback it reads the group's posted value to decide
' whether it is the selected one. DataBind checks the button whose value matches the stored
' setting, and Update writes only from the checked button.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class PortalFieldRadio
    Inherits PortalFieldBase

    Private Class GroupableRadioButton
        Inherits RadioButton

        ''' <summary>
        ''' Gives each button a value unique within the page, built from its UniqueID, so the posted
        ''' group value identifies exactly one button.
        ''' </summary>
        Private ReadOnly Property Value() As String
            Get

                ' next line stolen from .net framework (its a property of CheckBox/RadioButton)
                ' required to really make GroupName property to work

                Dim attr As String = Me.Attributes("value")
                If (attr Is Nothing) Then
                    attr = Me.UniqueID
                Else
                    attr = Me.UniqueID + "_" + attr
                End If
                Return attr
            End Get
        End Property

        Protected Overrides Sub Render(ByVal htw As HtmlTextWriter)
            ' With a caption, the input and its label are wrapped in one span, which is closed
            ' after the label below.
            If (Not (Me.Text Is Nothing)) Then
                If (Not Me.Enabled) Then
                    htw.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
                End If
                htw.RenderBeginTag(HtmlTextWriterTag.Span)
            End If
            htw.AddAttribute(HtmlTextWriterAttribute.Id, Me.ClientID)
            htw.AddAttribute(HtmlTextWriterAttribute.Type, "radio")
            ' The shared group name, not the control's own unique name, is what makes the browser
            ' treat these inputs as one group.
            htw.AddAttribute(HtmlTextWriterAttribute.Name, Me.GroupName)
            htw.AddAttribute(HtmlTextWriterAttribute.Value, Me.Value)
            If Me.Checked Then
                htw.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
            End If
            If Not Me.Enabled Then
                htw.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            End If
            Dim onclick As String = Me.Attributes("onclick")
            If (Me.AutoPostBack) Then
                If (onclick Is Nothing) Then
                    onclick = String.Empty
                End If
                ' Any existing onclick script runs first, then the postback call.
                onclick = (onclick + Me.Page.ClientScript.GetPostBackEventReference(CType(Me, Control), String.Empty))
                htw.AddAttribute(HtmlTextWriterAttribute.Onclick, onclick)
                htw.AddAttribute("language", "javascript") ' legacy
            ElseIf (Not onclick Is Nothing) Then
                htw.AddAttribute(HtmlTextWriterAttribute.Onclick, onclick)
            End If
            If (Me.AccessKey.Length > 0) Then
                htw.AddAttribute(HtmlTextWriterAttribute.Accesskey, Me.AccessKey)
            End If
            If (Not Me.TabIndex = 0) Then
                htw.AddAttribute(HtmlTextWriterAttribute.Tabindex, Me.TabIndex.ToString)
            End If
            htw.RenderBeginTag(HtmlTextWriterTag.Input)
            htw.RenderEndTag()

            If (Not Me.Text Is Nothing) Then
                htw.AddAttribute(HtmlTextWriterAttribute.For, Me.ClientID)
                htw.RenderBeginTag(HtmlTextWriterTag.Label)
                htw.Write(Me.Text)
                htw.RenderEndTag()
                htw.RenderEndTag()
            End If

        End Sub


        ''' <summary>
        ''' Reports the change as CheckedChanged, so the OnChange and OnClick handlers attached in
        ''' CreateControl run.
        ''' </summary>
        Protected Overrides Sub RaisePostDataChangedEvent()
            OnCheckedChanged(EventArgs.Empty)
        End Sub


        Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean
            Dim flag As Boolean = False
            ' Only the group's one posted value is present; a button matches when that value
            ' equals its own Value.
            Dim str As String = postCollection.Item(Me.GroupName)
            If ((Not str Is Nothing) AndAlso str = Me.Value) Then
                If Not Me.Checked Then
                    Me.Checked = True
                    ' True only when the button becomes checked, so just the newly selected button
                    ' raises a change; a button that loses the selection is unchecked silently.
                    flag = True
                End If
            ElseIf (Me.Checked) Then
                Me.Checked = False
            End If
            Return flag
        End Function

    End Class

    Public ctrl As RadioButton
	Public Clickable As Boolean = False
	Public ReportChange As Boolean = False
    Public ValueWhenChecked As Object = Nothing
	Public ValueID As String = Nothing
	Public Text As String = Nothing
	Public Sub New(ByVal item As IPortalItem, ByVal settingName As String, ByVal labelText As String, ByVal description As FieldDescriptor, ByVal valueID As String, ByVal valueWhenChecked As Object, Optional ByVal reportchange As Boolean = False)
		MyBase.New(item, settingName, description)
        Me.ReportChange = reportchange
        Me.ValueID = valueID
        Me.ValueWhenChecked = valueWhenChecked
		Me.Text = labelText
    End Sub

    Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control
		If (ctrl Is Nothing) Then
			ctrl = New GroupableRadioButton
            ' ValueID must differ between the fields of a group so their buttons get distinct IDs
            ' and values.
            ctrl.ID = ValueID
			' Built from the setting name and item ID: two fields for the same setting and item
			' share a group, while the same setting on another item gets its own group.
			ctrl.GroupName = PortalHelper.EscapePrintable(SettingName) & "i" & Item.ItemID
			ctrl.AutoPostBack = ReportChange
			AddHandler CType(ctrl, RadioButton).CheckedChanged, AddressOf OnChange
			If (Clickable) Then
				AddHandler CType(ctrl, RadioButton).CheckedChanged, AddressOf OnClick
			End If

            If (preventAsync) Then ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
			ctrl.Enabled = MyBase.Enabled
            ctrl.EnableViewState = MyBase.Enabled
            If Text IsNot Nothing Then ctrl.Text = Text
            ctrl.ToolTip = Hint
            Me.FieldClass = "field_notext"
        End If
        Return ctrl
    End Function

    Public Overrides Sub DataBind()
        MyBase.DataBind()
        Try
            ' The read is guarded; on failure the button keeps its state.
            Me.Value = ReadValue("")
        Catch
        End Try
    End Sub

    Public Overrides Sub Update()
        ' Unchecked buttons skip the write, so only the selected choice is stored.
        If ctrl Is Nothing OrElse Not ctrl.Checked Then Exit Sub

        UpdateTo(ctrl, ValueWhenChecked)
    End Sub

	Public Overrides Property Value() As Object
		Get

			If ctrl IsNot Nothing And Enabled Then
				Return IIf(ctrl.Checked, ValueWhenChecked, Nothing)
			Else
				Return Nothing
			End If

		End Get
		Set(ByVal Value As Object)
			If ctrl IsNot Nothing Then
				' With choices "A" and "B" and stored value "B", only the field whose
				' ValueWhenChecked is "B" ends up checked.
				ctrl.Checked = PortalHelper.SafeCompare(Value, ValueWhenChecked, False) = 0
			End If
		End Set
	End Property
End Class
