Imports System.Globalization

''' <summary>
''' Base of every settings store of an item. Subclasses keep the values (FindSetting, SetSetting,
''' RemoveSetting, Clear, Items); the typed getters and setters here go through them.
''' </summary>
Public MustInherit Class PortalItemSettings
    Implements IPortalItemSettings

    Public Sub New()
    End Sub

    Public MustOverride Sub Clear() Implements IPortalItemSettings.Clear

    ''' <summary>
    ''' Returns whether the setting was found, with its raw value in Value; the typed getters below
    ''' pass only the name, so they search the inherited chain with a Nothing culture.
    ''' </summary>
    Public MustOverride Function FindSetting(ByVal Name As String, ByRef Value As Object, Optional ByVal Inherited As Boolean = True, Optional ByVal culture As CultureInfo = Nothing) As Boolean Implements IPortalItemSettings.FindSetting

    Public MustOverride Function SetSetting(ByVal Name As String, ByVal Value As Object, Optional ByVal culture As CultureInfo = Nothing) As Boolean Implements IPortalItemSettings.SetSetting

    Public MustOverride Sub RemoveSetting(ByVal Name As String, Optional ByVal culture As CultureInfo = Nothing) Implements IPortalItemSettings.RemoveSetting

    Public MustOverride ReadOnly Property Items(Optional ByVal Inherited As Boolean = True) As ICollection Implements IPortalItemSettings.Items

    ''' <summary>
    ''' Returns exactly what Items returns for the same flag; nothing here picks out the names.
    ''' </summary>
    Public ReadOnly Property SettingNames(ByVal Inherited As Boolean) As ICollection Implements IPortalItemSettings.SettingNames
        Get
            Return Items(Inherited)
        End Get
    End Property

    ''' <summary>
    ''' The Settings member of the interface gives only the item's own entries, never inherited
    ''' ones.
    ''' </summary>
    Private Function OwnSettingNames() As ICollection Implements IPortalItemSettings.Settings
        Return Items(False)
    End Function

    ''' <summary>
    ''' Numbers and flags are stored under the invariant culture.
    ''' </summary>
    Public Function SetSetting(ByVal Name As String, ByVal Value As Integer) As Boolean Implements IPortalItemSettings.SetSetting
        ' Hands the boxed value to the subclass's Object overload, with the invariant culture
        ' given explicitly.
        Return SetSetting(Name, CObj(Value), CultureInfo.InvariantCulture)
    End Function

    Public Function SetSetting(ByVal Name As String, ByVal Value As Boolean) As Boolean Implements IPortalItemSettings.SetSetting
        Return SetSetting(Name, CObj(Value), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A value that is found but does not convert also ends up as DefValue through SafeCInt; for
    ''' example, GetIntSetting("ImageWidth", 400) with no ImageWidth anywhere in the chain returns
    ''' 400.
    ''' </summary>
    Public Function GetIntSetting(ByVal Name As String, ByVal DefValue As Integer) As Integer Implements IPortalItemSettings.GetIntSetting
        Dim value As Object = Nothing
        If FindSetting(Name, value) Then Return PortalHelper.SafeCInt(value, DefValue)
        Return DefValue
    End Function

    ''' <summary>
    ''' Follows the same path as GetIntSetting, with SafeCDouble doing the conversion.
    ''' </summary>
    Public Function GetNumericSetting(ByVal Name As String, ByVal DefValue As Double) As Double Implements IPortalItemSettings.GetNumericSetting
        Dim value As Object = Nothing
        If FindSetting(Name, value) Then Return PortalHelper.SafeCDouble(value, DefValue)
        Return DefValue
    End Function

    ''' <summary>
    ''' True comes back as -1 (CInt(True)); callers use the result as a Boolean.
    ''' </summary>
    Public Function GetBooleanSetting(ByVal Name As String, Optional ByVal DefValue As Boolean = False) As Integer Implements IPortalItemSettings.GetBooleanSetting
        Dim value As Object = Nothing
        If FindSetting(Name, value) Then Return CInt(CBool(PortalHelper.SafeCBool(value, DefValue)))
        ' A missing setting also goes through CInt, so GetBooleanSetting("X", True) with nothing
        ' stored returns -1, and the default False gives 0.
        Return CInt(DefValue)
    End Function

    Public Function GetStringSetting(ByVal Name As String, Optional ByVal DefValue As String = "") As String Implements IPortalItemSettings.GetStringSetting
        Dim value As Object = Nothing
        ' The text is not looked up in a particular culture here; FindSetting's defaults decide
        ' which value is read.
        If FindSetting(Name, value) Then Return PortalHelper.SafeCStr(value, DefValue)
        Return DefValue
    End Function

    ''' <summary>
    ''' A setting needs a name; subclasses may rename or convert what they load.
    ''' </summary>
    Public Overridable Function CheckSetting(ByRef name As String, ByRef value As Object) As Boolean Implements IPortalItemSettings.CheckSetting
        ' Only the name is tested; VB compares Nothing as equal to "", so a Nothing name is
        ' rejected too, and any value passes.
        Return name <> ""
    End Function

End Class
