''' <summary>
''' Serializable dictionary that maps keys of any type to integer values.
''' </summary>
<Serializable()> _
Public Class PortalKeyMap
    Inherits Dictionary(Of Object, Integer)
End Class
