Imports System.Globalization

''' <summary>
''' Shared parts of the panes that implement IDataPane: the admin fields they have in common and
''' the item states (IDataPane.ItemStates) in which the pane is hidden, kept in the "Hide" setting.
''' </summary>
Public Class IDataPaneHelper
    Public Shared DataOptionsHide As New FieldDescriptor(FieldGroups.DataOptions, "Hide When", 50)

    ''' <summary>
    ''' Adds the Hide field; the data field and hint choices only when asked for, since some panes
    ''' add their own.
    ''' </summary>
    Public Shared Sub GetAdminFieldList(ByVal fields As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal includeDataField As Boolean, ByVal includeHint As Boolean)
        If includeDataField Then
            PortalData.DataCollection.CreateFieldSettingChoice(fields, item, "DataField", PortalFieldPane.DataGeneralDataField, context, False, False, True)
        End If
        fields.Add(New PortalFieldFlags(item, "Hide", DataOptionsHide, GetType(IDataPane.ItemStates)))
        If includeHint Then
            PortalData.DataCollection.CreateScriptableChoice(fields, item, "Hint", PortalFieldPane.DataOptionsHintText, context, False, Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' The states named in the Hide setting (e.g. "Edit,Add"); none when it is empty.
    ''' </summary>
    Public Shared Property Hide(ByVal item As IPortalItem) As IDataPane.ItemStates
        Get
            Dim names As String = item.Value("Hide")
            If names = "" Then Return 0
            Return CType([Enum].Parse(GetType(IDataPane.ItemStates), names, True), IDataPane.ItemStates)
        End Get
        Set(ByVal Value As IDataPane.ItemStates)
            item.ItemSettings.SetSetting("Hide", Value.ToString().Replace(" ", ""), CultureInfo.InvariantCulture)
        End Set
    End Property
End Class
