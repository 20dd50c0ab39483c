''' <summary>
''' Is used for controls which want to be interactively databound.
''' </summary>
''' <remarks></remarks>
Public Interface IDataPane
    Inherits ICommandPane

#Region "Constants and Helper functions"
    Delegate Sub ChangeEventHandler(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Flag values are powers of two so states can be combined: Edit Or Selected is 10.
    ''' </summary>
    <Serializable(), Flags()> _
    Enum ItemStates
        Normal = 1
        Edit = 2
        Add = 4
        Selected = 8
    End Enum

    ''' <summary>
    ''' Plain public fields that start as False. Handlers of OnSaveRequest set the fail flags to
    ''' report a failed validation or update.
    ''' </summary>
    Class SaveRequestArgs
        Public validating As Boolean

        Public failValidation As Boolean

        Public failUpdate As Boolean
    End Class
#End Region

#Region "Required Control Methods"
    ''' <summary>
    ''' Instructs the databound control to rebind its data. Some user control host
    ''' may call this to notify the active showing controls so that they may appropriately respond.
    ''' </summary>
    ''' <remarks></remarks>
    Sub DataBind()

    ''' <summary>
    ''' Instructs the databound control to rebind to its initial data. Some user control hosts may
    ''' call this to restore the user interface to an inital state.
    ''' </summary>
    ''' <remarks></remarks>
    Sub DataBindToDefault()

    ''' <summary>
    ''' The same SaveRequestArgs instance carries the results back to the caller.
    ''' </summary>
    Sub OnSaveRequest(sender As Object, e As SaveRequestArgs)

    Sub OnChange(sender As Object, e As EventArgs)

    Event Change As ChangeEventHandler

#End Region

#Region "Data Properties"
    Property DataField() As String
    Property Value() As Object
    ReadOnly Property ValueExists() As Boolean
    Property MinValue() As Object
    Property MaxValue() As Object
    Property DataType() As String

    Property Hide() As ItemStates
    Property ItemState() As ItemStates
    Property DataWriteable() As Boolean
    Property DataReadable() As Boolean
    Property Enabled() As Boolean
#End Region
End Interface
