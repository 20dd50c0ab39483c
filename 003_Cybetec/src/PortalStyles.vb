' Holds the portal's styles, themes and stylesheet definitions, read from Styles.xml by XML
' serialisation, and turns them into CSS class names and stylesheet URLs for panes.
' GetGlobalStyles builds one shared instance from the root Styles.xml and every Styles.xml below
' it, resolves theme includes, and caches it until one of those files changes. ThemedStyle picks a
' style for an item and wraps it in a PortalStyleReference whose URL carries parameter values.
' URLs used while rendering gather in UsageMap and are later emitted as head links.
Imports System.Collections.Generic

Imports System.Xml.Serialization
Imports System.IO
Imports System.Web.Caching
Imports System.Text

Imports Cybetec.Web

Public Class PortalStyles
	Sub New()
	End Sub


    ' Style files reference and support a common structure of parent - child, with applicability to certain item
    ' types and a global property ability.


    <XmlArray(ElementName:="Themes", IsNullable:=True), XmlArrayItem(GetType(PortalStyleTheme), ElementName:="Theme")> Public Themes() As PortalStyleTheme = {}

	''' <summary>
	''' Lookup index for the Style indexer, built lazily from m_styles; the Styles setter clears it
	''' so the next lookup rebuilds it from the new array.
	''' </summary>
	Dim m_styles() As PortalStyle = {}
	Dim m_styleIndex As Hashtable = Nothing
	<XmlArray(ElementName:="Styles", IsNullable:=True), XmlArrayItem(GetType(PortalStyle), ElementName:="Style")> Property Styles() As PortalStyle()
		Get
			Return m_styles
		End Get
		Set(ByVal Value() As PortalStyle)
			m_styles = Value
			m_styleIndex = Nothing
		End Set
	End Property
	''' <summary>
	''' When several styles share a class name, the last one in the array wins in the index. An
	''' unknown name never yields Nothing: a new PortalStyle is created and kept only in the index,
	''' so it lasts until Styles is next set.
	''' </summary>
	Default ReadOnly Property Style(ByVal classname As String) As PortalStyle
		Get
			If m_styleIndex Is Nothing Then
				m_styleIndex = new Hashtable
				For Each aStyle As PortalStyle In Styles
					m_styleIndex(aStyle.ClassName) = aStyle
				Next
			End If

			Dim result As PortalStyle = CType(m_styleIndex(classname), PortalStyle)
			If result Is Nothing Then
				result = New PortalStyle(classname)
				m_styleIndex(result.ClassName) = result
			End If

			Return result
		End Get
	End Property

	''' <summary>
	''' Set of stylesheet URLs recorded during rendering; keys are URLs and values are always True.
	''' </summary>
	<XmlIgnore()> Public UsageMap As Hashtable = New Hashtable


	''' <summary>
	''' Next number handed out by StyleIDFromQuery, starting from the tick count at class
	''' initialisation rather than from zero.
	''' </summary>
	Protected Shared stylecounter As Integer = Environment.TickCount

	<XmlArray(ElementName:="StyleSheetDefs", IsNullable:=True), XmlArrayItem(ElementName:="StyleSheetDef")> Public StyleSheetDefs() As PortalStyle.StyleSheetDef = {}

	''' <summary>
	''' Linear search returning the first definition with that name, or Nothing; after merging,
	''' definitions from the most recently merged file come first.
	''' </summary>
	ReadOnly Property StyleSheetDef(ByVal defname As String) As PortalStyle.StyleSheetDef
		Get
			For Each aDef As PortalStyle.StyleSheetDef In StyleSheetDefs
				If aDef.Name = defname Then Return aDef
			Next
			Return Nothing
		End Get
	End Property


	''' <summary>
	''' Same first-match search, so a theme name defined in several files resolves to the most
	''' recently merged one, unlike the Style indexer.
	''' </summary>
	ReadOnly Property Theme(ByVal themeName As String) As PortalStyleTheme
		Get
			For Each aTheme As PortalStyleTheme In Themes
				If aTheme.Name = themeName Then Return aTheme
			Next
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Any failure, including a missing or malformed file, is traced and rethrown to the caller.
	''' </summary>
	Public Shared Function Load(ByVal filename As String, ByVal relativeToPath As String) As PortalStyles
		Dim parser As XmlSerializer = New XmlSerializer(GetType(PortalStyles))

		Try
            Dim result As PortalStyles
			Using file As StreamReader = New StreamReader(filename)
                result = CType(parser.Deserialize(file), PortalStyles)
			End Using

			Dim rootPath As String = System.IO.Path.GetDirectoryName(filename) & System.IO.Path.DirectorySeparatorChar
			' Styles without their own BasePath get one from PortalHelper.PathMap, built from this
			' file's directory and relativeToPath.
			For Each aStyle As PortalStyle In result.Styles
				If aStyle.BasePath = "" Then aStyle.BasePath = PortalHelper.PathMap(rootPath, relativeToPath)
			Next


            Return result
		Catch ex As Exception
            PortalTrace.Current().Trace(PortalTrace.TraceTypeError, "Styles file failed to load - " & filename, ex)
			Throw ex
		End Try
	End Function

	Public Sub Save(ByVal filename As String)
		Dim parser As XmlSerializer = New XmlSerializer(GetType(PortalStyles))
		Dim file As StreamWriter = New StreamWriter(filename)
		Try
			parser.Serialize(file, Me)
		Finally
			file.Close()
		End Try
	End Sub

	''' <summary>
	''' Walks the directory tree below path depth first, placing each Styles.xml's styles, themes
	''' and definitions in front of those already collected; e.g. root [A], then sub1 [B], then
	''' sub1/child [C] gives [C, B, A]. A file that fails to load is skipped silently, and its
	''' subdirectories are still searched.
	''' </summary>
	Public Shared Function AddStylesInSubDirs(ByVal styles As PortalStyles, ByVal path As String, ByVal stylesFiles As IList, ByVal relativeToPath As String) As Boolean
		Dim files() As String = Directory.GetDirectories(path)
		For Each filename As String In files
			Dim info As FileInfo = New FileInfo(filename)

			Dim stylesFilename As String = info.FullName & System.IO.Path.DirectorySeparatorChar & "Styles.xml"
			If File.Exists(stylesFilename) Then
				Try
					Dim sub_styles As PortalStyles = PortalStyles.Load(stylesFilename, relativeToPath)

					' Merge new styles with possible overrides
					Dim combiner As ArrayList = New ArrayList
					combiner.AddRange(sub_styles.Styles)
					combiner.AddRange(styles.Styles)
					styles.Styles = CType(combiner.ToArray(GetType(PortalStyle)), PortalStyle())

					combiner.Clear()
					combiner.AddRange(sub_styles.Themes)
					combiner.AddRange(styles.Themes)
					styles.Themes = CType(combiner.ToArray(GetType(PortalStyleTheme)), PortalStyleTheme())

                    combiner.Clear()
                    combiner.AddRange(sub_styles.StyleSheetDefs)
                    combiner.AddRange(styles.StyleSheetDefs)
                    styles.StyleSheetDefs = CType(combiner.ToArray(GetType(PortalStyle.StyleSheetDef)), PortalStyle.StyleSheetDef())


                    stylesFiles.Add(stylesFilename)

				Catch
				End Try
			End If

			AddStylesInSubDirs(styles, info.FullName, stylesFiles, relativeToPath)
		Next

		Return True
	End Function


	''' <summary>
	''' Returns Nothing when the entry was never built or was removed because a dependency file
	''' changed.
	''' </summary>
	Public Shared Function GetCachedGlobalStyles() As PortalStyles
		Return System.Web.HttpContext.Current.Cache("PortalStyles")
	End Function

	Public Shared Function GetGlobalStyles() As PortalStyles
		' The cache is checked only inside the lock, so concurrent requests wait while one of them
		' builds the styles, and the rest then find the cached copy.
		SyncLock GetType(PortalStyles)
			Dim globalStyles As PortalStyles = GetCachedGlobalStyles()
			If globalStyles Is Nothing Then

				' Add a dependency on the files
				Dim stylesPath As String = CybetecConfigSection.Current(System.Web.HttpContext.Current).StylesPath
				If stylesPath = "" Then stylesPath = "~/Styles"			' added for compat with existing
				stylesPath = System.Web.HttpContext.Current.Server.MapPath(stylesPath)
				Dim stylesFiles As ArrayList = New ArrayList

				Dim relativeToPath As String = System.Web.HttpContext.Current.Server.MapPath("~/")

				Dim filename As String = stylesPath & System.IO.Path.DirectorySeparatorChar & "Styles.xml"
				If File.Exists(filename) Then
					globalStyles = PortalStyles.Load(filename, relativeToPath)
                    stylesFiles.Add(filename)
                Else
                    ' Without the root file nothing is cached, and every call throws until the
                    ' file exists.
                    Throw New Exception("Missing styles file: '" & filename & "'.")
				End If

				AddStylesInSubDirs(globalStyles, stylesPath, stylesFiles, relativeToPath)

				' Resolve theme includes
				For Each aTheme As PortalStyleTheme In globalStyles.Themes
					' Includes are resolved only after all files are merged, so a theme may
					' include one from any file; an unknown name leaves Theme set to Nothing.
					If aTheme.Includes IsNot Nothing Then
						For Each refTheme As PortalStyleTheme.ThemeInclude In aTheme.Includes
							refTheme.Theme = globalStyles.Theme(refTheme.ThemeName)
						Next
					End If
				Next

				' No expiry and NotRemovable priority keep the entry until a listed file changes;
				' a Styles.xml added later in a new subdirectory is not listed.
				System.Web.HttpContext.Current.Cache.Add("PortalStyles", globalStyles, New CacheDependency(CType(stylesFiles.ToArray(GetType(String)), String())), DateTime.MaxValue, Cache.NoSlidingExpiration, CacheItemPriority.NotRemovable, Nothing)
			End If

			Return globalStyles
		End SyncLock
	End Function

	Public Shared Function GetCopyOfGlobalStyles() As PortalStyles
		' This function is only used to provide a styles object for an admin user that doesn't have adming access. In these
		' cases, the properties of the cached shared object must not be set.
        Dim src_styles As PortalStyles = GetGlobalStyles()

        ' The copy gets its own UsageMap and index but shares the same arrays and style objects,
        ' so changes to individual styles or themes still reach the cached instance.
        Dim result As PortalStyles = New PortalStyles
        result.Styles = src_styles.Styles
        result.Themes = src_styles.Themes
        result.StyleSheetDefs = src_styles.StyleSheetDefs

        Return result
    End Function


    Public Sub ResetUsage()
        UsageMap = New Hashtable
    End Sub

    ''' <summary>
    ''' Attributes are added before RenderBeginTag because HtmlTextWriter applies pending attributes
    ''' to the next tag it opens.
    ''' </summary>
    Public Sub WriteStyleSheetLink(ByVal writer As System.Web.UI.HtmlTextWriter, ByVal stylesheetpath As String)
        writer.AddAttribute("href", stylesheetpath)
        writer.AddAttribute("type", "text/css")
        writer.AddAttribute("rel", "stylesheet")
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Link)
        writer.RenderEndTag()
        writer.WriteLine()
    End Sub

    Public Sub WriteUsedStyleSheetLinks(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' Hashtable enumeration order is unspecified, so links need not appear in the order their
        ' URLs were recorded.
        For Each entry As DictionaryEntry In UsageMap
            WriteStyleSheetLink(writer, CStr(entry.Key))
        Next
    End Sub

    Public Sub AddStyleSheetLink(ByVal head As System.Web.UI.HtmlControls.HtmlHead, ByVal stylesheetpath As String)
        If stylesheetpath <> "" Then
            Dim link As New System.Web.UI.HtmlControls.HtmlLink
            link.Href = stylesheetpath
            link.Attributes("type") = "text/css"
            link.Attributes("rel") = "stylesheet"

            head.Controls.Add(link)
        End If
    End Sub

    ''' <summary>
    ''' Expects a ScriptManager on the page, whose async-postback flag decides whether links are
    ''' added.
    ''' </summary>
    Public Sub Head_OnPreRender(sender As Object, args As EventArgs)
        'Don't let the shared PortalStyles onPreRender be called for postbacks, as it should only run for initial load
        Dim head As System.Web.UI.HtmlControls.HtmlHead = sender

        Dim sm As System.Web.UI.ScriptManager = System.Web.UI.ScriptManager.GetCurrent(head.Page)
        If sm.IsInAsyncPostBack Then Return

        AddUsedStyleSheetLinks(sender)
    End Sub

    Public Sub AddUsedStyleSheetLinks(ByVal head As System.Web.UI.HtmlControls.HtmlHead)
        For Each entry As DictionaryEntry In UsageMap
            AddStyleSheetLink(head, CStr(entry.Key))
        Next
    End Sub

    ''' <summary>
    ''' Records a URL once; empty URLs and repeats are ignored, so each stylesheet is linked once
    ''' however many panes use it.
    ''' </summary>
    Public Sub AddStyleSheetLink(ByVal cssurl As String)
        If cssurl <> "" Then
            If Not UsageMap.Contains(cssurl) Then
                UsageMap.Add(cssurl, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Result of resolving a style: the CSS class name and stylesheet URL to use for a pane.
    ''' </summary>
    Public Class PortalStyleReference
        Public Style As PortalStyle
        Sub New()

        End Sub
        ''' <summary>
        ''' If no stylesheet definition resolves, CSSClass and CSSUrl stay Nothing; without a
        ''' context or parameters, the plain class name and BasePath plus HRef are used.
        ''' </summary>
        Sub New(styles As PortalStyles, theme As PortalStyleTheme, style As PortalStyle, paneItem As IPortalItem, setting As String, context As PortalData.DataContext, Optional ByVal parameterValues() As PortalStyle.PortalStyleParameter.Value = Nothing)
            Me.Style = style
            Dim sheetdef As PortalStyle.StyleSheetDef = style.ResolvedStyleSheet(styles, theme)

            If sheetdef IsNot Nothing Then
                m_cssClass = style.ClassName
                m_cssUrl = style.BasePath & sheetdef.HRef

                Dim parameters() As PortalStyle.PortalStyleParameter = sheetdef.Parameters
                ' A style's own parameter list replaces the sheet definition's list entirely; the
                ' two are not merged.
                If style.Parameters IsNot Nothing Then parameters = style.Parameters

                If context IsNot Nothing AndAlso parameters IsNot Nothing AndAlso parameters.Length > 0 Then
                    Dim qs As New StringBuilder
                    For Each param As PortalStyle.PortalStyleParameter In parameters
                        Dim av As String = param.DefaultValue

                        ' A non-Nothing parameterValues, even an empty one, means item fields are
                        ' ignored and the last non-empty match overrides the default; only Nothing
                        ' makes the "<setting>_<name>" field of context.Item be read, the field
                        ' CreateStyleChoice edits.
                        If parameterValues IsNot Nothing Then
                            For Each aParam As PortalStyle.PortalStyleParameter.Value In parameterValues
                                If aParam.Name = param.Name And aParam.av <> "" Then av = aParam.av
                            Next
                        Else
                            Dim fieldname As String = setting & "_" & param.Name

                            Dim valstr As String = context.Item.Value(fieldname)
                            If valstr <> "" Then av = valstr
                        End If

                        av = PortalScript.PortalScriptedValue.EvalToString(av, context)

                        ' Resource URLs in file parameters become a path and query relative to the
                        ' current request; any failure leaves the value as it was.
                        If param.Type = PortalStyle.PortalStyleParameter.Types.File Then
                            Try
                                If PortalFile.ResourceUrl.IsResourceUrl(av) Then
                                    av = context.Site.BuildUrlToResource(context, av, IPortalSite.Format.Content)
                                    Dim uri As New Uri(System.Web.HttpContext.Current.Request.Url, av)
                                    av = uri.PathAndQuery
                                End If
                            Catch
                            End Try
                        End If

                        If qs.Length > 0 Then qs.Append("&"c)
                        qs.Append(param.Name)
                        qs.Append("="c)
                        qs.Append(System.Web.HttpUtility.UrlEncode(av))
                    Next

                    Dim style_qs As String = qs.ToString

                    ' Identical query strings share one ID and so one class name; e.g. "color" =
                    ' "#f00" with ID 5001 turns class "box" into "box_5001" and the URL into
                    ' "...?color=%23f00&StyleID=5001&pngt=...".
                    Dim styleID As Object = PortalStyles.StyleIDFromQuery(style_qs)
                    m_cssClass = style.ClassName & "_" & styleID
                    m_cssUrl = m_cssUrl & "?" & style_qs & "&StyleID=" & styleID & "&pngt=" & PortalHelper.BrowserSupport.TransparentPNG(context).ToString
                End If
            End If
        End Sub

        Dim m_cssClass As String
        Dim m_cssUrl As String
        Dim m_setting As String

        ReadOnly Property CSSClass As String
            Get
                Return m_cssClass
            End Get
        End Property

        ReadOnly Property CSSUrl As String
            Get
                Return m_cssUrl
            End Get
        End Property

        ReadOnly Property Setting As String
            Get
                Return m_setting
            End Get
        End Property

    End Class

	''' <summary>
	''' Hands the URL to the pane's update panel when there is one, and always records it in
	''' UsageMap for the head links.
	''' </summary>
	Public Sub ReportUsage(pane As System.Web.UI.Control, sr As PortalStyleReference)
		Dim panel As PortalPane.PortalUpdatePanel = PortalPane.UpdatePanel(pane)
		Dim cssurl As String = sr.CSSUrl

		If panel IsNot Nothing Then panel.AddCSSFile(cssurl)
		AddStyleSheetLink(cssurl)
	End Sub

	''' <summary>
	''' Built anew on each call with no theme or context, so the reference has no query string.
	''' </summary>
	Public ReadOnly Property DefaultStyle As PortalStyleReference
		Get
			Dim baseStyle As New PortalStyle
			baseStyle.ClassName = "pane_default"
			baseStyle.Visible = True
			Return New PortalStyleReference(Me, Nothing, baseStyle, Nothing, Nothing, Nothing)
		End Get
	End Property

	Public ReadOnly Property DefaultSurroundStyle As PortalStyleReference
		Get
			Dim baseStyle As New PortalStyle
			baseStyle.ClassName = "surround_default"
			baseStyle.Visible = True
			Return New PortalStyleReference(Me, Nothing, baseStyle, Nothing, Nothing, Nothing)
		End Get
	End Property

	Public ReadOnly Property DefaultBorderStyle As PortalStyleReference
		Get
			Dim baseStyle As New PortalStyle
			baseStyle.ClassName = "border_default"
			baseStyle.Visible = True
			baseStyle.AdminAvailable = True
			Return New PortalStyleReference(Me, Nothing, baseStyle, Nothing, Nothing, Nothing)
		End Get
	End Property


	Public Function CreateStyleChoice(fieldlist As IList, item As IPortalItem, styletype As PortalStyleThemeComponent, fieldname As String, fieldsubgroup As FieldSubGroup, context As PortalData.DataContext) As PortalFieldBase

		Dim dd_choice As New PortalFieldChoice(item, fieldname, New FieldDescriptor(fieldsubgroup, "CSS Class", 100), False, True)
		dd_choice.AddItem("(Not Set)", "", False)

		Dim r As PortalStyleReference = ThemedStyle(item, styletype, item, context, fieldname, False)
		For Each aStyle As PortalStyle In Styles
			If Not aStyle.Private Then
				If aStyle.Type = styletype Then dd_choice.AddItem(aStyle.Title, aStyle.ClassName, False)

                ' Compared by reference; a placeholder made by the indexer for an unknown name is
                ' not in Styles, so it gets no parameter fields.
                If r IsNot Nothing AndAlso CType(r.Style, Object) Is CType(aStyle, Object) Then
                    Dim styledef As PortalStyle.StyleSheetDef = aStyle.ResolvedStyleSheet(Me, Nothing)
                    If styledef Is Nothing Then Exit For

                    Dim params() As PortalStyle.PortalStyleParameter = styledef.Parameters
					If aStyle.Parameters IsNot Nothing Then params = aStyle.Parameters

					If params IsNot Nothing Then
						Dim offset As Integer = 100
						For Each param As PortalStyle.PortalStyleParameter In params
							offset += 1
							Dim paramDesc As New FieldDescriptor(fieldsubgroup, param.Title, offset)
							paramDesc.NoHelp = True

							Select Case param.Type
								Case PortalStyle.PortalStyleParameter.Types.Color
									fieldlist.Add(New PortalField(item, fieldname & "_" & param.Name, paramDesc, -1, False, False))

								Case PortalStyle.PortalStyleParameter.Types.Size
									fieldlist.Add(New PortalField(item, fieldname & "_" & param.Name, paramDesc, -1, False, False))

								Case PortalStyle.PortalStyleParameter.Types.Text
									fieldlist.Add(New PortalField(item, fieldname & "_" & param.Name, paramDesc, -1, False, False))

								Case PortalStyle.PortalStyleParameter.Types.File
									Dim fl As New PortalFieldFilename(item, fieldname & "_" & param.Name, paramDesc, context, 0, False, False)
                                    fl.Options = PortalFieldFilename.DisplayOptions.using_pickername Or PortalFieldFilename.DisplayOptions.link_file Or PortalFieldFilename.DisplayOptions.allow_paste Or PortalFieldFilename.DisplayOptions.allow_upload
									fieldlist.Add(fl)
							End Select
						Next
					End If

					Exit For
				End If
			End If
		Next

		fieldlist.Add(dd_choice)
		Return dd_choice
	End Function

	Public Function CreateThemeChoice(item As IPortalItem, fieldname As String, description As FieldDescriptor) As PortalFieldBase
		Dim dd_choice As New PortalFieldChoice(item, fieldname, description, False, False)
		' The empty "(Not Set)" value makes CurrentTheme fall through to the item's ancestors.
		dd_choice.AddItem("(Not Set)", "")

		For Each aTheme As PortalStyleTheme In Themes
			If Not aTheme.Private Then
				dd_choice.AddItem(aTheme.Title, aTheme.Name)
			End If
		Next

		Return dd_choice
	End Function

	''' <summary>
	''' Walks from the item up its parents; the first non-empty Theme value decides, and if no theme
	''' has that name the result is Nothing without looking further up.
	''' </summary>
	ReadOnly Property CurrentTheme(item As IPortalItem) As PortalStyleTheme
		Get
			While item IsNot Nothing
                Dim theme_ref As String = item.Value("Theme")
                If theme_ref <> "" Then Return Theme(theme_ref)
                item = item.ItemParent
            End While
            Return Nothing
		End Get
	End Property

	ReadOnly Property ThemePaneType(item As IPortalItem, context As PortalData.DataContext) As String
		Get
			Return PortalScript.PortalScriptedValue.EvalToString(item.Value("PaneThemeType"), context)
		End Get

	End Property

	ReadOnly Property ThemePaneFlavour(item As IPortalItem, context As PortalData.DataContext) As String
		Get
			Return PortalScript.PortalScriptedValue.EvalToString(item.Value("PaneThemeFlavour"), context)
		End Get
	End Property

	''' <summary>
	''' E.g. theme "blue" with a map entry "header" of flavour "x" gives "theme_def.blue.header.x";
	''' a theme with no matching entry gives "blue."; no theme gives "".
	''' </summary>
	ReadOnly Property ThemeStyleFlavour(context As PortalData.DataContext) As String
		Get
			Dim item As IPortalItem = context.Item
			Dim itemTheme As PortalStyleTheme = Nothing

            itemTheme = CurrentTheme(item)

            If itemTheme IsNot Nothing Then
			Dim panetype As String = ThemePaneType(item, context)
			Dim paneflavour As String = ThemePaneFlavour(item, context)

			Dim map As PortalStyleTheme.StyleMapEntry = itemTheme.StyleMap(itemTheme, panetype, paneflavour)
			If map IsNot Nothing Then
				Return "theme_def." & itemTheme.Name & "." & map.Name & "." & map.Flavour
			Else
				Return itemTheme.Name & "."
			End If
			End If

            Return ""
		End Get
	End Property

	Function IconUrl(iconName As String) As String
		Return "Icons/" & iconName & ".gif"
	End Function

	''' <summary>
	''' Gives each distinct query string a numeric ID kept in the cache, and the recheck inside the
	''' lock stops two threads from giving one query two IDs. E.g. with the counter at 1000,
	''' "color=red" gets "1000" each time and "color=blue" then gets "1001". An entry unused for 12
	''' hours expires, and its query then gets a new ID.
	''' </summary>
	Public Shared Function StyleIDFromQuery(query As String) As String
        Dim cache_key As String = "CSS_" & query
        Dim styleID As String = System.Web.HttpContext.Current.Cache.Get(cache_key)
        If styleID Is Nothing Then
            SyncLock GetType(PortalStyle)
                styleID = System.Web.HttpContext.Current.Cache.Get(cache_key)
                If styleID Is Nothing Then
                    styleID = stylecounter.ToString
                    stylecounter += 1
                    System.Web.HttpContext.Current.Cache.Add(cache_key, styleID, Nothing, DateTime.MaxValue, New TimeSpan(12, 0, 0), CacheItemPriority.NotRemovable, Nothing)
                End If
            End SyncLock
        End If

        Return styleID
	End Function

	''' <summary>
	''' A non-empty setting on settingsItem, evaluated as script, takes precedence; otherwise the
	''' theme map is used, which needs a theme and a non-empty pane type. Returns Nothing when
	''' neither yields a style.
	''' </summary>
	Function ThemedStyle(item As IPortalItem, component As PortalStyleThemeComponent, settingsItem As IPortalItem, context As PortalData.DataContext, setting As String, Optional ByVal reportUsage As Boolean = True) As PortalStyleReference
		Dim foundStyle As PortalStyle = Nothing
		Dim av() As PortalStyle.PortalStyleParameter.Value = {}

		If settingsItem IsNot Nothing Then
            Dim setting_value As String = settingsItem.Value(setting)
            If setting_value <> "" Then
                setting_value = PortalScript.PortalScriptedValue.EvalToString(setting_value, context)
                If setting_value <> "" Then
                    ' Any non-empty value produces a style, as the indexer never returns Nothing;
                    ' clearing av makes the reference read parameter values from the item's
                    ' "<setting>_<name>" fields.
                    foundStyle = Me.Style(setting_value)
                    av = Nothing
                End If
            End If
        End If

		Dim itemTheme As PortalStyleTheme = CurrentTheme(item)
		If foundStyle Is Nothing Then
			Dim panetype As String = ThemePaneType(item, context)
			Dim paneflavour As String = ThemePaneFlavour(item, context)

			If itemTheme IsNot Nothing AndAlso panetype <> "" Then
				Dim map As PortalStyleTheme.StyleMapEntry = itemTheme.StyleMap(itemTheme, panetype, paneflavour)
				If map IsNot Nothing Then
					' Check for existing value for component in this theme
					Dim values As PortalStyleTheme.StyleMapEntry.StyleRef = map.StyleName(component)
					If values IsNot Nothing AndAlso values.ClassName <> "" Then
						' Without stored values av stays the empty array, so parameter defaults
						' are used and item fields are not read.
						If values.ParameterValues IsNot Nothing Then av = values.ParameterValues
						foundStyle = Me.Style(values.ClassName)
					End If
				End If
			End If
		End If

		If foundStyle IsNot Nothing Then
			Dim result As PortalStyleReference = New PortalStyleReference(Me, itemTheme, foundStyle, item, setting, context, av)	' build reference object, parameters are encoded into and retrieved from ID

			If reportUsage Then Me.ReportUsage(context.Pane, result)


			Return result
		End If


		Return Nothing
	End Function


End Class
