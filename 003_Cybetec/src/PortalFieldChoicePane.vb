''' <summary>
''' Holds the option lists PortalValues_js.aspx writes out as script: a choice field with a
''' SharedValuesKey caches its list as CachedData under "ListData_" &amp; key.
''' </summary>
Public Class PortalFieldChoicePane

    Public Class CachedData
        ''' <summary>
        ''' The options, a ListItemCollection.
        ''' </summary>
        Public Data As Object

        Public Sub New(ByVal data As Object)
            Me.Data = data
        End Sub
    End Class

End Class
