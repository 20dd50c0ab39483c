''' <summary>
''' A list of items, e.g. the items of a repository as a DataCollection holds them. Its enumerator
''' is an IPortalItemEnumerator.
''' </summary>
Public Class PortalItemCollection
    Inherits ArrayList

    Public Sub New(ByVal items As ICollection)
        MyBase.New(items)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New ItemEnumerator(MyBase.GetEnumerator())
    End Function

    Private Class ItemEnumerator
        Implements IPortalItemEnumerator

        Private m_inner As IEnumerator

        Public Sub New(ByVal inner As IEnumerator)
            m_inner = inner
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Return m_inner.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return m_inner.MoveNext()
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            m_inner.Reset()
        End Sub
    End Class
End Class
