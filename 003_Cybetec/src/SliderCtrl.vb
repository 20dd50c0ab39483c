' Renders a server control that shows a row of selectable values between MinValue and MaxValue,
' with optional first, previous, next and last buttons, and turns a click on any of them into a
' postback. Render writes the outer div and the buttons, and hands the value row to RenderSlider.
' RenderSlider calls RenderValue for each item or group and RenderSeparator between groups. Each
' clickable element carries its target value as the postback argument. RaisePostBackEvent converts
' that string back, stores it in Value and raises Change with the old and new values. Value,
' MaxValue, MinValue and StepValue survive postbacks through view state; the other settings are
' not saved.
Imports System.Web.UI

Public Class SliderCtrl : Inherits Control : Implements IPostBackEventHandler


    ''' <summary>
    ''' Carries the value before and after a postback change; NewValue has already been passed
    ''' through the ValueType conversion when Change fires.
    ''' </summary>
    Public Class SliderChangedEventArgs : Inherits EventArgs
        Public OldValue As Object
        Public NewValue As Object
    End Class

    Private m_enabled As Boolean = True
    Private m_valueType As Type
    ''' <summary>
    ''' The defaults 1..15 with step 1 give 14 steps, so RenderSlider lists every value. The Integer
    ''' default also makes ValueType report Integer when no type is set.
    ''' </summary>
    Private m_value As Object = 1
    Private m_minvalue As Object = 1
    Private m_maxvalue As Object = 15
    Private m_stepvalue As Object = 1
    Private m_showValueImages As Boolean = False
    Private m_showRange As Boolean = False
    Private m_showPrevNext As Boolean = True
    Private m_showfirstLast As Boolean = True
    Private m_imageBefore As String = Nothing
    Private m_imageAfter As String = Nothing
    Private m_imageCurrent As String = Nothing
    Private m_cssclass As String = "sl_std"
    Protected m_hint As String = Nothing

    Protected Sub RaisePostBackEvent(ByVal argument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim e As New SliderChangedEventArgs
        e.OldValue = Value
        ' The argument is the string that RenderButton or RenderValue put into the postback
        ' reference. It is handed to PortalHelper.ConvertToTypedValue together with ValueType, so
        ' the stored value follows the slider's configured type, not String.
        Value = PortalHelper.ConvertToTypedValue(argument, Me.ValueType, Nothing)
        e.NewValue = Value

        Me.OnChange(e)
    End Sub

    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        ' Slot order must mirror SaveViewState: 0 base state, 1 Value, 2 MaxValue, 3 MinValue, 4
        ' StepValue. Changing the order in only one of the two methods would swap bounds after a
        ' postback.
        Dim myState As Object() = CType(viewstate, Object())
        MyBase.LoadViewState(myState(0))
        Value = myState(1)
        MaxValue = myState(2)
        MinValue = myState(3)
        StepValue = myState(4)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' Dim myState(4) gives five slots. Enabled, ValueType, the Show flags, the images,
        ' CssClass and Hint are not stored, so the page must set them again on every request.
        Dim myState(4) As Object
        myState(0) = MyBase.SaveViewState()
        myState(1) = Value
        myState(2) = MaxValue
        myState(3) = MinValue
        myState(4) = StepValue
        Return myState
    End Function

    Public Property Enabled() As Boolean
        Get
            Return m_enabled
        End Get

        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    Public Property ValueType() As Type
        Get
            ' Falls back to the runtime type of the current Value when no type was assigned. When
            ' both are Nothing, it returns Nothing.
            Return If(m_valueType Is Nothing AndAlso Value IsNot Nothing, Value.GetType, m_valueType)
        End Get
        Set(ByVal value As Type)
            m_valueType = value
        End Set
    End Property


    Public Property Value() As Object
        Get
            Return m_value
        End Get

        Set(ByVal Value As Object)
            m_value = Value
        End Set
    End Property

    Public Property MinValue() As Object
        Get
            Return m_minvalue
        End Get

        Set(ByVal Value As Object)
            m_minvalue = Value
        End Set
    End Property

    Public Property MaxValue() As Object
        Get
            Return m_maxvalue
        End Get

        Set(ByVal Value As Object)
            m_maxvalue = Value
        End Set
    End Property

    Public Property StepValue() As Object
        Get
            Return m_stepvalue
        End Get

        Set(ByVal value As Object)
            m_stepvalue = value
        End Set
    End Property

    Public Property ShowValueImages() As Boolean
        Get
            Return m_showValueImages
        End Get
        Set(ByVal value As Boolean)
            m_showValueImages = value
        End Set
    End Property

    Public Property ShowRange() As Boolean
        Get
            Return m_showRange
        End Get
        Set(ByVal value As Boolean)
            m_showRange = value
        End Set
    End Property


    Public Property ShowPrevNext() As Boolean
        Get
            Return m_showPrevNext
        End Get
        Set(ByVal value As Boolean)
            m_showPrevNext = value
        End Set
    End Property


    Public Property ShowFirstLast() As Boolean
        Get
            Return m_showfirstLast
        End Get
        Set(ByVal value As Boolean)
            m_showfirstLast = value
        End Set
    End Property


    Public Property ImageBefore() As String
        Get
            Return m_imageBefore
        End Get
        Set(ByVal value As String)
            m_imageBefore = value
        End Set
    End Property

    Public Property ImageAfter() As String
        Get
            Return m_imageAfter
        End Get
        Set(ByVal value As String)
            m_imageAfter = value
        End Set
    End Property


    Public Property ImageCurrent() As String
        Get
            Return m_imageCurrent
        End Get
        Set(ByVal value As String)
            m_imageCurrent = value
        End Set
    End Property

    Public Property CssClass() As String
        Get
            Return m_cssclass
        End Get
        Set(ByVal Value As String)
            m_cssclass = Value
        End Set
    End Property

    Public Property Hint() As String
        Get
            Return m_hint
        End Get
        Set(ByVal value As String)
            m_hint = value
        End Set
    End Property


    Public Event Change(ByVal sender As Object, ByVal args As SliderChangedEventArgs)

    ''' <summary>
    ''' Overridable hook; an override that does not call the base method stops Change from being
    ''' raised.
    ''' </summary>
    Public Overridable Sub OnChange(ByVal args As SliderChangedEventArgs)
        '' Raise the Change event.
        RaiseEvent Change(Me, args)
    End Sub


    Protected Overridable Sub RenderButton(ByVal writer As HtmlTextWriter, ByVal buttonid As String, Optional ByVal argument As Object = Nothing)
        ' AddAttribute queues attributes for the next RenderBeginTag, so sl_x lands on the outer A
        ' or SPAN and buttonid lands on the inner IMG.
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "sl_x")
        ' A Nothing argument marks a button with no target, such as the end caps or a first/prev
        ' button already at the minimum. Those buttons, and every button of a disabled slider,
        ' become inert spans.
        If Enabled AndAlso argument IsNot Nothing Then
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, argument.ToString))
            writer.RenderBeginTag(HtmlTextWriterTag.A)
        Else
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
        End If

        writer.AddAttribute(HtmlTextWriterAttribute.Class, buttonid)
        writer.AddAttribute(HtmlTextWriterAttribute.Src, "Images/spacer.gif")
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag()

        writer.RenderEndTag()
    End Sub


    Protected Overridable Sub RenderValue(ByVal writer As HtmlTextWriter, ByVal value As Object, ByVal value2 As Object)
        ' cmp places this item relative to the current Value: the code treats negative as before
        ' it, positive as after it and zero as the current item. Only non-current items of an
        ' enabled slider get links.
        Dim cmp = PortalHelper.SafeCompare(value, Me.Value, False)
        Dim enableLink As Boolean = Enabled AndAlso cmp <> 0
        If enableLink Then
            writer.WriteBeginTag("A")
            writer.WriteAttribute("class", IIf(ShowValueImages, IIf(cmp < 0, "sl_vbi", "sl_vai"), IIf(cmp < 0, "sl_vb", "sl_va")))

            ' In range mode the postback targets the middle of the group. For example, group
            ' 100..199 posts CInt(299 / 2) = CInt(149.5) = 150, because CInt rounds halves to
            ' even.
            If IsNumeric(value) And ShowRange Then
                writer.WriteAttribute("href", "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, CInt((value + value2) / 2).ToString))
            Else
                writer.WriteAttribute("href", "javascript:" + Page.ClientScript.GetPostBackEventReference(Me, value.ToString))
            End If
            writer.Write(">"c)

        ElseIf cmp = 0 Then
            '' currently selected!
            writer.WriteBeginTag("SPAN")
            writer.WriteAttribute("class", IIf(ShowValueImages, "sl_vci", "sl_vc"))
            writer.Write(">"c)
        Else
            '' Disabled not-current item
            writer.WriteBeginTag("SPAN")
            writer.WriteAttribute("class", IIf(ShowValueImages, "sl_vdi", "sl_vd"))
            writer.Write(">"c)
        End If

        ' With value images, the picture is chosen by the item's position. The current item falls
        ' back from ImageCurrent to ImageBefore and then to the spacer.
        If ShowValueImages Then
            writer.WriteBeginTag("IMG")
            If cmp < 0 Then
                If ImageBefore <> "" Then
                    writer.WriteAttribute("src", ImageBefore)
                    writer.WriteAttribute("class", "sl_bc")
                Else
                    writer.WriteAttribute("src", "Images/spacer.gif")
                    writer.WriteAttribute("class", "sl_b")
                End If
            ElseIf cmp > 0 Then
                If ImageAfter <> "" Then
                    writer.WriteAttribute("src", ImageAfter)
                    writer.WriteAttribute("class", "sl_ac")
                Else
                    writer.WriteAttribute("src", "Images/spacer.gif")
                    writer.WriteAttribute("class", "sl_a")
                End If
            ElseIf cmp = 0 Then
                If ImageCurrent <> "" Then
                    writer.WriteAttribute("src", ImageCurrent)
                    writer.WriteAttribute("class", "sl_cc")
                ElseIf ImageBefore <> "" Then
                    writer.WriteAttribute("src", ImageBefore)
                    writer.WriteAttribute("class", "sl_cc")
                Else
                    writer.WriteAttribute("src", "Images/spacer.gif")
                    writer.WriteAttribute("class", "sl_c")
                End If
            End If
            writer.Write(" />")
        ElseIf value < value2 Then
            writer.Write(value.ToString)
            If ShowRange Then
                writer.Write("-")
                writer.Write(value2.ToString)
            End If
        Else
            writer.Write(value.ToString)
        End If


        If enableLink Then
            writer.WriteEndTag("A")
        Else
            writer.WriteEndTag("SPAN")
        End If
    End Sub

    ''' <summary>
    ''' Text mode shows an ellipsis as the separator; image mode writes a spacer image for CSS to
    ''' style.
    ''' </summary>
    Protected Overridable Sub RenderSeparator(ByVal writer As HtmlTextWriter)
        writer.WriteBeginTag("SPAN")
        writer.WriteAttribute("class", "sl_sp")
        writer.Write(">"c)
        If Not ShowValueImages Then
            writer.Write("...")
        Else
            writer.WriteBeginTag("img")
            writer.WriteAttribute("src", "Images/spacer.gif")
            writer.Write(" />")
        End If
        writer.WriteEndTag("SPAN")
    End Sub


    Protected Overridable Sub RenderSlider(ByVal writer As HtmlTextWriter)
        ' Number of steps between the bounds, e.g. (15 - 1) / 1 = 14. Zero or fewer steps renders
        ' no value row at all.
        Dim valcount = PortalHelper.SafeCInt((Me.MaxValue - Me.MinValue) / Me.StepValue, 0)
        If valcount > 0 Then
            If valcount < 20 Then
                '' small slider: display all options
                Dim i
                For i = Me.MinValue To Me.MaxValue Step Me.StepValue
                    Me.RenderValue(writer, i, i)
                Next
            Else
                '' large slider: display large and small groups
                Dim gs = Me.StepValue : If gs = 0 Then gs = 1
                ' Groups span 10 and 100 steps; with StepValue 1 that means blocks of 10 and of
                ' 100 values.
                Dim smallStep = gs * 10
                Dim largeStep = gs * 100
                '' fill the startup values.
                Dim maxval = Me.MinValue + 1999 : If maxval > Me.MaxValue Then maxval = Me.MaxValue
                ' firstgroup is from current to current+1999 in steps of 10
                Dim i = Me.MinValue
                ' Walks forward from MinValue and, at each position, emits a 100-step group, a
                ' 10-step group or a single value. With Min 0, Max 5000, Step 1 and Value 250 the
                ' output is 0-99, 100-199, then 200-209 through 240-249, then 250 to 259 one by
                ' one, then 260-269 through 290-299, then 300-399 and so on up to 1900-1999.
                ' Separators open and close the 10-step band and surround the single values.
                While (i <= maxval)
                    '' determine bounds
                    Dim li = Math.Floor(i / largeStep) * largeStep
                    Dim ls = Math.Floor(i / smallStep) * smallStep
                    Dim bli = Math.Floor((i + largeStep) / largeStep) * largeStep
                    Dim bls = Math.Floor((i + smallStep) / smallStep) * smallStep

                    ' A 100-step block that ends at or before Value collapses into one item,
                    ' clipped to MinValue and maxval.
                    If bli <= Value Then
                        '' whole large block up to the current value, render as one group
                        Me.RenderValue(writer, PortalHelper.SafeMax(Me.MinValue, li), _
                                PortalHelper.SafeMin(maxval, bli - gs))
                        i = bli

                    ElseIf i > Value And i = li Then
                        ' Reached only on a 100-step boundary past Value, so everything from here
                        ' to maxval stays in 100-step groups.
                        Me.RenderValue(writer, i, Math.Min(maxval, bli - gs))
                        i = bli
                    ElseIf bls <= Value Or (i > Value And i = ls) Then
                        '' small block up to the current value, or beyond it, render group

                        If i = li Then
                            ' A separator opens the 10-step band when it starts on a 100-step
                            ' boundary. The check below closes the band when the next 10-step
                            ' block would begin a new 100-step block.
                            Me.RenderSeparator(writer)
                        End If

                        Me.RenderValue(writer, PortalHelper.SafeMax(Me.MinValue, ls), PortalHelper.SafeMin(maxval, bls - gs))
                        If (i + smallStep) = bli And i < maxval Then
                            Me.RenderSeparator(writer)
                        End If
                        i = bls

                    Else '' render current values, max 10 to preserve readability
                        ' Values inside the 10-step block that holds Value are listed singly, at
                        ' most 10 of them, with separators at the block edges.
                        If i = ls Then
                            Me.RenderSeparator(writer)
                        End If

                        Me.RenderValue(writer, i, i)

                        If (i + gs) = bls And i < maxval Then
                            Me.RenderSeparator(writer)
                        End If
                        i = i + gs
                    End If

                End While

                '' fill the renaming values
                If Me.MaxValue > maxval Then
                    ' Past the 2000-value window, only a separator and one item for maxval are
                    ' written; values between maxval and MaxValue are not listed.
                    Me.RenderSeparator(writer)
                    Me.RenderValue(writer, maxval, maxval)
                End If
            End If
        End If
    End Sub


    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        writer.WriteBeginTag("div")
        If Hint <> "" Then
            ' This WriteAttribute overload writes the value unencoded, so double quotes in Hint
            ' are replaced to keep them from ending the title attribute.
            writer.WriteAttribute("title", Replace(Hint, """", "&quot;"))
        End If
        writer.WriteAttribute("class", CssClass)
        writer.WriteAttribute("id", ClientID)
        writer.Write(">"c)


        ' At or beyond a bound, the matching first/prev or next/last buttons render disabled. With
        ' the defaults, Value 1 equals MinValue 1, so first and previous start out disabled.
        Dim firstValue As Boolean = PortalHelper.SafeCompare(Me.Value, Me.MinValue, False) <= 0
        Dim lastValue As Boolean = PortalHelper.SafeCompare(Me.Value, Me.MaxValue, False) >= 0
        ' sl_s and sl_e get no argument, so they are always inert caps around the button row.
        Me.RenderButton(writer, "sl_s", Nothing)

        If ShowFirstLast Then
            '' first page button.
            Me.RenderButton(writer, IIf(firstValue OrElse Not Enabled, "sl_fd", "sl_f"), IIf(firstValue, Nothing, Me.MinValue))
        End If

        ' IIf evaluates both branches, so Value - StepValue is computed even when firstValue is
        ' true; only the chosen result reaches RenderButton.
        If ShowPrevNext Then
            '' previous page button.
            Me.RenderButton(writer, IIf(firstValue OrElse Not Enabled, "sl_pd", "sl_p"), IIf(firstValue, Nothing, Me.Value - StepValue))
        End If

        '' slider display
        Me.RenderSlider(writer)

        If ShowPrevNext Then
            '' next page button.
            Me.RenderButton(writer, IIf(lastValue OrElse Not Enabled, "sl_nd", "sl_n"), IIf(lastValue, Nothing, Me.Value + StepValue))
        End If

        If ShowFirstLast Then
            '' last page button.
            Me.RenderButton(writer, IIf(lastValue OrElse Not Enabled, "sl_ld", "sl_l"), IIf(lastValue, Nothing, Me.MaxValue))
        End If

        Me.RenderButton(writer, "sl_e", Nothing)

        writer.WriteEndTag("div")
    End Sub


End Class
