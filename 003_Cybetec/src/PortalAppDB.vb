' Shared helpers that resolve configured connection strings, list the tables, procedures, data
' types and procedure parameters a database connection exposes, and run plain SQL against SQL
' Server. The listing functions read ADO.NET schema collections through GetSchema and build
' positional restriction arrays from the provider's Restrictions collection. They turn the rows
' into sorted DBItemInfo records and store the arrays in context.Site.InstanceCache under keys
' that contain the connection string, so a later call with the same key skips the database.
' AvailableTables, AvailableProcedures and AvailableProcedureParams open a closed connection
' themselves and close it again, but leave an already open one open. TypeMap links .NET types and
' DbType values in both directions, and the first matching entry wins. ExecuteDBCommand and
' DBReader fall back to the "Portal" connection string when no connection is supplied, and they
' close only connections they created.
Imports System
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.Configuration
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.CodeDom.Compiler
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.Common

Imports Cybetec.Portal
Imports Cybetec.PortalHelper
Imports Cybetec.PortalTrace
Imports Cybetec.PortalData

''' <summary>
''' Holds only shared members and nested types, so every method is called on the class itself, and
''' cached results are shared through the DataContext passed in rather than through instance state.
''' </summary>
Public Class PortalAppDB


#Region " Types and definitions "

    ''' <summary>
    ''' Flags set by AvailableMethods: a value of 3 means the provider lists both a Tables and a
    ''' Procedures schema collection, and 0 means it lists neither or that the lookup failed.
    ''' </summary>
    <Flags()> _
    Enum DBMethods
        Tables = 1
        Procedures = 2
    End Enum

    ''' <summary>
    ''' One schema item (table, procedure, data type or parameter) plus the parameter settings
    ''' needed to rebuild a DbParameter; arrays of it are what the listing functions cache and
    ''' return.
    ''' </summary>
    Class DBItemInfo
        Inherits Object
        Implements IComparable

        Public Owner As String
        Public Name As String
        ''' <summary>
        ''' Holds the table type, the routine type or a .NET type name, depending on which function
        ''' built the item; it is the first sort key in CompareTo.
        ''' </summary>
        Public Type As String

        Public DBType As System.Data.DbType
        Public Size As Integer
        Public Direction As System.Data.ParameterDirection
        ''' <summary>
        ''' Defaults to True for items built from schema rows; the DbParameter constructor
        ''' overwrites it with SourceColumnNullMapping.
        ''' </summary>
        Public IsNullable As Boolean = True
        Public Precision As Byte
        Public Scale As Byte
        Public SourceColumn As String
        Public SourceVersion As System.Data.DataRowVersion

        Public Sub New(ByVal owner As String, ByVal name As String, ByVal type As String)
            Me.Owner = owner
            Me.Name = name
            Me.Type = type
        End Sub

        ''' <summary>
        ''' Copies the provider-neutral settings of a derived parameter so it can be cached and
        ''' later rebuilt by CreateParam; Owner and Type stay Nothing.
        ''' </summary>
        Public Sub New(ByVal param As System.Data.Common.DbParameter)
            Name = param.ParameterName
            DBType = param.DbType
            Size = param.Size
            Direction = param.Direction
            SourceColumn = param.SourceColumn
            SourceVersion = param.SourceVersion
            IsNullable = param.SourceColumnNullMapping
        End Sub

        ''' <summary>
        ''' Rebuilds a parameter for any provider from the stored settings; value defaults to
        ''' Nothing, so callers either pass the value here or set it on the returned object.
        ''' </summary>
        Public Function CreateParam(ByVal factory As System.Data.Common.DbProviderFactory, Optional ByVal value As Object = Nothing) As System.Data.Common.DbParameter
            Dim param As System.Data.Common.DbParameter = factory.CreateParameter()
            param.ParameterName = Name
            param.DbType = DBType
            param.Direction = Direction
            param.Size = Size
            param.SourceColumnNullMapping = IsNullable
            param.SourceColumn = SourceColumn
            param.SourceVersion = SourceVersion
            param.Value = value
            Return param
        End Function

        ''' <summary>
        ''' Sort order is Type, then Owner, then Name, so a sorted table list puts all items of one
        ''' table type together, e.g. every "BASE TABLE" before any "VIEW". Any other object is
        ''' compared against Name alone, which lets an item be compared with a plain name.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim result As Integer = 0
            If TypeOf (obj) Is DBItemInfo Then
                Dim param As DBItemInfo = CType(obj, DBItemInfo)

                result = SafeCompare(Type, param.Type, False)
                If result <> 0 Then
                    Return result
                End If

                result = SafeCompare(Owner, param.Owner, False)
                If result <> 0 Then
                    Return result
                End If

                result = SafeCompare(Name, param.Name, False)
                Return result

            End If
            Return SafeCompare(Name, obj, False)
        End Function

    End Class

    ''' <summary>
    ''' Pairs one .NET type with one DbType; several entries share a .NET type, so the table is not
    ''' a one-to-one map.
    ''' </summary>
    Private Class TypeToDBTypeMapEntry
        Public type As System.Type
        Public dbtype As System.Data.DbType
        Public Sub New(ByVal t As System.Type, ByVal dt As System.Data.DbType)
            type = t
            dbtype = dt
        End Sub
    End Class

    ''' <summary>
    ''' Order matters because lookups take the first match: Double maps to DbType.Double (not
    ''' Currency or VarNumeric), String to DbType.String and DateTime to DbType.DateTime, while
    ''' DbType.Currency still maps back to Double.
    ''' </summary>
    Private Shared TypeMap As TypeToDBTypeMapEntry() = {New TypeToDBTypeMapEntry(GetType(Byte()), DbType.Binary), _
                                                        New TypeToDBTypeMapEntry(GetType(Boolean), DbType.Boolean), _
                                                        New TypeToDBTypeMapEntry(GetType(Byte), DbType.Byte), _
                                                        New TypeToDBTypeMapEntry(GetType(Double), DbType.Double), _
                                                        New TypeToDBTypeMapEntry(GetType(Single), DbType.Single), _
                                                        New TypeToDBTypeMapEntry(GetType(Double), DbType.Currency), _
                                                        New TypeToDBTypeMapEntry(GetType(DateTime), DbType.DateTime), _
                                                        New TypeToDBTypeMapEntry(GetType(DateTime), DbType.Date), _
                                                        New TypeToDBTypeMapEntry(GetType(Decimal), DbType.Decimal), _
                                                        New TypeToDBTypeMapEntry(GetType(Guid), DbType.Guid), _
                                                        New TypeToDBTypeMapEntry(GetType(Int16), DbType.Int16), _
                                                        New TypeToDBTypeMapEntry(GetType(Int32), DbType.Int32), _
                                                        New TypeToDBTypeMapEntry(GetType(Int64), DbType.Int64), _
                                                        New TypeToDBTypeMapEntry(GetType(Object), DbType.Object), _
                                                        New TypeToDBTypeMapEntry(GetType(SByte), DbType.SByte), _
                                                        New TypeToDBTypeMapEntry(GetType(String), DbType.String), _
                                                        New TypeToDBTypeMapEntry(GetType(String), DbType.StringFixedLength), _
                                                        New TypeToDBTypeMapEntry(GetType(DateTime), DbType.Time), _
                                                        New TypeToDBTypeMapEntry(GetType(UInt16), DbType.UInt16), _
                                                        New TypeToDBTypeMapEntry(GetType(UInt32), DbType.UInt32), _
                                                        New TypeToDBTypeMapEntry(GetType(UInt64), DbType.UInt64), _
                                                        New TypeToDBTypeMapEntry(GetType(Double), DbType.VarNumeric), _
                                                        New TypeToDBTypeMapEntry(GetType(String), DbType.AnsiString), _
                                                        New TypeToDBTypeMapEntry(GetType(String), DbType.AnsiStringFixedLength), _
                                                        New TypeToDBTypeMapEntry(GetType(String), DbType.Xml)}

#End Region

    ''' <summary>
    ''' The lookup order gives connectionStrings entries priority over the app setting, e.g. with
    ''' both a "Portal" entry and a "PortalConnectionString" setting defined, the connectionStrings
    ''' entry is used. An empty spec is returned unchanged without reading configuration.
    ''' </summary>
    Public Shared Function GetConnectionString(ByVal connectionStringSpec As String, ByVal provider As String) As String
        Dim result As String = connectionStringSpec
        If connectionStringSpec <> "" Then
            Dim appSettingValue As String = ConfigurationManager.AppSettings(connectionStringSpec & "ConnectionString")
            If appSettingValue IsNot Nothing Then
                result = appSettingValue
            End If
            Dim setting As ConnectionStringSettings
            For Each setting In ConfigurationManager.ConnectionStrings
                ' Names are matched ignoring case, and the last matching entry wins. If nothing
                ' matches, the "<spec>ConnectionString" app setting, else the spec, is returned.
                If String.Compare(setting.Name, connectionStringSpec, True) = 0 Then
                    result = setting.ConnectionString
                End If
            Next
        End If


        Return result
    End Function


    ''' <summary>
    ''' Returns an unopened SqlConnection; when the name matches nothing in configuration, the name
    ''' itself becomes the connection string, so a literal connection string can be passed directly.
    ''' </summary>
    Public Shared Function GetSQLConnection(ByVal databaseName As String, ByVal provider As String) As System.Data.SqlClient.SqlConnection
        Dim sqlConnection As New SqlConnection
        sqlConnection.ConnectionString = GetConnectionString(databaseName, provider)
        Return sqlConnection
    End Function

    ''' <summary>
    ''' Lists the names GetConnectionString can resolve: every connectionStrings name, then every
    ''' app setting key ending in "ConnectionString" with that 16-character suffix removed, e.g.
    ''' "OrdersConnectionString" gives "Orders". Duplicates are kept, and the result is a String
    ''' array.
    ''' </summary>
    Public Shared Function AvailableConnectionStrings(ByVal context As PortalData.DataContext, ByVal provider As String) As IList
        Dim filteredList As New ArrayList()
        Dim setting As ConnectionStringSettings
        For Each setting In ConfigurationManager.ConnectionStrings
            filteredList.Add(setting.Name)
        Next

        Dim foundKey As String
        For Each foundKey In ConfigurationManager.AppSettings.Keys
            If Right(foundKey, 16) = "ConnectionString" Then
                filteredList.Add(foundKey.Substring(0, foundKey.Length - 16))
            End If
        Next

        Return filteredList.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Providers name schema columns differently, so callers pass alternatives in order of
    ''' preference; the first column present in the row's table supplies the value, and defaultValue
    ''' is returned when none exists.
    ''' </summary>
    Public Shared Function FindSchemaColumn(ByVal row As DataRow, ByVal columnChoices() As String, Optional ByVal defaultValue As Object = Nothing) As Object
        Dim columnChoice As String
        For Each columnChoice In columnChoices
            If row.Table.Columns.Contains(columnChoice) Then
                Return row(columnChoice)
            End If
        Next
        Return defaultValue
    End Function

    Public Shared Function AvailableTables(ByVal connection As System.Data.Common.DbConnection, ByVal context As PortalData.DataContext, ByVal filterSchema As String) As DBItemInfo()
        ' The key includes the connection string and the schema filter, so each database and
        ' filter combination is cached separately.
        Dim cachekey As String = "AppDB_Tables_" & connection.ConnectionString & "_" & SafeCStr(filterSchema, "", Nothing)

        Dim result As DBItemInfo() = CType(context.Site.InstanceCache(cachekey), DBItemInfo())

        ' Only a missing cache entry triggers a fetch; a cached empty array counts as a result and
        ' is returned as is.
        If (result Is Nothing) Then
            Try

                Dim tables As New ArrayList()
                Dim closeConnectionAfterFetch As Boolean = False


                ' The connection is opened only if needed, and this is remembered so the Finally
                ' below closes only a connection opened here.
                If Not connection.State = ConnectionState.Open Then

                    closeConnectionAfterFetch = True
                    connection.Open()

                End If

                Try
                    Dim schemaInfo As DataTable
                    ' GetSchema restrictions are positional, so one slot is built for each
                    ' restriction the provider declares for Tables. Only the schema or owner slot
                    ' is filled, and a Nothing slot leaves that position unrestricted, e.g.
                    ' restrictions catalog, owner, table, type with filter "dbo" give {Nothing,
                    ' "dbo", Nothing, Nothing}.
                    If filterSchema <> "" Then
                        Dim restrictionNames() As String = AvailableRestrictions(connection, "Tables")
                        Dim restrictions As New List(Of String)

                        Dim i As Integer
                        For i = 0 To restrictionNames.Length - 1
                            Dim rv As String = Nothing

                            Select Case restrictionNames(i).ToLower
                                Case "specific_schema", "owner"
                                    rv = filterSchema
                            End Select

                            restrictions.Add(rv)

                        Next
                        schemaInfo = connection.GetSchema("Tables", restrictions.ToArray)
                    Else

                        schemaInfo = connection.GetSchema("Tables")
                    End If

                    Dim row As DataRow
                    For Each row In schemaInfo.Rows
                        Dim tableType As String = SafeCStr(FindSchemaColumn(row, {"table_type", "type"}), Nothing, Nothing)
                        ' Rows whose type begins with "system" in any letter case, such as "SYSTEM
                        ' TABLE", are dropped; rows without a type are kept.
                        If tableType Is Nothing OrElse Not tableType.StartsWith("system", True, System.Globalization.CultureInfo.InvariantCulture) Then
                            Dim schemaName As String = SafeCStr(FindSchemaColumn(row, {"table_schema", "owner"}), Nothing, Nothing)
                            Dim tableName As String = SafeCStr(FindSchemaColumn(row, {"table_name", "name"}), Nothing, Nothing)
                            tables.Add(New DBItemInfo(schemaName, tableName, tableType))
                        End If
                    Next

                    ' Sorting uses DBItemInfo.CompareTo, so items come out grouped by type, then
                    ' owner, then name.
                    tables.Sort()


                Finally
                    If closeConnectionAfterFetch Then
                        connection.Close()
                    End If
                End Try

                result = tables.ToArray(GetType(DBItemInfo))

            Catch ex As Exception
                ' Any failure, including a failed Open, yields an empty array.
                result = New DBItemInfo() {}
            Finally
                ' Runs on success and failure alike, so the empty array from a failed fetch is
                ' cached too, and later calls with the same key return it without retrying.
                context.Site.InstanceCache.Add(cachekey, result)
            End Try

        End If
        Return result
    End Function

    ''' <summary>
    ''' Works like AvailableTables for the Procedures collection, with trace points at entry, after
    ''' connecting, after the schema fetch and for the final count.
    ''' </summary>
    Public Shared Function AvailableProcedures(ByVal connection As System.Data.Common.DbConnection, ByVal context As PortalData.DataContext, ByVal filterSchema As String) As DBItemInfo()
        Dim cachekey As String = "AppDB_Procedures_" & connection.ConnectionString & "_" & SafeCStr(filterSchema, "", Nothing)
        Dim result As DBItemInfo() = CType(context.Site.InstanceCache(cachekey), DBItemInfo())

        If (result Is Nothing) Then
            PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "AvailableProcedures", "In", Nothing, Nothing)

            Try

                Dim procs As New List(Of DBItemInfo)()
                Dim closeConnectionAfterFetch As Boolean = False
                If Not connection.State = ConnectionState.Open Then
                    closeConnectionAfterFetch = True
                    connection.Open()
                End If

                PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "AvailableProcedures", "Connected", Nothing, Nothing)


                Try
                    Dim schemaInfo As DataTable
                    If filterSchema <> "" Then
                        Dim restrictionNames() As String = AvailableRestrictions(connection, "Procedures")
                        Dim restrictions As New List(Of String)

                        Dim i As Integer
                        For i = 0 To restrictionNames.Length - 1
                            Dim rv As String = Nothing

                            Select Case restrictionNames(i).ToLower
                                Case "specific_schema", "owner"
                                    rv = filterSchema
                            End Select


                            restrictions.Add(rv)

                        Next
                        schemaInfo = connection.GetSchema("Procedures", restrictions.ToArray)
                    Else

                        schemaInfo = connection.GetSchema("Procedures")
                    End If

                    PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "AvailableProcedures", "HaveSchema", schemaInfo.Rows.Count, Nothing)

                    Dim row As DataRow
                    For Each row In schemaInfo.Rows
                        ' When the provider has no routine type column, the type defaults to
                        ' "Procedure" so the row is kept; rows whose type is missing or starts
                        ' with "system" are skipped, as are rows with no name.
                        Dim procType As String = SafeCStr(FindSchemaColumn(row, {"routine_type", "type"}, "Procedure"), Nothing, Nothing)
                        If Not procType Is Nothing AndAlso Not procType.StartsWith("system", True, System.Globalization.CultureInfo.InvariantCulture) Then
                            Dim owner As String = SafeCStr(FindSchemaColumn(row, {"routine_schema", "owner"}), Nothing, Nothing)
                            Dim objectName As String = SafeCStr(FindSchemaColumn(row, {"routine_name", "object_name"}), Nothing, Nothing)
                            If Not objectName Is Nothing Then
                                procs.Add(New DBItemInfo(owner, objectName, procType))
                            End If
                        End If
                    Next

                    PortalTrace.Current.Trace(PortalTrace.TraceTypeInfo, "AvailableProcedures", "FinalCount", procs.Count, Nothing)

                Finally
                    If closeConnectionAfterFetch Then
                        connection.Close()
                    End If
                End Try

                ' Sorting happens after the connection is closed; the order is type, owner, name.
                procs.Sort()
                result = procs.ToArray()

            Catch ex As Exception
                ' As in AvailableTables, the Finally below caches the empty array from a failure.
                result = New DBItemInfo() {}

            Finally
                context.Site.InstanceCache.Add(cachekey, result)
            End Try

        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the restriction names declared for one collection, in the order the Restrictions
    ''' rows appear; the callers use that order as positions in the restriction array passed to
    ''' GetSchema. The collection name must match exactly, and an unknown collection gives an empty
    ''' array.
    ''' </summary>
    Public Shared Function AvailableRestrictions(ByVal connection As System.Data.Common.DbConnection, ByVal collectionName As String) As String()
        Dim schema As DataTable = connection.GetSchema("Restrictions")
        Dim rv As New List(Of String)
        Dim row As DataRow
        For Each row In schema.Rows
            If row("CollectionName") = collectionName Then
                rv.Add(row("RestrictionName"))
            End If
        Next
        Return rv.ToArray()
    End Function


    ''' <summary>
    ''' Lists the provider's data types, with TypeName as Name and the .NET type name as Type. The
    ''' connection is used as given and is not opened here.
    ''' </summary>
    Public Shared Function AvailableTypes(ByVal connection As System.Data.Common.DbConnection, ByVal context As PortalData.DataContext) As DBItemInfo()
        Dim cachekey As String = "AppDB_Types_" & connection.ConnectionString
        Dim result As DBItemInfo() = CType(context.Site.InstanceCache(cachekey), DBItemInfo())

        If (result Is Nothing) Then
            Dim types As New List(Of DBItemInfo)()
            Try


                Dim schemaInfo As DataTable = connection.GetSchema("DataTypes")
                Dim row As DataRow
                For Each row In schemaInfo.Rows
                    Dim item As New DBItemInfo(Nothing, CStr(row("TypeName")), CStr(row("DataType")))
                    ' DataType holds a .NET type name, so the String overload applies; e.g.
                    ' "System.Int64" gives DbType.Int64, while a name not in TypeMap gives
                    ' DbType.String.
                    item.DBType = PortalAppDB.TypeToDBType(row("DataType"))
                    types.Add(item)
                Next

            Catch ex As Exception
            Finally
                ' Runs even after an exception, so whatever rows were collected, possibly none,
                ' are cached and returned.
                result = types.ToArray()
                context.Site.InstanceCache.Add(cachekey, result)
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reports which of the Tables and Procedures collections the provider's metadata lists,
    ''' caching the flags per connection string.
    ''' </summary>
    Public Shared Function AvailableMethods(ByVal connection As System.Data.Common.DbConnection, ByVal context As PortalData.DataContext) As DBMethods
        Dim cachekey As String = "AppDB_Methods_" & connection.ConnectionString
        Dim v As Object = context.Site.InstanceCache(cachekey)

        If v Is Nothing Then
            ' Starts at 0, so a failed GetSchema call still caches and returns an empty flag set.
            v = 0
            Try

                ' GetSchema without arguments returns the MetaDataCollections table, whose
                ' CollectionName column names each collection the provider supports.
                Dim schemaInfo As DataTable = connection.GetSchema()
                For Each row As DataRow In schemaInfo.Rows
                    If row("CollectionName") = "Tables" Then
                        v = v Or DBMethods.Tables
                    ElseIf row("CollectionName") = "Procedures" Then
                        v = v Or DBMethods.Procedures
                    End If
                Next

            Catch ex As Exception
            End Try
            context.Site.InstanceCache.Add(cachekey, v)
        End If
        Return CType(v, DBMethods)

    End Function


    ''' <summary>
    ''' Maps a .NET type name to a DbType by comparing it with each entry's FullName; e.g.
    ''' "System.Byte[]" gives Binary and "System.Double" gives Double. The prefix check ignores case
    ''' but the name match does not, so "system.int32" falls through to DbType.String, as does any
    ''' name outside the System namespace.
    ''' </summary>
    Public Shared Function TypeToDBType(ByVal type As String) As System.Data.DbType
        If type.StartsWith("System.", True, System.Globalization.CultureInfo.InvariantCulture) Then
            Dim entry As TypeToDBTypeMapEntry
            For Each entry In TypeMap
                If entry.type.FullName = type Then
                    Return entry.dbtype
                End If
            Next
        End If
        Return Data.DbType.String
    End Function

    ''' <summary>
    ''' Matches the exact Type object, so a derived type or a Nullable type finds no entry and gets
    ''' DbType.String.
    ''' </summary>
    Public Shared Function TypeToDBType(ByVal type As System.Type) As System.Data.DbType
        Dim entry As TypeToDBTypeMapEntry
        For Each entry In TypeMap
            If entry.type Is type Then
                Return entry.dbtype
            End If
        Next
        Return Data.DbType.String
    End Function

    ''' <summary>
    ''' Reverse lookup: each DbType appears once in TypeMap, so the result is unique, and a DbType
    ''' not listed, such as DateTimeOffset, gets String.
    ''' </summary>
    Public Shared Function DBTypeToType(ByVal dbtype As DbType) As Type
        Dim entry As TypeToDBTypeMapEntry
        For Each entry In TypeMap
            If entry.dbtype = dbtype Then
                Return entry.type
            End If
        Next
        Return GetType(String)
    End Function


    ''' <summary>
    ''' Describes a procedure's parameters from the ProcedureParameters schema collection, for any
    ''' provider. Success is cached per schema, procedure and connection string. On any exception
    ''' the connection is closed if it was opened here, and Nothing is returned without caching, so
    ''' the next call tries again.
    ''' </summary>
    Public Shared Function AvailableProcedureParams(ByVal connection As System.Data.Common.DbConnection, ByVal schema As String, ByVal procName As String, ByVal context As PortalData.DataContext) As DBItemInfo()
        Dim cachekey As String = "AppDB_ProcedureParams_(" & schema & ")(" & procName & ")" & connection.ConnectionString
        Dim result As DBItemInfo() = CType(context.Site.InstanceCache(cachekey), DBItemInfo())

        If (result Is Nothing) Then
            Dim closeConnectionAfterFetch As Boolean = False
            Try

                Dim params As New List(Of DBItemInfo)()
                If Not connection.State = ConnectionState.Open Then
                    closeConnectionAfterFetch = True
                    connection.Open()
                End If

                ' Fills the schema or owner slot with schema and the name slot with procName; the
                ' other positions stay Nothing and do not restrict.
                Dim restrictionNames() As String = AvailableRestrictions(connection, "ProcedureParameters")
                Dim restrictions As New List(Of String)

                Dim i As Integer
                For i = 0 To restrictionNames.Length - 1
                    Dim rv As String = Nothing

                    Select Case restrictionNames(i).ToLower
                        Case "specific_schema", "owner"
                            rv = schema
                        Case "specific_name", "objectname", "name"
                            rv = procName
                    End Select


                    restrictions.Add(rv)

                Next

                Dim schemaInfo As DataTable = connection.GetSchema("ProcedureParameters", restrictions.ToArray)

                Dim param As DataRow
                For Each param In schemaInfo.Rows
                    ' A SqlClient parameter serves only as a holder for the common DbParameter
                    ' settings, which are then copied into a DBItemInfo.
                    Dim paramInfo As System.Data.Common.DbParameter = System.Data.SqlClient.SqlClientFactory.Instance.CreateParameter


                    ' Find the direction of the parameter.

                    Dim direction As String = SafeCStr(FindSchemaColumn(param, {"parameter_mode", "in_out"}), Nothing, Nothing)
                    ' Without a mode column the new parameter keeps its default direction; with
                    ' one, only the exact values "IN", "OUT" and "INOUT" change it, and any other
                    ' value leaves Input.
                    If Not direction Is Nothing Then

                        paramInfo.Direction = ParameterDirection.Input

                        Select Case direction
                            Case "IN"
                                paramInfo.Direction = ParameterDirection.Input
                            Case "OUT"
                                paramInfo.Direction = ParameterDirection.Output
                            Case "INOUT"
                                paramInfo.Direction = ParameterDirection.InputOutput
                        End Select
                    End If

                    ' Find the name
                    paramInfo.ParameterName = SafeCStr(FindSchemaColumn(param, {"parameter_name", "argument_name"}), Nothing, Nothing)

                    ' Find the return value.
                    Dim isResult As Boolean = SafeCBool(FindSchemaColumn(param, {"IS_RESULT"}), False)
                    ' A result row overrides the direction and name read above, so the return
                    ' value always appears under the fixed name "Return Value".
                    If isResult Then
                        paramInfo.Direction = ParameterDirection.ReturnValue
                        paramInfo.ParameterName = "Return Value"
                    End If

                    ' figure out the database type
                    Dim typeName As String = SafeCStr(FindSchemaColumn(param, {"data_type"}), Nothing, Nothing)
                    ' The type name is matched exactly against the provider's TypeName values, and
                    ' without a match the parameter stays DbType.String; without a data_type
                    ' column the DbType is left as the new parameter had it.
                    If Not typeName Is Nothing Then
                        paramInfo.DbType = DbType.String

                        Dim typeItem As DBItemInfo

                        ' AvailableTypes is called for every row, but after its first call it
                        ' returns the cached array.
                        For Each typeItem In AvailableTypes(connection, context)
                            If typeItem.Name = typeName Then
                                paramInfo.DbType = typeItem.DBType
                                Exit For
                            End If
                        Next

                    End If

                    ' Only character lengths are read; parameters without such a column get -1,
                    ' the fallback passed here, as their size.
                    paramInfo.Size = SafeCInt(FindSchemaColumn(param, {"character_maximum_length", "char_length"}), -1)

                    params.Add(New DBItemInfo(paramInfo))


                Next

                ' The connection is closed here and again in the Catch rather than in a Finally,
                ' so both paths release a connection opened by this call.
                If closeConnectionAfterFetch Then
                    connection.Close()
                End If

                result = params.ToArray()
                context.Site.InstanceCache.Add(cachekey, result)



            Catch ex As Exception
                If closeConnectionAfterFetch Then
                    connection.Close()
                End If
                Return Nothing
            Finally
            End Try
        End If

        Return result
    End Function


    ''' <summary>
    ''' Asks SQL Server for a stored procedure's parameters through
    ''' SqlCommandBuilder.DeriveParameters. That call needs an open connection and this function
    ''' does not open one, so a closed connection ends in the Catch, and Nothing is returned without
    ''' being cached.
    ''' </summary>
    Public Shared Function AvailableStoredProcParams(ByVal connection As SqlClient.SqlConnection, ByVal sprocName As String, ByVal context As PortalData.DataContext) As DBItemInfo()
        ' The key holds the connection string and procedure name.
        Dim cachekey As String = "AppDB_SProcParams_" & connection.ConnectionString & "_" & sprocName
        Dim result As DBItemInfo() = CType(context.Site.InstanceCache(cachekey), DBItemInfo())

        If (result Is Nothing) Then
            Try

                Dim params As New ArrayList()

                Dim command As New SqlClient.SqlCommand()
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = sprocName
                command.Connection = connection
                ' Fills command.Parameters with the names, types, sizes and directions read from
                ' the server.
                SqlCommandBuilder.DeriveParameters(command)
                Dim param As SqlClient.SqlParameter

                For Each param In command.Parameters
                    params.Add(New DBItemInfo(CType(param, System.Data.Common.DbParameter)))
                Next

                ' All good and well, but it moves the return parameter
                ' to position 0. Most things expect it to the in last position
                ' which is more useful. So we just rearrange things.

                ' Note that the return parameter is "returned" even if
                ' it isn't set, so we aren't losing anything doing this.

                If params.Count > 0 AndAlso params(0).Name = "@RETURN_VALUE" Then
                    ' E.g. @RETURN_VALUE, @id, @name becomes @id, @name, @RETURN_VALUE.
                    Dim p As DBItemInfo = CType(params(0), DBItemInfo)
                    params.RemoveAt(0)
                    params.Add(p)
                End If

                result = CType(params.ToArray(GetType(DBItemInfo)), DBItemInfo())
                context.Site.InstanceCache.Add(cachekey, result)

            Catch ex As Exception
                Return Nothing
            Finally
            End Try
        End If
        Return result
    End Function


    ''' <summary>
    ''' Runs one non-query statement and returns the ExecuteNonQuery count, which is -1 for
    ''' statements other than INSERT, UPDATE and DELETE. A supplied connection is opened if closed
    ''' and is left open afterwards; otherwise a "Portal" connection is created and then closed in
    ''' the Finally.
    ''' </summary>
    Public Shared Function ExecuteDBCommand(ByVal sqlcommand As String, Optional ByVal suppliedConnection As SqlClient.SqlConnection = Nothing) As Integer
        Dim connection As SqlClient.SqlConnection
        If suppliedConnection Is Nothing Then
            connection = PortalAppDB.GetSQLConnection("Portal", "")
        Else
            connection = suppliedConnection
        End If

        If Not connection.State = ConnectionState.Open Then
            connection.Open()
        End If

        Dim cmd As New SqlClient.SqlCommand(sqlcommand, connection)
        Dim result As Integer
        Try
            result = cmd.ExecuteNonQuery
        Finally
            If suppliedConnection Is Nothing Then
                ' No connection was passed us, so we created it..., 
                ' therefore we also close it...
                connection.Close()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Keeps a connection, a command and an open SqlDataReader together, so callers can read rows
    ''' through reader and then call Close to release them.
    ''' </summary>
    Public Class DBReader
        Public connection As SqlClient.SqlConnection
        Public cmd As SqlClient.SqlCommand
        Public reader As SqlClient.SqlDataReader
        Public closeOnFinalize As Boolean

        ''' <summary>
        ''' Open is called unconditionally, so a supplied connection must be closed when it is
        ''' passed in, because SqlConnection.Open throws on a connection that is already open.
        ''' </summary>
        Public Sub New(ByVal sqlcommand As String, Optional ByVal suppliedConnection As SqlClient.SqlConnection = Nothing)

            If suppliedConnection Is Nothing Then
                connection = PortalAppDB.GetSQLConnection("Portal", "")
                closeOnFinalize = True
            Else
                connection = suppliedConnection
                closeOnFinalize = False
            End If
            connection.Open()

            cmd = New SqlClient.SqlCommand(sqlcommand, connection)
            Try
                reader = cmd.ExecuteReader()
            Catch
                ' The connection opened above is closed again before the error goes on.
                connection.Close()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Closes the reader first, then closes the connection only when this object created it;
        ''' errors from either step are swallowed and are not reported to the caller.
        ''' </summary>
        Public Sub Close()
            Try
                reader.Close()
                If closeOnFinalize And connection.State = ConnectionState.Open Then
                    connection.Close()
                End If
            Catch
            End Try
        End Sub
    End Class


End Class
