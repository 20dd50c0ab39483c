Imports System.Data.SqlClient

''' <summary>
''' PortalAppDB under the name PortalItems and PortalUser use. They pass the name of a connection
''' string (or the string itself) instead of a SqlConnection; Nothing means the portal's own
''' database, the connection string named "Portal".
''' </summary>
Public Class PortalDB
    Inherits PortalAppDB

    Public Shared Function GetPortalSQLConnection(ByVal name As String) As SqlConnection
        If name = "" Then name = "Portal"
        Return GetSQLConnection(name, "")
    End Function

    Public Shared Shadows Function ExecuteDBCommand(ByVal sqlcommand As String, ByVal connectionName As String) As Integer
        Dim connection As SqlConnection = GetPortalSQLConnection(connectionName)
        Try
            Return PortalAppDB.ExecuteDBCommand(sqlcommand, connection)
        Finally
            connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' The reader opens its own connection, which Close closes again.
    ''' </summary>
    Public Class PortalDBReader
        Inherits PortalAppDB.DBReader

        Public Sub New(ByVal sqlcommand As String, ByVal connectionName As String)
            MyBase.New(sqlcommand, GetPortalSQLConnection(connectionName))
            closeOnFinalize = True
        End Sub
    End Class
End Class
