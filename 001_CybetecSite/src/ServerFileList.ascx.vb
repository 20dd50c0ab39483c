Imports System.Web.UI.WebControls

Public Class ServerFileList
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Both separators are trimmed so that paths built with "/" and with "\" compare and join the
    ''' same way.
    ''' </summary>
    Private Shared slashes() As Char = New Char() {"/"c, "\"c}

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        InitializeComponent()
        MyBase.OnInit(e)
    End Sub

    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Reads the array slot by slot in exactly the order SaveViewState writes it, so the two
    ''' methods must change together. Slot 0 holds the base state.
    ''' </summary>
    Protected Overrides Sub LoadViewState(ByVal viewstate As Object)
        Dim state() As Object = CType(viewstate, Object())
        MyBase.LoadViewState(state(0))
        AreaName = CStr(state(1))
        BaseResourceUrl = CStr(state(2))
        CurrentPath = CStr(state(3))
        SetNameMode = CType(state(4), SetNameModeTypes)
        ' Goes through the property setter, which also refills FilenameText.
        CurrentFileName = CStr(state(5))
        Clipboard = CType(state(6), String())
        Cutting = CBool(state(7))
        ClipboardBase = CStr(state(8))
        FileListCount = CInt(state(9))
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' An upper bound of 9 gives ten slots, indexed 0 to 9.
        Dim state(9) As Object
        state(0) = MyBase.SaveViewState()
        state(1) = AreaName
        state(2) = BaseResourceUrl
        state(3) = CurrentPath
        state(4) = SetNameMode
        state(5) = CurrentFileName
        state(6) = Clipboard
        state(7) = Cutting
        state(8) = ClipboardBase
        state(9) = FileListCount
        Return state
    End Function

End Class
