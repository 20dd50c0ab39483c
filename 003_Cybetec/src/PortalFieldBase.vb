' Abstract base for an editable field bound to one setting (SettingName) of a data context. A
' subclass supplies CreateControl, Value and Update. CreateControlWithExtras assigns Context and
' opens a DockedControls container, so the subclass's CreateControl can dock extra controls
' through AddExtra; it then wraps the control with an optional icon, wizard button and error
' indicator. Validate checks the mandatory rule and a script expression and collects notices in
' m_errors, which the error indicator turns into a tooltip at PreRender. ReadValue and UpdateTo
' move values between the field and Context.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybetec.PortalHelper
Imports System.Text

Public MustInherit Class PortalFieldBase
    Implements IComparable
    Public FieldDescription As FieldDescriptor = Nothing
    Public SettingName As String
    Public Item As IPortalItem
    Private WithEvents m_wizard As PortalWizard
    Private WithEvents m_wizardButton As ImageButton
    Private WithEvents m_context As PortalData.DataContext
    ''' <summary>
    ''' Starts as Nothing and grows by one slot per AddError. Validate and the error indicator both
    ''' treat Nothing and an empty array as "no errors".
    ''' </summary>
    Protected m_errors() As PortalNotice = Nothing

    Private m_validateMandatory As Boolean = False
    Private m_validateExpression As String
    Private m_validationFailedNotice As PortalNotice
    Private m_width As Integer = 0
    Protected m_hint As String = Nothing
    Protected m_formatString As String

    Public Sub New(ByVal item As IPortalItem, ByVal settingname As String, ByVal description As FieldDescriptor)
        Me.Item = item
        Me.SettingName = settingname
        Me.FieldDescription = description

    End Sub

    Public Property Context() As PortalData.DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As PortalData.DataContext)
            m_context = value
        End Set
    End Property

    Public ReadOnly Property Title() As String
        Get
            If Me.FieldDescription IsNot Nothing Then
                Return Me.FieldDescription.Label
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Sub AddError(ByVal ex As Exception)
        AddError(New PortalNotice(Nothing, Nothing, ex))
    End Sub
    ''' <summary>
    ''' A Nothing notice is dropped silently. Otherwise the array is resized each time, so notices
    ''' keep the order in which they were added.
    ''' </summary>
    Public Sub AddError(ByVal notice As PortalNotice)
        If notice Is Nothing Then
            Return
        End If

        If m_errors Is Nothing Then
            m_errors = New PortalNotice() {notice}
        Else
            Array.Resize(m_errors, m_errors.Length + 1)
            m_errors(m_errors.Length - 1) = notice
        End If
    End Sub

    Private m_errorIndicator As Image = Nothing
    ''' <summary>
    ''' Runs only for enabled fields, which are the only ones that create the indicator. The
    ''' formatted notices are joined with a trailing space each into one tooltip. With no errors,
    ''' the image is hidden, which also lowers the visible count that DockedControls.Render uses to
    ''' choose its layout.
    ''' </summary>
    Private Sub ErrorIndicator_PreRender(ByVal sender As Object, ByVal args As EventArgs)
        m_errorIndicator.Visible = True

        If m_errors IsNot Nothing AndAlso m_errors.Length > 0 Then
            Dim buffer As New StringBuilder
            For Each notice As PortalNotice In m_errors
                buffer.Append(notice.Format(Me.Context))
                buffer.Append(" ")
            Next

            m_errorIndicator.ImageUrl = "Styles/Standard/Layout/Icons/warning.gif"
            m_errorIndicator.ToolTip = buffer.ToString()
        Else
            m_errorIndicator.Visible = False
            m_errorIndicator.ToolTip = Nothing
        End If
    End Sub

    Public Property ValidateMandatory() As Boolean
        Get
            Return Me.m_validateMandatory
        End Get
        Set(ByVal value As Boolean)
            Me.m_validateMandatory = value
        End Set
    End Property

    Public Property ValidateExpression() As String
        Get
            Return Me.m_validateExpression
        End Get
        Set(ByVal value As String)
            Me.m_validateExpression = value
        End Set
    End Property

    Public Property ValidationFailedNotice() As PortalNotice
        Get
            Return Me.m_validationFailedNotice
        End Get
        Set(ByVal value As PortalNotice)
            Me.m_validationFailedNotice = value
        End Set
    End Property

    ''' <summary>
    ''' Both Nothing and the empty string count as missing. Any other value, including 0 or False,
    ''' counts as present.
    ''' </summary>
    Public Overridable Function ValueExists() As Boolean
        Dim currentValue As Object = Me.Value

        If currentValue Is Nothing OrElse (TypeOf (currentValue) Is String AndAlso currentValue = "") Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Callback for the script evaluator: the name "value" (in any case) resolves to the field's
    ''' current Value. Any other name leaves found and value untouched.
    ''' </summary>
    Public Sub GetValueVariable(ByVal name As String, ByRef value As Object, ByRef found As Boolean)
        If String.Compare(name, "value", True) = 0 Then
            found = True
            value = Me.Value
        End If
    End Sub

    ''' <summary>
    ''' The result reflects every notice in m_errors, including ones added before this call, because
    ''' nothing in this class clears the array.
    ''' </summary>
    Public Overridable Function Validate() As Boolean
        Dim hasFailed As Boolean = False

        ' hasFailed is set only on the custom-notice path. It keeps the expression check below
        ' from adding the same custom notice a second time.
        If ValidateMandatory AndAlso Not ValueExists() Then
            If ValidationFailedNotice IsNot Nothing Then
                AddError(ValidationFailedNotice)
                hasFailed = True
            Else
                AddError(New PortalNotice("Notice_InvalidEmptyField", Nothing))
            End If

        End If

        If Me.ValidateExpression <> "" Then
            Dim result As Object
            Try
                ' The expression sees the field value through GetValueVariable. A result that
                ' SafeCBool cannot read as True, using False as the fallback, counts as a failure.
                result = PortalScript.PortalScriptedValue.Eval(Me.ValidateExpression, Me.Context, Nothing, Nothing, AddressOf GetValueVariable)
                If Not (PortalHelper.SafeCBool(result, False)) Then
                    If ValidationFailedNotice IsNot Nothing Then
                        If Not hasFailed Then
                            AddError(ValidationFailedNotice)
                            hasFailed = True
                        End If
                    Else
                        AddError(New PortalNotice("Notice_InvalidField", New NameValue("value", Me.Value)))
                    End If
                End If
            Catch ex As Exception
                AddError(New PortalNotice("Notice_EvaluateValidationFailed", New NameValue("value", Me.Value)))
            End Try
        End If

        Return Not (m_errors IsNot Nothing AndAlso m_errors.Length > 0)
    End Function

    Public Property Width() As Integer
        Get
            Return Me.m_width
        End Get
        Set(ByVal value As Integer)
            Me.m_width = value
        End Set
    End Property

    Public Property Hint() As String
        Get
            Return Me.m_hint
        End Get
        Set(ByVal value As String)
            Me.m_hint = value
        End Set
    End Property


    ''' <summary>
    ''' Derived from SettingName on every read, so it changes whenever SettingName changes.
    ''' </summary>
    Public ReadOnly Property ControlID() As String
        Get
            Return PortalHelper.EscapePrintable(Me.SettingName)
        End Get
    End Property

    ''' <summary>
    ''' An unset or empty format falls back to "{0}", which formats the value as-is.
    ''' </summary>
    Public Property FormatString() As String
        Get
            If m_formatString = "" Then
                Return "{0}"
            Else
                Return m_formatString
            End If
        End Get
        Set(ByVal value As String)
            m_formatString = value
        End Set
    End Property

    ''' <summary>
    ''' For example, FormatString "{0:N2}" with 3.5 gives "3.50". If formatting throws, the code
    ''' tries a plain String conversion, and if that also throws it returns "".
    ''' </summary>
    Public Function FormattedValue(ByVal value As Object) As String
        Try
            Return String.Format(Me.FormatString, value)
        Catch : End Try

        Try
            If value IsNot Nothing Then
                Return CType(value, String)
            End If
        Catch : End Try

        Return ""
    End Function

    Public Event Click(ByVal sender As Object, ByVal e As FieldClickEventArgs)
    Public Event ControlCreated(ByVal sender As Object, ByVal e As ControlCreatedEventArgs)
    Public Event Change(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub OnClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim args As New FieldClickEventArgs(Me)
        RaiseEvent Click(sender, args)
    End Sub

    Public Sub OnClickImage(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim args As New FieldClickEventArgs(Me)
        RaiseEvent Click(sender, args)
    End Sub

    Public Sub OnChange(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Change(Me, e)
    End Sub

    ''' <summary>
    ''' Orders fields by Title, the descriptor label. obj must be a PortalFieldBase, or DirectCast
    ''' throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Return Me.Title.CompareTo(DirectCast(obj, PortalFieldBase).Title)
    End Function


    ''' <summary>
    ''' Assigning the WithEvents field connects the wizard's Finish event to Wizard_Finish. The ID
    ''' comes from the item and the setting name.
    ''' </summary>
    Public Sub SetWizard(ByVal wizard As PortalWizard)
        m_wizard = wizard
        m_wizard.ID = PortalHelper.PaneID("fw", Me.Item, Me.SettingName)
    End Sub

    Protected Overridable Sub Wizard_Finish(ByVal sender As Object, ByVal args As EventArgs) Handles m_wizard.Finish
    End Sub

    ''' <summary>
    ''' Fires only after CreateControlWithExtras has created the button and assigned it to the
    ''' WithEvents field.
    ''' </summary>
    Private Sub OnWizard(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles m_wizardButton.Click
        m_wizard.WizardVisible = True
    End Sub

    ''' <summary>
    ''' Exists only while CreateControlWithExtras runs. Outside that window it is Nothing, and
    ''' AddExtra does nothing.
    ''' </summary>
    Private m_container As DockedControls = Nothing
    Protected Enum ExtraSides As Integer
        Left = 0
        Body = 1
        Right = 2
    End Enum
    Protected Overridable Sub AddExtra(ByVal ctrl As Control, ByVal size As Unit, ByVal side As ExtraSides)
        If Me.m_container IsNot Nothing Then
            Me.m_container.AddControl(ctrl, size, side)
        End If
    End Sub

    Private m_fieldClass As String = "field"

    Protected Overridable Property FieldClass() As String
        Get
            Return Me.m_fieldClass
        End Get
        Set(ByVal value As String)
            Me.m_fieldClass = value
        End Set
    End Property

    Private m_preferInline As Boolean = False

    Public Overridable Property PreferInline() As Boolean
        Get
            Return Me.m_preferInline
        End Get
        Set(ByVal value As Boolean)
            Me.m_preferInline = value
        End Set
    End Property

    Public MustOverride Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As Control

    ''' <summary>
    ''' Returns either the bare control from CreateControl or a DockedControls wrapper holding it
    ''' together with its extras.
    ''' </summary>
    Public Overridable Function CreateControlWithExtras(ByVal parentCtrl As Control, ByVal context As PortalData.DataContext, ByVal changehandler As ChangeEventHandler, ByVal preventAsync As Boolean) As Control
        Dim ctrl As Control = Nothing
        Dim icon As Image = Nothing
        Dim wizardtrigger As ImageButton = Nothing
        Me.Context = context

        ' Created before CreateControl runs, so the subclass can dock extras through AddExtra
        ' while building its control.
        m_container = New DockedControls

        ctrl = CreateControl(parentCtrl.Page, preventAsync)
        ' The wrapper is skipped only when PreferInline is set and CreateControl docked no extras.
        ' In that case the bare control is returned and no ControlCreated event is raised.
        If (Not PreferInline) OrElse (m_container.Controls.Count > 0) Then

            Dim classname As String = Me.FieldClass

            ' Width is applied only to enabled fields. A disabled field gets the "_ro" class
            ' suffix, so the default becomes "field_ro". Width 20 gives an overall width of
            ' "20ex".
            If Not Me.Enabled Then
                classname &= "_ro"
            ElseIf Me.Width > 0 Then
                m_container.OverallWidth = Me.Width.ToString & "ex"
            End If
            m_container.CssClass = classname
            ' For a control ID of "name", the wrapper becomes "wname" and the control becomes
            ' "cname" while ControlCreated runs. Afterwards the ID is reset to "c" inside the
            ' naming container.
            m_container.ID = "w" & ctrl.ID
            ctrl.ID = "c" & ctrl.ID

            RaiseEvent ControlCreated(Me, New ControlCreatedEventArgs(Me, ctrl))

            AddHandler Me.Change, changehandler

            If m_wizard IsNot Nothing Then
                ' A wizard that already has a parent is not added to the site popups again.
                If m_wizard.Parent Is Nothing Then
                    context.Site.AddPopup(m_wizard)
                End If
                m_wizardButton = New ImageButton
                m_wizardButton.ImageUrl = "Styles/Standard/Layout/Icons/wizard.gif"
                m_wizardButton.ID = "wbtn"
                m_wizardButton.EnableViewState = False
                m_wizardButton.ImageAlign = ImageAlign.AbsMiddle
                wizardtrigger = m_wizardButton
                m_wizardButton.CssClass = "wizard_button"

                AddExtra(wizardtrigger, Unit.Pixel(14), ExtraSides.Right)
            End If

            If Me.IconURL IsNot Nothing AndAlso Me.IconURL <> "" Then
                icon = New Image
                icon.EnableViewState = False
                icon.ImageUrl = Me.IconURL
                icon.ImageAlign = ImageAlign.AbsMiddle

                AddExtra(icon, Unit.Pixel(18), ExtraSides.Left)
            End If

            ' Only enabled fields get the error indicator. Whether it is visible is decided at
            ' PreRender, from the errors collected by then.
            If Me.Enabled Then
                m_errorIndicator = New Image
                m_errorIndicator.EnableViewState = False
                m_errorIndicator.ImageUrl = "Styles/Standard/Layout/Icons/warning.gif"

                AddExtra(m_errorIndicator, Unit.Pixel(16), ExtraSides.Right)
                AddHandler m_errorIndicator.PreRender, AddressOf ErrorIndicator_PreRender
            End If

            ' The body is docked last, but the left/body/right passes in Render put it between the
            ' left and right extras regardless of the order in which they were added.
            m_container.AddControl(ctrl, Unit.Percentage(100), ExtraSides.Body)
            ctrl.ID = "c"
            ctrl = m_container
            ' Cleared so that AddExtra calls made after this point have no effect.
            m_container = Nothing
        End If
        Return ctrl
    End Function
    Private m_iconUrl As String = Nothing
    Public Overridable Property IconURL() As String
        Get
            Return m_iconUrl
        End Get
        Set(ByVal value As String)
            m_iconUrl = value
        End Set
    End Property

    Private m_maxValue As Object = Nothing
    Public Overridable Property MaxValue() As Object
        Get
            Return m_maxValue
        End Get
        Set(ByVal value As Object)
            m_maxValue = value
        End Set
    End Property

    Private m_minValue As Object = Nothing
    Public Overridable Property MinValue() As Object
        Get
            Return m_minValue
        End Get
        Set(ByVal value As Object)
            m_minValue = value
        End Set
    End Property

    Private m_databound As Object = False

    Public Overridable Sub DataBind()
        m_databound = True
    End Sub

    Private m_keepDisabledDataFresh As Boolean = False
    Public Property KeepDisabledDataFresh As Boolean
        Get
            Return m_keepDisabledDataFresh
        End Get
        Set(value As Boolean)
            m_keepDisabledDataFresh = value
        End Set
    End Property

    ''' <summary>
    ''' True only when fresh data is requested for a disabled field and DataBind has not yet been
    ''' called.
    ''' </summary>
    Public Overridable Function NeedsLateDataBind() As Boolean
        Return If(
            (m_keepDisabledDataFresh AndAlso Not m_databound AndAlso Not Enabled),
            True,
            False
        )
    End Function

    ''' <summary>
    ''' Writes obj into the context under SettingName. The ctrl argument is not used. Nothing is
    ''' written when there is no context or the name is empty, and a failure from SetValue is
    ''' recorded as an error.
    ''' </summary>
    Public Sub UpdateTo(ByVal ctrl As Control, ByVal obj As Object)
        If Me.m_context IsNot Nothing Then
            Try
                If SettingName <> "" Then
                    Me.m_context.SetValue(SettingName, obj, False)
                End If
            Catch ex As Exception
                AddError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' result starts as the default and is passed to Eval. It is returned when Eval returns True;
    ''' otherwise the default itself is returned.
    ''' </summary>
    Public Function ReadValue(ByVal defaultvalue As Object) As Object
        Dim result As Object = defaultvalue
        If Me.m_context Is Nothing Then
            ' Without a context, the result is the empty string, not defaultvalue.
            Return ""
        Else
            If Me.m_context.Eval(Me.SettingName, result, Nothing, Nothing) Then
                Return result
            Else
                Return defaultvalue
            End If
        End If
    End Function

    Public MustOverride Sub Update()
    Public MustOverride Property Value() As Object

    Private _isEnabled As Boolean = True

    Public Overridable Property Enabled As Object
        Get
            Return _isEnabled
        End Get
        Set(value As Object)
            _isEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Carries the field plus copies of its SettingName and Item, taken when the event arguments
    ''' are built.
    ''' </summary>
    Public Class FieldEventArgs
        Inherits EventArgs
        Public SettingName As String
        Public Item As Cybetec.IPortalItem
        Public Field As PortalFieldBase
        Public Sub New()

        End Sub
        Public Sub New(ByVal _field As PortalFieldBase)
            Me.SettingName = _field.SettingName
            Me.Item = _field.Item
            Me.Field = _field
        End Sub
    End Class
    Public Class FieldClickEventArgs
        Inherits FieldEventArgs
        Public Sub New(ByVal _field As PortalFieldBase)
            MyBase.New(_field)
        End Sub
    End Class

    Public Class ControlCreatedEventArgs
        Inherits FieldEventArgs
        Public Ctrl As Control
        Public Sub New(ByVal _field As PortalFieldBase, ByVal _ctrl As Control)
            MyBase.New(_field)
            Me.Ctrl = _ctrl
        End Sub
    End Class

    Private Class UniquePlaceHolder
        Inherits WebControls.WebControl
        Implements INamingContainer
    End Class

    ''' <summary>
    ''' A container that lays out a field's control and its extras, remembering each one's size and
    ''' side for rendering.
    ''' </summary>
    Private Class DockedControls
        Inherits UniquePlaceHolder
        Private Class CtrlInfo
            Public ctrl As Control
            Public size As WebControls.Unit
            Public side As ExtraSides
            Public Sub New(ByVal ctrl As Control, ByVal size As WebControls.Unit, ByVal side As ExtraSides)
                Me.ctrl = ctrl
                Me.size = size
                Me.side = side
            End Sub
        End Class
        Private m_ctrls As New List(Of CtrlInfo)

        Public Sub AddControl(ByVal ctrl As Control, ByVal size As WebControls.Unit, ByVal side As ExtraSides)
            m_ctrls.Add(New CtrlInfo(ctrl, size, side))
            Me.Controls.Add(ctrl)
        End Sub

        Private m_overallWidth As String

        Public Property OverallWidth() As String
            Get
                Return m_overallWidth
            End Get
            Set(ByVal value As String)
                m_overallWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Children are counted by Visible at render time, after the error indicator's PreRender
        ''' has run.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            Dim ctrls As Integer = 0
            For Each ctrl As Control In Me.Controls
                If ctrl.Visible Then
                    ctrls = ctrls + 1
                End If
            Next

            ' With two or more visible children, a one-row table is written with cells in left,
            ' body, right order, each given its recorded size. For example, an icon, the control
            ' and a wizard button render as cells "l" (18px), "c" (100%) and "r" (14px).
            If ctrls > 1 Then
                If Me.OverallWidth <> "" Then
                    writer.Write("<table class=""" & Me.CssClass & """ style=""width:" & Me.OverallWidth & """ cellpadding=""0"" cellspacing=""0""><tr>")
                Else
                    writer.Write("<table class=""" & Me.CssClass & """ cellpadding=""0"" cellspacing=""0""><tr>")

                End If
                For Each ctrlinfo As CtrlInfo In m_ctrls
                    If ctrlinfo.side = ExtraSides.Left Then
                        Dim ctrl As Control = ctrlinfo.ctrl
                        If ctrl.Visible Then
                            writer.Write("<td class=""l"" style=""width:" & ctrlinfo.size.ToString & """>")
                            ctrl.RenderControl(writer)
                            writer.Write("</td>")
                        End If
                    End If
                Next
                For Each ctrlinfo As CtrlInfo In m_ctrls
                    If ctrlinfo.side = ExtraSides.Body Then
                        Dim ctrl As Control = ctrlinfo.ctrl
                        If ctrl.Visible Then
                            writer.Write("<td class=""c"" style=""width:" & ctrlinfo.size.ToString & """>")
                            ctrl.RenderControl(writer)
                            writer.Write("</td>")
                        End If
                    End If
                Next

                For Each ctrlinfo As CtrlInfo In m_ctrls
                    If ctrlinfo.side = ExtraSides.Right Then
                        Dim ctrl As Control = ctrlinfo.ctrl
                        If ctrl.Visible Then
                            writer.Write("<td class=""r"" style=""width:" & ctrlinfo.size.ToString & """>")
                            ctrl.RenderControl(writer)
                            writer.Write("</td>")
                        End If
                    End If
                Next

                writer.Write("</tr></table>")
            Else
                ' With at most one visible child, a single div holds all children in the order
                ' they were added.
                If Me.OverallWidth <> "" Then
                    writer.Write("<div class=""" & Me.CssClass & """ style=""width:" & Me.OverallWidth & """>")
                Else
                    writer.Write("<div class=""" & Me.CssClass & """>")
                End If
                For Each ctrl As Control In Me.Controls
                    ctrl.RenderControl(writer)
                Next
                writer.Write("</div>")
            End If
        End Sub

        ''' <summary>
        ''' True if at least one child is visible. An empty container gives False.
        ''' </summary>
        Public ReadOnly Property HasVisibleControls
            Get
                If Controls.Count > 0 Then
                    For Each ctrl As Control In Controls
                        If ctrl.Visible Then
                            Return True
                        End If
                    Next
                End If
                Return False
            End Get
        End Property
    End Class

End Class
