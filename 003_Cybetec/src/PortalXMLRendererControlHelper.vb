' Writes a portal item into an XML stream and builds the admin fields that configure that output,
' with the Container and Data flags choosing which parts apply. RenderToXML may open a wrapper
' element, then writes the pane's value as element text, an attribute or a sub-element, then
' renders the child panes, then closes the wrapper. AddToAdminFieldList offers the same item
' setting keys that RenderToXML reads, so what editors choose is what rendering uses. EscapeName
' builds the default element and attribute names from item and field names.
Imports System.Web
Imports System.Web.UI
Imports System.Xml

Public Class PortalXMLRendererControlHelper

    Private m_flags As ModeFlags

#Region " Superfluous "
    ''' <summary>
    ''' Shared descriptors that group and label the admin fields created in AddToAdminFieldList.
    ''' </summary>
    Public Shared AdvancedXMLContainer As FieldSubGroup = New FieldSubGroup(FieldGroups.Advanced, "XML Container", 100)
    Public Shared AdvancedXMLData As FieldSubGroup = New FieldSubGroup(FieldGroups.Advanced, "XML Data", 101)

    Public Shared AdvancedXMLNewElement As FieldDescriptor = New FieldDescriptor(AdvancedXMLContainer, "New Element", 100)
    Public Shared AdvancedXMLContainerElementName As FieldDescriptor = New FieldDescriptor(AdvancedXMLContainer, "Element Name", 102)
    Public Shared AdvancedXMLDataStoredAs As FieldDescriptor = New FieldDescriptor(AdvancedXMLData, "Data Stored As", 101)
    Public Shared AdvancedXMLDataElementName As FieldDescriptor = New FieldDescriptor(AdvancedXMLData, "Data Element Name", 102)
    Public Shared AdvancedXMLDataAttributeName As FieldDescriptor = New FieldDescriptor(AdvancedXMLData, "Data Attribute Name", 102)
#End Region

    ''' <summary>
    ''' Space and ASCII punctuation other than '-' and '_'; EscapeName replaces each of these with
    ''' an underscore.
    ''' </summary>
    Private Shared invalidChars() As Char = " !""#$%&'()*+,./:;<=>?@[\]^`{|}~".ToCharArray()

    ''' <summary>
    ''' Values combine: Container Or Data gives 3, which enables both the wrapper element and the
    ''' data output.
    ''' </summary>
    <Flags()> _
    Public Enum ModeFlags
        Container = 1
        Data = 2
    End Enum

    Public Property Flags() As ModeFlags
        Get
            Return Me.m_flags
        End Get
        Set(ByVal Value As ModeFlags)
            Me.m_flags = Value
        End Set
    End Property

    Public Sub New(ByVal flags As ModeFlags)
        Me.Flags = flags
    End Sub

    Public Sub RenderToXML(ByVal renderer As PortalXMLRenderer, ByVal context As PortalData.DataContext, Optional ByVal subPanes() As Control = Nothing)
        ' In any other writer state, such as inside an attribute or after the writer is closed,
        ' the method returns without writing and without rendering children.
        If renderer.Writer.WriteState <> WriteState.Prolog AndAlso _
          renderer.Writer.WriteState <> WriteState.Content AndAlso _
          renderer.Writer.WriteState <> WriteState.Element Then
            Exit Sub
        End If

        ' A wrapper element needs both Container mode and the item's "XMLElement" setting to be
        ' true.
        Dim writeElement As Boolean = ((Me.Flags And ModeFlags.Container) > 0 AndAlso context.Item.ItemSettings.GetBooleanSetting("XMLElement", False))

        If writeElement Then
            ' Without an "XMLElementName" setting, the name is the escaped item name, so "My Item"
            ' becomes "My_Item".
            renderer.Writer.WriteStartElement(context.Item.Value("XMLElementName", Me.EscapeName(context.Item.ItemName)))
        End If

        If ((Me.Flags And ModeFlags.Data) > 0) Then
            ' In combined mode, data is written only inside the item's own wrapper. In Data-only
            ' mode, it goes into whatever element is already open.
            If Me.Flags = ModeFlags.Data OrElse writeElement Then
                ' Prolog state has no open element, so text or attributes cannot be written here
                ' yet.
                If renderer.Writer.WriteState = WriteState.Element OrElse renderer.Writer.WriteState = WriteState.Content Then
                    Dim fieldValue As Object = Nothing
                    Dim fieldName As String = Nothing
                    If TypeOf (context.Pane) Is IDataPane Then
                        fieldValue = CType(context.Pane, IDataPane).Value
                        fieldName = CType(context.Pane, IDataPane).DataField
                    End If
                    ' A pane that is not an IDataPane, or has no DataField, falls back to the item
                    ' name. This name is used for attributes and sub-elements.
                    If fieldName Is Nothing OrElse fieldName = "" Then
                        fieldName = context.Item.ItemName
                    End If

                    Dim dataStorageType As String = context.Item.Value("XMLDataStorage", "")
                    If dataStorageType = "none" Then
                        ' no-op
                    ElseIf dataStorageType = "element-body" Then
                        If fieldValue Is Nothing Then
                            fieldValue = ""
                        End If
                        renderer.WriteString(fieldValue.ToString())
                    ElseIf dataStorageType = "attribute" Then
                        If fieldValue Is Nothing Then
                            fieldValue = ""
                        End If
                        ' An attribute can only be added while the current start tag is still
                        ' open. Nothing may have been written into that element before this point.
                        renderer.Writer.WriteAttributeString(context.Item.Value("XMLDataElemAttrName", Me.EscapeName(fieldName)), fieldValue.ToString())
                    ElseIf dataStorageType = "sub-element" Then
                        renderer.Writer.WriteStartElement(context.Item.Value("XMLDataElemAttrName", Me.EscapeName(fieldName)))
                        If fieldValue Is Nothing Then
                            fieldValue = ""
                        End If
                        renderer.WriteString(fieldValue.ToString())
                        renderer.Writer.WriteEndElement()
                    ElseIf dataStorageType = "" AndAlso fieldValue IsNot Nothing Then
                        renderer.Writer.WriteStartElement(context.Item.Value("XMLDataElemAttrName", Me.EscapeName(fieldName)))
                        If fieldValue Is Nothing Then
                            fieldValue = ""
                        End If
                        renderer.WriteString(fieldValue.ToString())
                        renderer.Writer.WriteEndElement()
                    End If
                End If
            End If
        End If

        ' If subPanes is passed, those controls are rendered instead of the pane's own children.
        If subPanes Is Nothing Then
            renderer.RenderChildrenToXML(context.Pane)
        Else
            For Each child As Control In subPanes
                renderer.RenderCtrlToXML(child)
            Next
        End If

        ' The wrapper is closed after the children are rendered, so their output is nested inside
        ' it.
        If writeElement Then
            renderer.Writer.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Nothing is added for items that cannot be administered. The element-name field appears only
    ''' once "XMLElement" is already saved as true.
    ''' </summary>
    Public Sub AddToAdminFieldList(ByVal fieldlist As IList, ByVal context As PortalData.DataContext)
        If context.Item.IsAdminable Then
            If (Me.Flags And ModeFlags.Container) > 0 Then
                fieldlist.Add(New PortalFieldBoolean(context.Item, "XMLElement", AdvancedXMLNewElement, False, True, False))
                If context.Item.ItemSettings.GetBooleanSetting("XMLElement", False) Then fieldlist.Add(New PortalField(context.Item, "XMLElementName", AdvancedXMLContainerElementName, -1, False, False))
            End If
            If (Me.Flags And ModeFlags.Data) > 0 Then
                Dim datafield As PortalFieldChoice = New PortalFieldChoice(context.Item, "XMLDataStorage", AdvancedXMLDataStoredAs, False, True)
                datafield.AutoValidate = True
                datafield.AddItem("(Not Set)", "", False)
                datafield.AddItem("(None)", "none", False)
                datafield.AddItem("As Element Body", "element-body", False)
                datafield.AddItem("As Attribute", "attribute", False)
                datafield.AddItem("As Sub Element", "sub-element", False)
                fieldlist.Add(datafield)
                ' Which name field is shown depends on the stored storage type. Both choices edit
                ' the same "XMLDataElemAttrName" key under different labels, and unset, "none" and
                ' "element-body" add no name field.
                Dim dType As String = context.Item.Value("XMLDataStorage")
                Select Case dType
                    Case Nothing, ""
                        ' auto
                    Case "element-body"
                        ' no-op
                    Case "attribute"
                        fieldlist.Add(New PortalField(context.Item, "XMLDataElemAttrName", AdvancedXMLDataAttributeName, -1, False, False))
                    Case "sub-element"
                        fieldlist.Add(New PortalField(context.Item, "XMLDataElemAttrName", AdvancedXMLDataElementName, -1, False, False))
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each invalid character is replaced by exactly one '_', so sb.Length always equals the
    ''' position reached in name. Example: "a.b c" finds '.' at 1, appends "a_", then finds ' ' at 3
    ''' and appends "b_", then appends the rest "c", giving "a_b_c".
    ''' </summary>
    Public Function EscapeName(ByVal name As String) As String
        Dim index As Integer
        index = name.IndexOfAny(invalidChars)
        If index < 0 Then
            Return name
        Else
            Dim sb As New System.Text.StringBuilder(name.Length)
            While index >= 0
                sb.Append(name.Substring(sb.Length, index - sb.Length))
                sb.Append("_"c)
                index = name.IndexOfAny(invalidChars, index + 1)
            End While
            sb.Append(name.Substring(sb.Length, name.Length - sb.Length))
            Return sb.ToString()
        End If
    End Function
End Class
