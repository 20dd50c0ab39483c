''' <summary>
''' A pane whose look depends on the show mode its container hands down.
''' </summary>
Public Interface ISubLayoutPane

    ''' <summary>
    ''' SHOW_NORMAL is 0, so a show mode never set is the normal one. SHOW_ALL is no mode of its
    ''' own: it stands for all the others where a set of modes is asked for.
    ''' </summary>
    Enum ShowModeTypes
        SHOW_NORMAL = 0
        SHOW_LAYOUT = 1
        SHOW_DETAIL = 2
        SHOW_ALL = 3
    End Enum

    Property ShowMode() As ShowModeTypes

End Interface
