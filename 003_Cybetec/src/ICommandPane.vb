''' <summary>
''' Provides an interface for an object which act as a CommandPane. They receive CommandEvents containing commands
''' which were raised by the ui.
''' </summary>
Public Interface ICommandPane
    ''' <summary>
    ''' Handler signature for raising CommandEventArgs to a command pane.
    ''' </summary>
    Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    ''' <summary>
    ''' Is triggered when a command is raised by the ui.
    ''' </summary>
    ''' <param name="e">Contains the command</param>
    ''' <remarks></remarks>
    Sub OnCommand(e As CommandEventArgs)

    ''' <summary>
    ''' Raised by OnCommand, so containers can follow the commands of their panes.
    ''' </summary>
    Event Command As CommandEventHandler

    ''' <summary>
    ''' Represents a command which is send to POI aware objects by a ui object as response for a user interaction
    ''' </summary>
    ''' <remarks></remarks>
    Class CommandEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' Additional arguments which can be opterionally sent with a command.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_additionArguments As Object

        ''' <summary>
        ''' The context in which the command was raised
        ''' </summary>
        ''' <remarks></remarks>
        Private m_context As PortalData.DataContext

        ''' <summary>
        ''' The name of the command.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_commandName As String

        ''' <summary>
        ''' Set to true for success, false to fail
        ''' </summary>
        ''' <remarks></remarks>
        Private m_success As Boolean = True


        ''' <summary>
        ''' Additional arguments which can be opterionally sent with a command.
        ''' </summary>
        ''' <remarks></remarks>
        Property AdditionalArguments() As Object
            Get
                Return m_additionArguments
            End Get
            Set(value As Object)
                m_additionArguments = value
            End Set
        End Property

        ''' <summary>
        ''' The context in which the command was raised
        ''' </summary>
        ''' <remarks></remarks>
        Property Context() As PortalData.DataContext
            Get
                Return m_context
            End Get
            Set(value As PortalData.DataContext)
                m_context = value
            End Set
        End Property

        ''' <summary>
        ''' The name of the command.
        ''' </summary>
        ''' <remarks></remarks>
        Property CommandName() As String
            Get
                Return m_commandName
            End Get
            Set(value As String)
                m_commandName = value
            End Set
        End Property

        ''' <summary>
        ''' Set to true for success, false to fail
        ''' </summary>
        ''' <remarks></remarks>
        Property Success() As Boolean
            Get
                ' Every handler given the same instance shares this flag. Any of them can clear
                ' it, and nothing in this class sets it back to True.
                Return m_success
            End Get
            Set(value As Boolean)
                m_success = value
            End Set
        End Property

        ''' <summary>
        ''' actiontype becomes CommandName, and AdditionalArguments defaults to Nothing. Success is
        ''' not a parameter and starts as True, so a command counts as successful unless a handler
        ''' sets it to False.
        ''' </summary>
        Public Sub New(actiontype As String, context As PortalData.DataContext, Optional additionalArguments As Object = Nothing)
            Me.AdditionalArguments = additionalArguments
            Me.Context = context
            Me.CommandName = actiontype
        End Sub

    End Class

End Interface
