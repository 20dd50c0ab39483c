' Wraps a SliderCtrl as a portal field whose value is bound to a named item setting. The
' constructor stores range and step limits, and CreateControl builds the slider once and copies
' the display options onto it. DataBind then loads the setting, pushes it and the limits to the
' control, and Update writes the control's value back. Value is cached in a field until the
' control exists, after which reads come from the control while the field is enabled.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.UI

Public Class PortalFieldSlider
  Inherits PortalFieldBase
  Public WithEvents ctrl As SliderCtrl
  ''' <summary>
  ''' Holds the value before the control exists, and is returned instead of the control's value
  ''' while the field is disabled.
  ''' </summary>
  Private m_value As Object
  Private m_stepValue As Object
  Private m_cssclass As String = "sl_std"
  Private m_showValueImages As Boolean = False
  Private m_showPrevNext As Boolean = True
  Private m_showfirstLast As Boolean = True
  Private m_imageBefore As String = Nothing
  Private m_imageAfter As String = Nothing
  Private m_imageCurrent As String = Nothing

  Public Sub New(ByVal _item As IPortalItem, ByVal _settingName As String, ByVal description As FieldDescriptor, Optional ByVal minValue As Object = 0, Optional ByVal maxValue As Object = 100, Optional ByVal stepValue As Object = 1)
    MyBase.New(_item, _settingName, description)
    ' A Nothing argument leaves the matching limit unset. Strings are converted via SafeCDouble
    ' with 1, 10 and 1 as second arguments for min, max and step, so "5" becomes a numeric limit.
    If minValue IsNot Nothing Then
      If TypeOf minValue Is String Then
        minValue = PortalHelper.SafeCDouble(minValue, 1)
      End If
      Me.MinValue = minValue
    End If
    If maxValue IsNot Nothing Then
      If TypeOf maxValue Is String Then
        maxValue = PortalHelper.SafeCDouble(maxValue, 10)
      End If
      Me.MaxValue = maxValue
    End If
    If stepValue IsNot Nothing Then
      If TypeOf stepValue Is String Then
        stepValue = PortalHelper.SafeCDouble(stepValue, 1)
      End If
      Me.StepValue = stepValue
    End If
  End Sub

  Public Overrides Function CreateControl(ByVal p As Page, ByVal preventAsync As Boolean) As System.Web.UI.Control
    ' The control is built only on the first call, and later calls return the same instance.
    ' Options changed after that are not copied again, except Value through its setter and the
    ' limits in DataBind.
    If ctrl Is Nothing Then
      ctrl = New SliderCtrl
      ctrl.Enabled = Me.Enabled
      ctrl.ID = ControlID
      ctrl.Value = m_value
      ctrl.CssClass = CssClass
      ctrl.Hint = Hint
      ctrl.ShowFirstLast = ShowFirstLast
      ctrl.ShowPrevNext = ShowPrevNext
      ctrl.ShowValueImages = ShowValueImages
      ctrl.ImageAfter = ImageAfter
      ctrl.ImageBefore = ImageBefore
      ctrl.ImageCurrent = ImageCurrent
      ctrl.ValueType = GetType(Double)
      If preventAsync Then
        ' Registering forces a full postback for this control. This requires a ScriptManager on
        ' the page, because GetCurrent returns Nothing without one.
        ScriptManager.GetCurrent(p).RegisterPostBackControl(ctrl)
      End If
      Me.FieldClass = "field_btn"
    End If
    Return ctrl
  End Function

  Public Overrides Sub DataBind()
    MyBase.DataBind()
    If ctrl IsNot Nothing Then
      If Item IsNot Nothing Then
        ' Seeded with the control's current value and passed to FindSetting, whose result is then
        ' assigned to Value, which also pushes it into the control.
        Dim settingValue As Object = ctrl.Value
        Item.ItemSettings.FindSetting(Me.SettingName, settingValue, True, Nothing) 'this is last resort because this is a new property, if a control is used to store it one day
        Value = settingValue
      End If
      ' The limits are pushed on every bind rather than at creation, so limits changed after
      ' CreateControl still reach the slider.
      ctrl.MaxValue = MaxValue
      ctrl.MinValue = MinValue
      ctrl.StepValue = StepValue
    End If
  End Sub

  Public Overrides Sub Update()
    ' Disabled fields skip UpdateTo, so their stored setting is not written from the control.
    If ctrl IsNot Nothing And Me.Enabled Then
      UpdateTo(ctrl, Value)
    End If
  End Sub

  Public Overrides Property Value() As Object
    Get
      If ctrl IsNot Nothing And Me.Enabled Then
        Return ctrl.Value
      End If
      Return m_value
    End Get
    Set(value As Object)
      m_value = value
      If ctrl IsNot Nothing Then
        ctrl.Value = value
      End If
    End Set
  End Property

  Public Property StepValue() As Object
    Get
      Return m_stepValue
    End Get
    Set(value As Object)
      m_stepValue = value
    End Set
  End Property
  Public Property CssClass() As String
    Get
      Return m_cssclass
    End Get
    Set(value As String)
      m_cssclass = value
    End Set
  End Property
  Public Property ShowValueImages() As Boolean
    Get
      Return m_showValueImages
    End Get
    Set(value As Boolean)
      m_showValueImages = value
    End Set
  End Property
  Public Property ShowPrevNext() As Boolean
    Get
      Return m_showPrevNext
    End Get
    Set(value As Boolean)
      m_showPrevNext = value
    End Set
  End Property
  Public Property ShowFirstLast() As Boolean
    Get
      Return m_showfirstLast
    End Get
    Set(value As Boolean)
      m_showfirstLast = value
    End Set
  End Property
  Public Property ImageBefore() As String
    Get
      Return m_imageBefore
    End Get
    Set(value As String)
      m_imageBefore = value
    End Set
  End Property
  Public Property ImageAfter() As String
    Get
      Return m_imageAfter
    End Get
    Set(value As String)
      m_imageAfter = value
    End Set
  End Property
  Public Property ImageCurrent() As String
    Get
      Return m_imageCurrent
    End Get
    Set(value As String)
      m_imageCurrent = value
    End Set
  End Property


  ''' <summary>
  ''' Forwards the slider's Change event to the base OnChange handler with the same sender and
  ''' arguments.
  ''' </summary>
  Protected Sub Slider_Change(ByVal sender As Object, ByVal args As Cybetec.SliderCtrl.SliderChangedEventArgs) Handles ctrl.Change
    OnChange(sender, args)
  End Sub


End Class
