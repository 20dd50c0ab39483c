' Supplies the SQL Server specifics for the shared dataset repository: the SqlClient provider
' factory and name, and a fill context that the base obtains through CreateFillDataContext. The
' context sends SqlDataAdapter row events on to the base handlers. When items are not wanted, it
' wraps each fill in SET FMTONLY so the server returns column metadata without rows. On insert it
' reads the identity key back: PrepareForInsert records the key column, PrepareCommand appends a
' SCOPE_IDENTITY select with an output parameter, and RetrieveValues copies that output into the
' row.
Imports System.Data.SqlClient

Public Class PortalItemRepositoryDatasetSQL

    Inherits PortalItemRepositoryDatasetCommon

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property ProviderFactory As System.Data.Common.DbProviderFactory
        Get
            Return System.Data.SqlClient.SqlClientFactory.Instance
        End Get
    End Property


    Public Overrides ReadOnly Property ProviderName As String
        Get
            Return "System.Data.SqlClient"
        End Get
    End Property

    Protected Overrides Function CreateFillDataContext() As PortalItemRepositoryDatasetCommon.FillDataContext
        Return New SQLFillDataContext(Me)
    End Function

    Protected Class SQLFillDataContext
        Inherits PortalItemRepositoryDatasetCommon.FillDataContext

        Public Sub New(ByVal rep As PortalItemRepositoryDatasetCommon)
            MyBase.New(rep)
        End Sub

        Public Overrides Property Adapter As System.Data.Common.DbDataAdapter
            Set(ByVal value As System.Data.Common.DbDataAdapter)
                ' The handlers take the SqlClient event argument types, so the adapter is handled
                ' as a SqlDataAdapter before subscribing; handlers are attached on every
                ' assignment of this property.
                Dim sqlAdapter As SqlDataAdapter = value
                AddHandler sqlAdapter.RowUpdated, AddressOf Me.OnRowUpdated
                AddHandler sqlAdapter.RowUpdating, AddressOf Me.OnRowUpdating

                Me.m_adapter = value
            End Set
            Get
                Return Me.m_adapter
            End Get
        End Property

        ''' <summary>
        ''' Typed wrappers let the SqlClient event signatures bind while the shared logic stays in
        ''' the base handlers.
        ''' </summary>
        Protected Sub OnRowUpdating(ByVal sender As Object, ByVal args As SqlRowUpdatingEventArgs)
            MyBase.OnRowUpdating(sender, args)
        End Sub
        Protected Sub OnRowUpdated(ByVal sender As Object, ByVal args As SqlRowUpdatedEventArgs)
            MyBase.OnRowUpdated(sender, args)
        End Sub

        Public Overrides Sub PreFill(ByVal type As PortalItemRepositoryDatasetCommon.StatementType)
            ' With NoItems, FMTONLY makes the following select return only column metadata, so the
            ' dataset gets its schema without loading rows; PostFill turns it off again on the
            ' same connection.
            If (Me.Options.Flags And RepositoryBuildFlags.NoItems) <> 0 Then


                Dim cmd As New SqlCommand("SET FMTONLY ON", Me.Connection)
                cmd.ExecuteNonQuery()
            End If

            MyBase.PreFill(type)
        End Sub
        Public Overrides Sub PostFill(ByVal type As PortalItemRepositoryDatasetCommon.StatementType)
            MyBase.PostFill(type)

            ' Runs after the base fill so the connection returns to normal execution before any
            ' later command uses it.
            If (Me.Options.Flags And RepositoryBuildFlags.NoItems) <> 0 Then

                Dim cmd As New SqlCommand("SET FMTONLY OFF", Me.Connection)
                cmd.ExecuteNonQuery()

            End If

        End Sub

        ''' <summary>
        ''' The key column name comes from PrepareForInsert; the output parameter is created once,
        ''' on the first insert command prepared, and RetrieveValues reads it.
        ''' </summary>
        Protected m_insertPrimaryKey As String = Nothing
        Protected m_insertPrimaryKeyParameter As SqlParameter = Nothing

        Overrides ReadOnly Property CanKeyUpdateOnInsert As Boolean
            Get
                Dim b As Boolean = True
                Return b
            End Get
        End Property

        Public Overrides Sub PrepareForInsert(ByVal insertCommand As System.Data.Common.DbCommand, ByVal primaryKey As String)
            m_insertPrimaryKey = primaryKey
        End Sub


        Protected Overrides Sub PrepareCommand(ByVal type As PortalItemRepositoryDatasetCommon.StatementType, ByVal cmd As System.Data.Common.DbCommand, ByVal row As System.Data.DataRow)
            ' Only the first insert command is extended; later calls find the stored parameter and
            ' leave the text alone. Example: "INSERT INTO T (...) VALUES (...)" becomes "INSERT
            ' INTO T (...) VALUES (...) SELECT @savednewID=SCOPE_IDENTITY()", so the identity
            ' created in that scope lands in the output parameter.
            If type = StatementType.Insert AndAlso m_insertPrimaryKeyParameter Is Nothing AndAlso Not String.IsNullOrEmpty(m_insertPrimaryKey) Then
                Dim append As String = " SELECT @savednewID=SCOPE_IDENTITY()"
                cmd.CommandText = cmd.CommandText & append

                m_insertPrimaryKeyParameter = New SqlParameter("@savednewID", SqlDbType.Int, 4, ParameterDirection.Output, True, 0, 0, m_insertPrimaryKey, DataRowVersion.Current, Nothing)
                cmd.Parameters.Add(m_insertPrimaryKeyParameter)
            End If

            MyBase.PrepareCommand(type, cmd, row)
        End Sub

        Protected Overrides Sub RetrieveValues(ByVal type As PortalItemRepositoryDatasetCommon.StatementType, ByVal cmd As System.Data.Common.DbCommand, ByVal row As System.Data.DataRow)
            ' Writes the server-assigned id into the row's key column before the base retrieval
            ' runs, so the DataRow holds the new key.
            If type = StatementType.Insert AndAlso Not m_insertPrimaryKeyParameter Is Nothing Then
                row(m_insertPrimaryKey) = m_insertPrimaryKeyParameter.Value
            End If
            MyBase.RetrieveValues(type, cmd, row)

        End Sub

    End Class

End Class
