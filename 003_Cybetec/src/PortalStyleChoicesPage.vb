''' <summary>
''' Writes a plain-text list of style choices for one level of theme selection. The request's
''' "level" picks which list, and its dot-separated "current" path supplies the theme and then the
''' pane type. OnPreRender and Render both fetch the global styles; when they are unavailable, the
''' response is made non-cacheable and a single placeholder is written.
''' </summary>
Public Class PortalStyleChoicesPage
	Inherits System.Web.UI.Page

	ReadOnly Property Level As String
		Get
			Return Request.Params("level")
		End Get
	End Property

	ReadOnly Property Current As String
		Get
			Return Request.Params("current")
		End Get
	End Property

	Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        Dim _styles As PortalStyles = PortalStyles.GetGlobalStyles()
        If _styles Is Nothing Then
            Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
        End If

        MyBase.OnPreRender(e)
	End Sub


	Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim _styles As PortalStyles = PortalStyles.GetGlobalStyles()
		If _styles Is Nothing Then
			writer.Write(New NameValue("<unavailable>", ""))
			Return
        End If

        Dim levelName As String = Me.Level
        Dim _current As String = Current

		' E.g. "blue.header.x" gives theme "blue" and pane type "header"; "theme_panetype" needs
		' two parts and "theme_flavour" three, otherwise nothing is added and ":" alone is
		' written.
		Dim levels() As String = _current.Split("."c)
		Dim values As New ArrayList

		Select Case levelName
			Case "theme"
				' The empty first entry offers an unset choice.
				values.Add("")
				For Each theme As PortalStyleTheme In _styles.Themes
					If theme.Private Then
						' skip
					Else
						values.Add(theme)
					End If
				Next

			Case "theme_panetype"
				If levels.Length > 1 Then
					Dim theme As PortalStyleTheme = _styles.Theme(levels(0))
					If theme IsNot Nothing Then
						values.Add("")
                        Dim currentType As String = ""
                        For Each map As PortalStyleTheme.StyleMapEntry In theme.StyleMap.SortedItems(theme)
                            ' A name is added only when it differs from the one just before it, so
                            ' equal names merge only if SortedItems puts them next to each other.
                            If map.Name <> currentType Then
                                values.Add(map.Name)
                                currentType = map.Name
                            End If
                        Next
					Else
                        values.Add(New NameValue("<missing theme>", ""))
                    End If
                End If

			Case "theme_flavour"
				If levels.Length > 2 Then
					Dim theme As PortalStyleTheme = _styles.Theme(levels(0))
					If theme IsNot Nothing Then
						Dim currentStyle As String = ""
                        For Each map As PortalStyleTheme.StyleMapEntry In theme.StyleMap.SortedItems(theme)
                            If map.Name = levels(1) Then
                                values.Add(PortalHelper.SafeCStr(map.Flavour))
                            End If
                        Next
					Else
						values.Add(New NameValue("<missing theme>", ""))
					End If
					' Also reached when the theme exists but no entry has the requested pane type.
					If values.Count = 0 Then values.Add(New NameValue("<missing style>", ""))
				End If
        End Select

        If values.Count = 0 Then
            writer.Write(":")
        Else
            Dim first As Boolean = True

            ' Entries are joined by "|", and an IValueable entry gets "value:" written before its
            ' name.
            For Each value As Object In values
                If Not first Then
                    writer.Write("|")
                End If

                If TypeOf value Is IValueable Then
                    writer.Write(CType(value, IValueable).Value)
                    writer.Write(":")
                End If

                If TypeOf value Is INameable Then
                    writer.Write(CType(value, INameable).Name)
                Else
                    writer.Write(value.ToString)
                End If

                first = False
            Next
        End If
    End Sub


End Class
