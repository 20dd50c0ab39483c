''' <summary>
''' Which of its own admin fields a PortalPane adds to the list of its sub pane. The values are
''' bits, so a set is combined with Or and tested with And.
''' </summary>
<Flags()> _
Public Enum PortalFieldTypes
    Name = 1
    Title = 2
    PaneClass = 4
    PaneStyle = 8
    PaneSize = 16
    Security = 32
    Actions = 64

    All = Name Or Title Or PaneClass Or PaneStyle Or PaneSize Or Security Or Actions
End Enum
