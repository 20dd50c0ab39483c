' Reads and writes an item's settings as an XML Settings element. LoadXML parses the string, takes
' the item state from a state attribute and adds each child node that CheckSetting accepts as a
' setting, keying culture-specific ones as name:culture. GetXML reverses this, writing
' HTML-encoded values and writing the state only when it is RemovedInherited.
Imports System.Xml
Imports System.Text

Public Class PortalXMLItemSettings
	Inherits PortalItemSettingsSimple

#Region "Class / Public ---------------------------------------------------------------------														constructors and destructors"

	Public Sub New(ByVal item As IPortalItem)
		MyBase.New(item)

	End Sub

#End Region

#Region "Class / Public ---------------------------------------------------------------------														XML Settings I/O (Load/Save)"

	Public Sub LoadXML(ByVal xmlSettings As String)
		Dim xmldoc As New XmlDocument
		xmldoc.XmlResolver = Nothing
		Try
			xmlSettings = xmlSettings.Replace("#text", "text")
			xmldoc.LoadXml(xmlSettings)
		Catch ex As Exception
			' If the first parse throws, one retry is made after changing any Pane/Order> tag text
			' to PaneOrder>; a second failure propagates to the caller.
			xmlSettings = xmlSettings.Replace("Pane/Order>", "PaneOrder>")
			xmldoc.LoadXml(xmlSettings)
		End Try
		Dim x As XmlNodeList
		x = xmldoc.ChildNodes()

		'Check the state of this item.
		Dim _state As String
		_state = xmldoc.DocumentElement.GetAttribute("state")
		If _state <> "" Then
			' Enum.Parse is case-sensitive here and throws on a name that is not a PortalItemState
			' member.
			m_item.ItemState = [Enum].Parse(GetType(PortalItemState), _state)
		End If

		If x.Count > 0 Then
			For Each s As XmlNode In x(0).ChildNodes()
				' Elements with a culture attribute are stored under name:culture, so <Title
				' culture="de">x</Title> becomes key Title:de with value x; text nodes have no
				' attributes and keep the name #text.
				Dim xattribs As XmlAttribute = If(s.Attributes Is Nothing, Nothing, s.Attributes("culture"))
				Dim _setting_name As String = s.Name
				Dim _setting_value As String = s.InnerText
				If CheckSetting(_setting_name, _setting_value) Then
					If xattribs Is Nothing Then
						Settings.Add(_setting_name, _setting_value)
					Else
						Settings.Add(_setting_name & ":" & xattribs.Value, _setting_value)
					End If
				End If
			Next
		End If
	End Sub

	Public Function GetXML() As String
		Dim xmls As New StringBuilder(4096)
		Dim statestring As String
		statestring = ""
		' Only RemovedInherited is written out; for any other state the attribute is left off, so
		' LoadXML keeps the item's current state.
		If m_item.ItemState = PortalItemState.RemovedInherited Then statestring = " state=""" & m_item.ItemState.ToString & """"
		xmls.Append("<Settings" & statestring & ">")
		For Each entry As DictionaryEntry In Settings
			If entry.Key = "#text" Then
				xmls.Append(System.Web.HttpContext.Current.Server.HtmlEncode(CStr(entry.Value)))
			Else
				Dim culture As String = Nothing
				Dim key As String = Nothing
				'Add opening XML tag.
				xmls.Append("<")
				If PortalItemHelper.SplitSettingCulture(CStr(entry.Key), key, culture) Then
					xmls.Append(key)
					xmls.Append(" culture=""")
					xmls.Append(culture)
					xmls.Append("""")
				Else
					xmls.Append(key)
				End If
				xmls.Append(">")

				'Write value.
				xmls.Append(System.Web.HttpContext.Current.Server.HtmlEncode(CStr(entry.Value)))

				'Add closing XML tag.
				xmls.Append("</" & DirectCast(key, String) & ">")
			End If
		Next
		xmls.Append("</Settings>")
		Return xmls.ToString
	End Function

#End Region

End Class
