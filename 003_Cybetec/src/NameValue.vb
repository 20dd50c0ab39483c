''' <summary>
''' Holds a name with a value of any type, and offers a shared in-place sort of an ArrayList of such
''' pairs, by value first and by name second.
''' </summary>
Public Class NameValue
    Implements INameable
    Implements IValueable

    Private m_name As String
    Private m_value As Object

    Sub New(ByVal name As String, ByVal value As Object)
        m_name = name
        m_value = value
    End Sub

    Public Property Name() As String Implements INameable.Name
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property
    Public Property Value() As Object Implements IValueable.Value
        Get
            Return m_value
        End Get
        Set(ByVal Value As Object)
            m_value = Value
        End Set
    End Property

    Private Class CompareValuesThenNames
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Comparer.Default compares through IComparable, so the values must be comparable with
            ' each other; for example the pairs ("b",1), ("a",1), ("c",0) sort to c, a, b. Every
            ' list element must be a NameValue or the casts throw.
            Dim tempCompare As Integer = System.Collections.Comparer.Default.Compare(CType(x, NameValue).Value, CType(y, NameValue).Value)
            If tempCompare = 0 Then
                tempCompare = System.Collections.Comparer.Default.Compare(CType(x, NameValue).Name, CType(y, NameValue).Name)
            End If
            Return tempCompare
        End Function
    End Class
    Public Shared Sub SortByValueThenName(ByVal list As ArrayList)
        list.Sort(New CompareValuesThenNames)
    End Sub
End Class
