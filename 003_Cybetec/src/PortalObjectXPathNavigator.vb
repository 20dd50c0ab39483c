Imports System.Reflection
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Shows an object graph (e.g. the result of a web service call) as an XML tree, so that XPath
''' can pick items out of it. The navigator starts on the element of the object itself.
''' - a value of a simple type (text, number, date, ...) is an element holding its text;
''' - a collection is an element with one child element per entry, named after the entry's type
'''   (an array of Order is "ArrayOfOrder" with "Order" children); the entries are the lists;
''' - a DataSet, DataTable or DataRow gives its tables, rows (named after the table) and columns;
''' - any other object gives its public properties and fields: simple values as attributes, the
'''   others as child elements named after the member.
''' TypedValue is the object behind the node.
''' </summary>
Public Class PortalObjectXPathNavigator
    Inherits XPathNavigator

    ''' <summary>
    ''' One node of the tree, built lazily: the navigator moves between Node objects, and a node's
    ''' children and attributes are made only when first asked for, so only the parts of the graph
    ''' that XPath visits are read by reflection.
    ''' </summary>
    Private Class Node
        Public Parent As Node
        Public Kind As XPathNodeType
        Public Name As String = ""
        Public Data As Object
        ''' <summary>
        ''' Position among the entries of a collection; -1 for other nodes.
        ''' </summary>
        Public Index As Integer = -1
        ''' <summary>
        ''' Position among the parent's children, or among its attributes.
        ''' </summary>
        Public Position As Integer
        ''' <summary>
        ''' Both lists stay Nothing until Expand, which fills them together, so reading either one
        ''' builds both.
        ''' </summary>
        Private m_children As List(Of Node)
        Private m_attributes As List(Of Node)
        Private m_names As XmlNameTable

        Public Sub New(ByVal parent As Node, ByVal kind As XPathNodeType, ByVal name As String, ByVal data As Object, ByVal names As XmlNameTable)
            Me.Parent = parent
            Me.Kind = kind
            ' The name goes through the shared name table, so equal names are the same string
            ' instance, which is what XPathNavigator name comparisons expect.
            Me.Name = names.Add(name)
            Me.Data = data
            m_names = names
        End Sub

        Public ReadOnly Property Children() As List(Of Node)
            Get
                If m_children Is Nothing Then Expand()
                Return m_children
            End Get
        End Property

        Public ReadOnly Property Attributes() As List(Of Node)
            Get
                If m_attributes Is Nothing Then Expand()
                Return m_attributes
            End Get
        End Property

        ''' <summary>
        ''' Position is the list's count before the add, so it equals the node's index in that list;
        ''' MoveToNext, MoveToPrevious and MoveToNextAttribute rely on that, e.g. the third
        ''' attribute added gets Position 2.
        ''' </summary>
        Private Function Add(ByVal list As List(Of Node), ByVal kind As XPathNodeType, ByVal name As String, ByVal data As Object) As Node
            Dim n As New Node(Me, kind, name, data, m_names)
            n.Position = list.Count
            list.Add(n)
            Return n
        End Function

        Private Sub Expand()
            m_children = New List(Of Node)
            m_attributes = New List(Of Node)
            ' The root has exactly one child, the element for the object itself: an Order() array
            ' gives a root holding one "ArrayOfOrder" element, which the public constructor moves
            ' onto.
            If Kind = XPathNodeType.Root Then
                Add(m_children, XPathNodeType.Element, ElementName(Data), Data)
                Return
            End If
            ' Text and attribute nodes never get children, and an element for Nothing stays empty.
            If Kind <> XPathNodeType.Element OrElse Data Is Nothing Then Return
            ' An object met again on the way up is not opened a second time.
            Dim up As Node = Parent
            While up IsNot Nothing
                If up.Kind = XPathNodeType.Element AndAlso up.Data Is Data AndAlso Not IsSimple(Data) Then Return
                up = up.Parent
            End While

            ' A simple value becomes a single text child, so the element's Value is that value's
            ' text.
            If IsSimple(Data) Then
                Add(m_children, XPathNodeType.Text, "", Data)
            ElseIf TypeOf Data Is DataSet Then
                For Each table As DataTable In CType(Data, DataSet).Tables
                    Add(m_children, XPathNodeType.Element, table.TableName, table)
                Next
            ElseIf TypeOf Data Is DataTable Then
                For Each row As DataRow In CType(Data, DataTable).Rows
                    ' Each row element is named after its table and gets Index equal to its
                    ' Position: a table "Orders" with two rows gives two "Orders" children with
                    ' Index 0 and 1.
                    Add(m_children, XPathNodeType.Element, CType(Data, DataTable).TableName, row).Index = m_children.Count - 1
                Next
            ElseIf TypeOf Data Is DataRow Then
                Dim row As DataRow = CType(Data, DataRow)
                For Each column As DataColumn In row.Table.Columns
                    ' Columns become attributes whatever their value; a DBNull cell still counts
                    ' as simple.
                    Add(m_attributes, XPathNodeType.Attribute, column.ColumnName, row(column))
                Next
            ElseIf TypeOf Data Is IEnumerable Then
                For Each entry As Object In CType(Data, IEnumerable)
                    ' A Nothing entry still gets an element, named "Item", which stays empty.
                    Add(m_children, XPathNodeType.Element, ElementName(entry), entry).Index = m_children.Count - 1
                Next
            Else
                ' GetMembers also returns methods, events and nested types; only fields and
                ' readable, non-indexed properties get past the checks below.
                For Each member As MemberInfo In Data.GetType().GetMembers(BindingFlags.Public Or BindingFlags.Instance)
                    Dim value As Object
                    Try
                        If TypeOf member Is FieldInfo Then
                            value = CType(member, FieldInfo).GetValue(Data)
                        ElseIf TypeOf member Is PropertyInfo AndAlso CType(member, PropertyInfo).CanRead AndAlso CType(member, PropertyInfo).GetIndexParameters().Length = 0 Then
                            value = CType(member, PropertyInfo).GetValue(Data, Nothing)
                        Else
                            Continue For
                        End If
                    Catch
                        ' A getter that throws drops only that member instead of failing the whole
                        ' expansion.
                        Continue For
                    End Try
                    ' Nothing members leave no node at all, neither an empty element nor an
                    ' attribute.
                    If value Is Nothing Then Continue For
                    If IsSimple(value) Then
                        Add(m_attributes, XPathNodeType.Attribute, member.Name, value)
                    Else
                        Add(m_children, XPathNodeType.Element, member.Name, value)
                    End If
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Decides leaf versus subtree: simple values become attributes or text, everything else is
    ''' opened by Expand.
    ''' </summary>
    Private Shared Function IsSimple(ByVal value As Object) As Boolean
        If value Is Nothing Then Return True
        Dim t As Type = value.GetType()
        Return t.IsPrimitive OrElse t.IsEnum OrElse TypeOf value Is String OrElse TypeOf value Is Decimal OrElse TypeOf value Is DateTime _
            OrElse TypeOf value Is Guid OrElse TypeOf value Is TimeSpan OrElse TypeOf value Is DBNull OrElse TypeOf value Is Byte()
    End Function

    Private Shared Function ElementName(ByVal value As Object) As String
        If value Is Nothing Then Return "Item"
        Dim t As Type = value.GetType()
        ' EncodeLocalName turns characters not allowed in XML names into escapes, e.g. a generic
        ' type name "List`1" gives "List_x0060_1"; an array uses its element type's name after
        ' "ArrayOf".
        If t.IsArray Then Return "ArrayOf" & XmlConvert.EncodeLocalName(t.GetElementType().Name)
        Return XmlConvert.EncodeLocalName(t.Name)
    End Function

    ''' <summary>
    ''' m_node is the current position; m_names is shared by every navigator over the same tree and
    ''' also tells trees apart in MoveTo.
    ''' </summary>
    Private m_node As Node
    Private m_names As XmlNameTable

    ''' <summary>
    ''' Starts on the object's element rather than the root, though MoveToParent still reaches the
    ''' root.
    ''' </summary>
    Public Sub New(ByVal data As Object)
        m_names = New NameTable()
        Dim root As New Node(Nothing, XPathNodeType.Root, "", data, m_names)
        m_node = root.Children(0)
    End Sub

    ''' <summary>
    ''' Used by Clone and CollectEntries; copies share the Node objects and the name table, so they
    ''' move independently over the same lazily built tree.
    ''' </summary>
    Private Sub New(ByVal node As Node, ByVal names As XmlNameTable)
        m_node = node
        m_names = names
    End Sub

    ''' <summary>
    ''' The node's position among the entries of its collection; -1 when it is no entry.
    ''' </summary>
    Public ReadOnly Property Index() As Integer
        Get
            Return m_node.Index
        End Get
    End Property

    ''' <summary>
    ''' Every collection entry in the tree, in document order.
    ''' </summary>
    Public ReadOnly Property Lists() As XPathNodeIterator
        Get
            ' Climbs to the root first, so Lists gives the same result from any position.
            Dim root As Node = m_node
            While root.Parent IsNot Nothing
                root = root.Parent
            End While
            Dim found As New List(Of XPathNavigator)
            ' Fills the list eagerly, which expands every element reachable from the root; the
            ' ancestor check in Expand keeps cycles finite.
            CollectEntries(root, found)
            Return New NavigatorListIterator(found)
        End Get
    End Property

    ''' <summary>
    ''' Depth-first, adding each entry before its descendants, which is document order; text nodes
    ''' are skipped and attributes are never looked at.
    ''' </summary>
    Private Sub CollectEntries(ByVal node As Node, ByVal found As List(Of XPathNavigator))
        For Each child As Node In node.Children
            If child.Kind = XPathNodeType.Element Then
                If child.Index >= 0 Then found.Add(New PortalObjectXPathNavigator(child, m_names))
                CollectEntries(child, found)
            End If
        Next
    End Sub

    Public Overrides ReadOnly Property TypedValue() As Object
        Get
            Return m_node.Data
        End Get
    End Property

    Public Overrides Function Clone() As XPathNavigator
        Return New PortalObjectXPathNavigator(m_node, m_names)
    End Function

    Public Overrides Function IsSamePosition(ByVal other As XPathNavigator) As Boolean
        Dim nav As PortalObjectXPathNavigator = TryCast(other, PortalObjectXPathNavigator)
        ' Same position means the very same Node object.
        Return nav IsNot Nothing AndAlso nav.m_node Is m_node
    End Function

    Public Overrides Function MoveTo(ByVal other As XPathNavigator) As Boolean
        Dim nav As PortalObjectXPathNavigator = TryCast(other, PortalObjectXPathNavigator)
        ' Refuses a navigator over another tree, recognised by its different name table, and
        ' leaves the position unchanged.
        If nav Is Nothing OrElse nav.m_names IsNot m_names Then Return False
        m_node = nav.m_node
        Return True
    End Function

    Public Overrides Function MoveToFirstAttribute() As Boolean
        ' Reading Attributes expands the element if it was not yet.
        If m_node.Kind <> XPathNodeType.Element OrElse m_node.Attributes.Count = 0 Then Return False
        m_node = m_node.Attributes(0)
        Return True
    End Function

    Public Overrides Function MoveToNextAttribute() As Boolean
        If m_node.Kind <> XPathNodeType.Attribute OrElse m_node.Position + 1 >= m_node.Parent.Attributes.Count Then Return False
        m_node = m_node.Parent.Attributes(m_node.Position + 1)
        Return True
    End Function

    Public Overrides Function MoveToFirstNamespace(ByVal namespaceScope As XPathNamespaceScope) As Boolean
        Return False
    End Function

    Public Overrides Function MoveToNextNamespace(ByVal namespaceScope As XPathNamespaceScope) As Boolean
        Return False
    End Function

    Public Overrides Function MoveToNext() As Boolean
        ' Attributes have no siblings on the child axis, and the root has none at all.
        If m_node.Kind = XPathNodeType.Attribute OrElse m_node.Parent Is Nothing OrElse m_node.Position + 1 >= m_node.Parent.Children.Count Then Return False
        m_node = m_node.Parent.Children(m_node.Position + 1)
        Return True
    End Function

    Public Overrides Function MoveToPrevious() As Boolean
        If m_node.Kind = XPathNodeType.Attribute OrElse m_node.Parent Is Nothing OrElse m_node.Position = 0 Then Return False
        m_node = m_node.Parent.Children(m_node.Position - 1)
        Return True
    End Function

    Public Overrides Function MoveToFirstChild() As Boolean
        ' Reading Children expands the node if it was not yet.
        If m_node.Kind = XPathNodeType.Attribute OrElse m_node.Children.Count = 0 Then Return False
        m_node = m_node.Children(0)
        Return True
    End Function

    Public Overrides Function MoveToParent() As Boolean
        If m_node.Parent Is Nothing Then Return False
        ' From an attribute this returns to the element that owns it.
        m_node = m_node.Parent
        Return True
    End Function

    Public Overrides Function MoveToId(ByVal id As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A namespace of Nothing means no namespace, as for the nodes of this tree.
    ''' </summary>
    Public Overrides Function GetAttribute(ByVal localName As String, ByVal namespaceURI As String) As String
        ' Every node reports String.Empty as its namespace, so Nothing must be turned into
        ' String.Empty before the base lookup compares them.
        Return MyBase.GetAttribute(localName, If(namespaceURI, String.Empty))
    End Function

    Public Overrides ReadOnly Property NameTable() As XmlNameTable
        Get
            Return m_names
        End Get
    End Property

    Public Overrides ReadOnly Property NodeType() As XPathNodeType
        Get
            Return m_node.Kind
        End Get
    End Property

    Public Overrides ReadOnly Property LocalName() As String
        Get
            Return m_node.Name
        End Get
    End Property

    ''' <summary>
    ''' No node has a prefix, so the qualified name is the local name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_node.Name
        End Get
    End Property

    Public Overrides ReadOnly Property NamespaceURI() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property Prefix() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property BaseURI() As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property IsEmptyElement() As Boolean
        Get
            ' An element with attributes but no children still counts as empty; one holding a
            ' simple value has a text child and does not.
            Return m_node.Kind = XPathNodeType.Element AndAlso m_node.Children.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' The text of the node: of an element, the text of everything below it.
    ''' </summary>
    Public Overrides ReadOnly Property Value() As String
        Get
            Return TextOf(m_node)
        End Get
    End Property

    ''' <summary>
    ''' Text and attribute nodes give their data as text; elements and the root join their
    ''' children's text recursively, leaving out attributes, so an array of the strings "a" and "b"
    ''' has the Value "ab".
    ''' </summary>
    Private Shared Function TextOf(ByVal node As Node) As String
        If node.Kind = XPathNodeType.Text OrElse node.Kind = XPathNodeType.Attribute Then
            Return PortalHelper.SafeCStr(node.Data, "")
        End If
        Dim text As New System.Text.StringBuilder
        For Each child As Node In node.Children
            text.Append(TextOf(child))
        Next
        Return text.ToString()
    End Function

    ''' <summary>
    ''' Iterates a list built beforehand; the position starts before the first entry, as
    ''' XPathNodeIterator requires.
    ''' </summary>
    Private Class NavigatorListIterator
        Inherits XPathNodeIterator

        Private m_list As List(Of XPathNavigator)
        Private m_position As Integer = -1

        Public Sub New(ByVal list As List(Of XPathNavigator))
            m_list = list
        End Sub

        Public Overrides Function Clone() As XPathNodeIterator
            ' The copy shares the list but keeps its own position, so moving one does not move the
            ' other.
            Dim copy As New NavigatorListIterator(m_list)
            copy.m_position = m_position
            Return copy
        End Function

        Public Overrides ReadOnly Property Current() As XPathNavigator
            Get
                ' Nothing before the first MoveNext and after the end.
                If m_position < 0 OrElse m_position >= m_list.Count Then Return Nothing
                Return m_list(m_position)
            End Get
        End Property

        Public Overrides ReadOnly Property CurrentPosition() As Integer
            Get
                ' One-based: 0 before the first MoveNext, 1 on the first entry.
                Return m_position + 1
            End Get
        End Property

        Public Overrides Function MoveNext() As Boolean
            If m_position + 1 >= m_list.Count Then Return False
            m_position += 1
            Return True
        End Function
    End Class

End Class
