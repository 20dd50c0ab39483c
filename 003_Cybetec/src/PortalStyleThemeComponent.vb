''' <summary>
''' The part of a pane a style is meant for. A style's Type and a theme's style references name
''' it in Styles.xml, so the member names are the words written there.
''' </summary>
Public Enum PortalStyleThemeComponent
    Pane
    Border
    Surround
    Layout
    Button
    Menu
    Tab
    Selected
    Alternate
End Enum
