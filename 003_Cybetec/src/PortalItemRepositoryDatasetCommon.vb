Imports System.Data.Common

Partial Public MustInherit Class PortalItemRepositoryDatasetCommon
    Inherits Cybetec.PortalItemRepositoryDataset
    Implements IPortalItemRepositoryCMDProvider

    ''' <summary>
    ''' Provider-invariant name passed to ConnectionString and AddConnectionFieldList, so each
    ''' derived class selects which connection settings belong to it.
    ''' </summary>
    Public MustOverride ReadOnly Property ProviderName() As String
    ''' <summary>
    ''' Factory for every connection, command, adapter and default command builder created in this
    ''' class; a derived class ties the whole repository to one ADO.NET provider through it.
    ''' </summary>
    Public MustOverride ReadOnly Property ProviderFactory() As DbProviderFactory
    ''' <summary>
    ''' Derived classes return their own FillDataContext subclass here, which is how
    ''' provider-specific behaviour such as CanKeyUpdateOnInsert and PrepareForInsert reaches the
    ''' fill, save and execute paths.
    ''' </summary>
    Protected MustOverride Function CreateFillDataContext() As FillDataContext

    ''' <summary>
    ''' Bit flags combined by Supported; the statement bits use 1 to 8 and the capability bits 256
    ''' to 1024, so ORing them never makes two flags collide.
    ''' </summary>
    <Flags()> _
    Public Enum SupportFlags
        Procedures = 512
        Indices = 1024

        SelectMethod = 1
        InsertMethod = 2
        DeleteMethod = 4
        UpdateMethod = 8

        Tables = 256
    End Enum

    ''' <summary>
    ''' Select, Insert, Update and Delete carry the same numbers as System.Data.StatementType, which
    ''' lets OnRowUpdating and OnRowUpdated pass the adapter's statement type straight into
    ''' PrepareCommand and RetrieveValues; Command (10) lies outside that range and is used for
    ''' standalone commands run by ExecuteCMD.
    ''' </summary>
    Public Enum StatementType
        [Select] = 0
        Update = 2
        Insert = 1
        Delete = 3
        Command = 10
    End Enum

    ''' <summary>
    ''' Overridable so a provider can supply its own builder; the builder generates the default
    ''' insert, update and delete commands in SaveDataCollection.
    ''' </summary>
    Protected Overridable Function CreateCommandBuilder() As System.Data.Common.DbCommandBuilder
        Return Me.ProviderFactory.CreateCommandBuilder
    End Function
    ''' <summary>
    ''' The base returns Nothing, which is passed unchanged to AvailableTables and
    ''' AvailableProcedures when listing choices; a derived provider can override it to name a
    ''' schema.
    ''' </summary>
    Public Overridable Function CurrentSchema(ByVal item As IPortalItem, ByVal context As PortalData.DataContext) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The four statement methods and Indices are reported unconditionally; Tables and Procedures
    ''' are added only when PortalAppDB.AvailableMethods reports them for this connection. For
    ''' example, a connection with tables but no procedures yields 1+2+4+8+256+1024 = 1295, so
    ''' GetSQLPartFieldList offers the table or auto option but no Procedure choice.
    ''' </summary>
    Default Public Overridable Overloads ReadOnly Property Supported(ByVal connection As System.Data.Common.DbConnection, ByVal context As PortalData.DataContext) As SupportFlags
        Get
            Dim methods As PortalAppDB.DBMethods = PortalAppDB.AvailableMethods(connection, context)
            Return SupportFlags.SelectMethod Or SupportFlags.InsertMethod Or SupportFlags.DeleteMethod Or SupportFlags.UpdateMethod _
              Or IIf((methods And PortalAppDB.DBMethods.Tables) <> 0, SupportFlags.Tables, 0) _
              Or IIf((methods And PortalAppDB.DBMethods.Procedures) <> 0, SupportFlags.Procedures, 0) _
              Or SupportFlags.Indices
        End Get
    End Property

    ''' <summary>
    ''' Brackets the identifier and doubles every closing bracket, so "a]b" becomes "[a]]b]".
    ''' </summary>
    Public Overridable Function QuoteIdentifier(ByVal identifier As String) As String
        Return "[" & identifier.Replace("]", "]]") & "]"
    End Function
    ''' <summary>
    ''' Reverses QuoteIdentifier only when the text both starts with "[" and ends with "]", so
    ''' "[a]]b]" gives "a]b" while an unbracketed name is returned as is. The first character is
    ''' indexed, so the input must be at least one character long.
    ''' </summary>
    Public Overridable Function UnQuoteIdentifier(ByVal identifier As String) As String
        If identifier(0) = "["c AndAlso identifier(identifier.Length - 1) = "]"c Then
            Return identifier.Substring(1, identifier.Length - 2).Replace("]]", "]")
        Else
            Return identifier
        End If
    End Function
    ''' <summary>
    ''' An empty or Nothing schema (VB compares Nothing equal to "") gives just the quoted name;
    ''' otherwise "dbo" and "Items" become "[dbo].[Items]". This text is what gets stored as a table
    ''' or procedure choice and later parsed by SeparateSchemaAndName.
    ''' </summary>
    Public Overridable Function JoinSchemaAndName(ByVal schema As String, ByVal name As String) As String
        If schema <> "" Then
            Return Me.QuoteIdentifier(schema) & "." & Me.QuoteIdentifier(name)
        Else
            Return Me.QuoteIdentifier(name)
        End If
    End Function
    ''' <summary>
    ''' Splits on every dot, so "[dbo].[GetItems]" gives schema "dbo" and name "GetItems", and
    ''' "GetItems" gives schema Nothing. With three or more parts neither ByRef argument is assigned
    ''' and the caller's values remain; both callers here initialise them to Nothing first.
    ''' </summary>
    Public Overridable Sub SeparateSchemaAndName(ByVal sprocName As String, ByRef schema As String, ByRef name As String)
        If sprocName <> "" Then
            Dim parts As String() = sprocName.Split("."c)
            If parts.Length = 2 Then
                schema = Me.UnQuoteIdentifier(parts(0))
                name = Me.UnQuoteIdentifier(parts(1))
            ElseIf parts.Length = 1 Then
                schema = Nothing
                name = Me.UnQuoteIdentifier(parts(0))
            End If
        Else
            name = Nothing
            schema = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the editing fields for a database-backed item in display order: connection settings,
    ''' an optional table picker, the method fields for each statement, then filter, sort and
    ''' key-update options. Errors are turned into label fields so the editor still renders, and
    ''' getOnly limits the statements to Select.
    ''' </summary>
    Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim fieldlist As ArrayList = New ArrayList
        Me.AddConnectionFieldList(fieldlist, Me.ProviderName, item, context, "", FieldGroups.DataSourceSource, 10)

        Try
            ' Patch up older query data
            If item.Value("Query") <> "" Then
                ' Older items kept their query under "Query"; it is moved to SQLSelectText with
                ' method "query", the old value is cleared and its setting removed, and the item
                ' saved, so later calls find Query empty and skip this step.
                PortalHelper.WriteToLog("Query Repaired: " & item.ItemName, Diagnostics.EventLogEntryType.Information)
                item.Value("SQLSelectMethod") = "query"
                item.Value("SQLSelectText") = item.Value("Query")
                item.Value("Query") = ""
                item.ItemSettings.RemoveSetting("Query", Nothing)
                item.Save()
            End If

            Try
                ' Failures from here on, including a bad connection string rejected by Open, are
                ' reported as "Connection Failed" instead of reaching the outer handler.
                Dim cs As String = Me.ConnectionString(Me.ProviderName, item, context, "")
                Dim connection As DbConnection = Me.ProviderFactory.CreateConnection
                ' An empty connection string skips all database lookups and shows a single label
                ' asking for connection details.
                If cs <> "" Then
                    connection.ConnectionString = cs
                    connection.Open()
                    Try
                        ' The table picker appears only while no select method is stored, because
                        ' the empty method means direct table access, for which BuildSQLQuery
                        ' reads the "Table" setting.
                        If item.Value("SQLSelectMethod") = "" Then
                            Dim selObj As PortalFieldChoice = New PortalFieldChoice(item, "Table", PortalData.DataSourceSelectTable, False, True)
                            Try
                                ' Each table is listed by its quoted schema-qualified name, which
                                ' is the exact text BuildSQLQuery later puts after SELECT * FROM.
                                Dim availableTables As PortalAppDB.DBItemInfo() = PortalAppDB.AvailableTables(connection, context, Me.CurrentSchema(item, context))
                                If Not availableTables Is Nothing Then
                                    Dim availableTable As PortalAppDB.DBItemInfo
                                    For Each availableTable In availableTables
                                        Dim availableTableDesc As String = Me.JoinSchemaAndName(availableTable.Owner, availableTable.Name)
                                        selObj.AddItem(availableTableDesc, availableTableDesc, False)
                                    Next
                                End If
                                fieldlist.Add(selObj)
                            Catch ex As Exception
                                ' A failed table lookup is shown in place of the picker, and the
                                ' method fields below are still built.
                                fieldlist.Add(New PortalFieldLabel(item, "", "Unavailable: " & ex.Message, PortalData.DataSourceSelectTableMsg, False, 0))
                            End Try
                        End If

                        ' Select fields are always added; insert, update and delete are skipped
                        ' when getOnly asks for read access only.
                        Me.GetSQLPartFieldList(fieldlist, item, connection, context, StatementType.Select)
                        If Not getOnly Then
                            Me.GetSQLPartFieldList(fieldlist, item, connection, context, StatementType.Insert)
                            Me.GetSQLPartFieldList(fieldlist, item, connection, context, StatementType.Update)
                            Me.GetSQLPartFieldList(fieldlist, item, connection, context, StatementType.Delete)
                        End If
                    Finally
                        ' Closed before the filter and sort fields are added, since those need no
                        ' connection.
                        If Not connection Is Nothing Then
                            connection.Close()
                        End If
                    End Try
                    Me.AddFilterFieldList(fieldlist, item, context, True)
                    fieldlist.Add(New PortalField(item, "Sort", PortalData.DataSourceOptionsSort, -1, False, False))
                    If Not getOnly Then
                        ' The fill context is created here only to ask whether the provider can
                        ' return a new key after an insert; SaveDataCollection checks the same
                        ' property before honouring KeyUpdateOnAdd.
                        Dim ctx = Me.CreateFillDataContext()
                        If ctx.CanKeyUpdateOnInsert Then
                            fieldlist.Add(New PortalFieldBoolean(item, "KeyUpdateOnAdd", PortalData.DataSourceKeyUpdateOnAdd, False, False, Nothing))
                        End If
                    End If
                Else
                    fieldlist.Add(New PortalFieldLabel(item, "", "Connection information required.", PortalData.DataSourceConnectionMsg, False, 0))
                End If
            Catch ex2 As Exception
                fieldlist.Add(New PortalFieldLabel(item, "", "Connection Failed: " & ex2.Message, PortalData.DataSourceConnectionMsg, False, 0))
            Finally
            End Try
        Catch ex3 As Exception
            ' Reached by errors outside the connection block, such as a failure while saving the
            ' repaired query; the error is both logged and shown as a label.
            PortalHelper.WriteToLog("Field list error: " & item.ItemName & ": " & ex3.Message, Diagnostics.EventLogEntryType.Error)
            fieldlist.Add(New PortalFieldLabel(item, "", "Unavailable: " & ex3.Message, PortalData.DataSourceConnectionMsg, False, 0))
        End Try
        Return fieldlist
    End Function

    ''' <summary>
    ''' Adds the method choice for one statement kind plus the fields that depend on the stored
    ''' method: a query text box for "query", or a procedure picker and mapping fields per parameter
    ''' for "storedproc". settingPrefix names every setting, e.g. "SQLInsert" gives SQLInsertMethod,
    ''' SQLInsertText and SQLInsertSProc.
    ''' </summary>
    Public Sub GetSQLPartFieldList(ByVal fieldlist As System.Collections.IList, _
      ByVal item As IPortalItem, ByVal connection As System.Data.Common.DbConnection, _
      ByVal context As PortalData.DataContext, ByVal statementType As StatementType, _
      ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, _
      Optional ByVal fieldIndexStart As Integer = 0, Optional ByVal allowAuto As Boolean = True)
        ' Queried on each call so the offered methods reflect what this connection reports.
        Dim available As SupportFlags = Me.Supported(connection, context)
        Dim IsSelect = (statementType = StatementType.Select)
        Dim IsCommand = (statementType = StatementType.Command)

        Dim methodtag As String = settingPrefix & "Method"
        Dim methodobj As New PortalFieldChoice(item, methodtag, New FieldDescriptor(fieldsubgroup, "Method", fieldIndexStart), False, True)
        ' The empty value means table access for Select and builder-generated commands otherwise,
        ' so it is offered only when the connection supports tables; when auto is disallowed the
        ' empty value is labelled as not set instead.
        If allowAuto Then
            If IsSelect Then
                If (available And SupportFlags.Tables) <> 0 Then
                    methodobj.AddItem("(Table - Direct Access)", "", False)
                End If
            Else
                If (available And SupportFlags.Tables) <> 0 Then
                    methodobj.AddItem("(Auto)", "", False)
                End If
            End If
        Else
            methodobj.AddItem("(Not Set)", "", False)
        End If
        ' Only Select offers "none", which BuildDataCollection turns into an empty table instead
        ' of reading the database.
        If IsSelect Then
            methodobj.AddItem("(None - Add Action only)", "none", False)
        End If
        methodobj.AddItem("SQL Query", "query", False)
        If (available And SupportFlags.Procedures) <> 0 Then
            methodobj.AddItem("Procedure", "storedproc", False)
        End If

        fieldlist.Add(methodobj)
        ' The dependent fields follow the value already saved in the item, not the choice list
        ' just built.
        Dim method As String = item.Value(methodtag)
        If method = "" Then
        ElseIf method = "query" Then
            ' Offset 5 places the query box after the method and procedure positions; the last
            ' argument is set for Select only.
            Dim sqlqueryobj As New PortalField(item, settingPrefix & "Text", New FieldDescriptor(fieldsubgroup, "SQL Query", fieldIndexStart + 5), -1, False, IsSelect)
            sqlqueryobj.Rows = 5
            fieldlist.Add(sqlqueryobj)
        ElseIf method = "storedproc" Then
            Dim sprocNametag = settingPrefix & "SProc"
            Dim sprocobj As New PortalFieldChoice(item, sprocNametag, New FieldDescriptor(fieldsubgroup, "Procedure", fieldIndexStart + 1), False, True)
            ' Values use the same quoted schema-qualified text that BuildSQLCommand later splits
            ' with SeparateSchemaAndName.
            For Each sproc As PortalAppDB.DBItemInfo In PortalAppDB.AvailableProcedures(connection, context, Me.CurrentSchema(item, context))
                Dim sprocDesc As String = Me.JoinSchemaAndName(sproc.Owner, sproc.Name)
                sprocobj.AddItem(sprocDesc, sprocDesc, False)
            Next
            fieldlist.Add(sprocobj)

            Dim sprocQualifiedName As String = item.Value(sprocNametag)
            If sprocQualifiedName <> "" Then
                Dim spName As String = Nothing, spSchema As String = Nothing
                Me.SeparateSchemaAndName(sprocQualifiedName, spSchema, spName)
                ' Parameters are listed only once a procedure is saved and its name parses; a name
                ' with more than one dot leaves spName Nothing and no parameter fields appear.
                If spName IsNot Nothing Then
                    Dim params As PortalAppDB.DBItemInfo() = PortalAppDB.AvailableProcedureParams(connection, spSchema, spName, context)
                    If Not params Is Nothing Then
                        Dim index As Integer = 0
                        Dim param As PortalAppDB.DBItemInfo
                        For Each param In params
                            ' Parameter names become setting keys by turning "@" and spaces into
                            ' "-", so "@Item Id" under prefix "SQLInsert" gives
                            ' SQLInsertInParam-Item-Id and SQLInsertOutParam-Item-Id;
                            ' PrepareCommand and RetrieveValues rebuild the same keys from
                            ' DbParameter.ParameterName.
                            Dim fieldname As String = "Param" & param.Name.Replace("@"c, "-"c).Replace(" "c, "-"c)
                            Dim paramtag As String = settingPrefix & fieldname
                            Dim paiTagIn As String = settingPrefix & "In" & fieldname
                            Dim paiTagOut As String = settingPrefix & "Out" & fieldname
                            Dim fieldchoice As PortalFieldChoice

                            ' Input parameters get a value source under the In key, Output and
                            ' ReturnValue get a target under the Out key, and InputOutput gets
                            ' both. The last flag passed is true only for insert, update and
                            ' delete.
                            Select Case param.Direction
                                Case Data.ParameterDirection.Input
                                    fieldchoice = PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, paiTagIn, New FieldDescriptor(fieldsubgroup, param.Name, Nothing, fieldIndexStart + 5 + index), context, False, PortalData.DataCollection.StockItems_NotsetDBNulls, (Not IsSelect And Not IsCommand))
                                    fieldchoice.IconURL = "icons/Rew.gif"
                                Case Data.ParameterDirection.InputOutput
                                    fieldchoice = PortalData.DataCollection.CreateFieldSettingChoice(fieldlist, item, paiTagOut, New FieldDescriptor(fieldsubgroup, param.Name, Nothing, fieldIndexStart + 5 + index + 1), context, False, False, True, (Not IsSelect And Not IsCommand), True, True)
                                    fieldchoice.IconURL = "icons/Fwd.gif"
                                    fieldchoice = PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, paiTagIn, New FieldDescriptor(fieldsubgroup, param.Name, Nothing, fieldIndexStart + 5 + index), context, False, PortalData.DataCollection.StockItems_NotsetDBNulls, (Not IsSelect And Not IsCommand))
                                    fieldchoice.IconURL = "icons/Rew.gif"
                                Case Data.ParameterDirection.Output, Data.ParameterDirection.ReturnValue
                                    fieldchoice = PortalData.DataCollection.CreateFieldSettingChoice(fieldlist, item, paiTagOut, New FieldDescriptor(fieldsubgroup, param.Name, Nothing, fieldIndexStart + 5 + index + 1), context, False, False, True, (Not IsSelect And Not IsCommand), True, True)
                                    fieldchoice.IconURL = "icons/Fwd.gif"
                            End Select
                            ' Two slots per parameter keep the In and Out fields adjacent: with
                            ' fieldIndexStart 0 the first parameter uses 5 and 6, the second 7 and
                            ' 8.
                            index += 2
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds connection fields and then the command-method fields with allowAuto off, so the empty
    ''' method shows as "(Not Set)" and only a query or procedure can be chosen. Method fields start
    ''' 20 positions after the connection fields' starting index.
    ''' </summary>
    Public Sub AddCMDFields(ByVal fieldlist As IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, ByVal fieldIndexStart As Integer) Implements IPortalItemRepositoryCMDProvider.AddCMDFields
        Me.AddConnectionFieldList(fieldlist, Me.ProviderName, item, context, "", fieldsubgroup, fieldIndexStart)
        Try
            Dim cs As String = Me.ConnectionString(Me.ProviderName, item, context, "")
            Dim connection As DbConnection = Me.ProviderFactory.CreateConnection
            connection.ConnectionString = cs
            connection.Open()
            Try
                Me.GetSQLPartFieldList(fieldlist, item, connection, context, StatementType.Command, settingPrefix, fieldsubgroup, fieldIndexStart + 20, False)
            Finally
                connection.Close()
            End Try
        Catch ex As Exception
            ' Any failure to open the connection or list methods, for example with an empty or
            ' invalid connection string, yields this same label.
            fieldlist.Add(New PortalFieldLabel(item, "", "Connection information required.", New FieldDescriptor(fieldsubgroup, "Data Connection", fieldIndexStart + 20), False, 0))
        End Try
    End Sub
    ''' <summary>
    ''' Runs the statement configured under settingPrefix once, without reading rows. Setting Cmd on
    ''' the fill context makes PreFill fill input parameters from the In settings before execution
    ''' and PostFill copy output parameters to the Out targets afterwards. With no method set,
    ''' BuildSQLCommand returns Nothing and PrepareCommand throws "Missing Method for Command
    ''' operations.".
    ''' </summary>
    Public Sub ExecuteCMD(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String) Implements IPortalItemRepositoryCMDProvider.ExecuteCMD
        Dim cs As String = Me.ConnectionString(Me.ProviderName, item, context, "")
        Dim connection As DbConnection = Me.ProviderFactory.CreateConnection
        connection.ConnectionString = cs
        connection.Open()
        Try
            Dim cmd As DbCommand = BuildSQLCommand(item, connection, StatementType.Command, settingPrefix, context, Nothing, Nothing)
            Dim ctx As FillDataContext = Me.CreateFillDataContext
            ctx.Connection = connection
            ctx.Cmd = cmd
            ctx.Context = context
            ctx.Options = New IPortalItemRepository.BuildOptions(RepositoryBuildFlags.ReadOnlyItems)
            ' With SettingPrefix set, PrepareCommand and RetrieveValues use the caller's prefix
            ' instead of the default "SQLCommand".
            ctx.SettingPrefix = settingPrefix

            ctx.PreFill(StatementType.Command)
            cmd.ExecuteNonQuery()
            ctx.PostFill(StatementType.Command)
            ctx.Dispose()
        Finally
            ' Closed even when evaluation or execution throws; the exception still propagates to
            ' the caller.
            connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for the item's own statements: the prefix is "SQL" plus the enum name, e.g.
    ''' "SQLUpdate", and the field group matches the statement.
    ''' </summary>
    Private Sub GetSQLPartFieldList(ByVal fieldlist As System.Collections.IList, _
      ByVal item As IPortalItem, ByVal connection As System.Data.Common.DbConnection, _
      ByVal context As PortalData.DataContext, ByVal statementKind As StatementType)
        Dim nAllowAuto As Boolean
        Dim statementTypeName = statementKind.ToString
        Dim fieldsubgroup As FieldSubGroup = FieldGroups.DataSourceSelect
        Dim settingPrefix = "SQL" & statementTypeName
        Dim selectMethodTag As String = "SQLSelectMethod"
        Dim selectMethod As String = item.Value(selectMethodTag)
        ' For insert, update and delete the auto option is allowed only when the select method is
        ' table or query, matching SaveDataCollection, which generates the default commands from
        ' the query built by BuildSQLQuery. Select always allows its table option.
        nAllowAuto = (selectMethod = "" OrElse selectMethod = "query")

        Select Case statementKind
            Case StatementType.Select
                fieldsubgroup = FieldGroups.DataSourceSelect
                nAllowAuto = True
            Case StatementType.Insert
                fieldsubgroup = FieldGroups.DataSourceInsert
            Case StatementType.Update
                fieldsubgroup = FieldGroups.DataSourceUpdate
            Case StatementType.Delete
                fieldsubgroup = FieldGroups.DataSourceDelete
        End Select
        GetSQLPartFieldList(fieldlist, item, connection, context, statementKind, settingPrefix, fieldsubgroup, 0, nAllowAuto)
    End Sub

    ''' <summary>
    ''' Produces the select text: the script-evaluated SQLSelectText when set, otherwise SELECT *
    ''' FROM the stored table name, otherwise an empty string.
    ''' </summary>
    Private Function BuildSQLQuery(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As IPortalItemRepository.BuildOptions, ByRef queryFilter As String) As String
        Dim sql As Object = paneItem.Value("SQLSelectText", "")

        Dim loweredQuery As String
        If sql = "" Then
            Dim tableName As String = paneItem.Value("Table", "")
            If tableName <> "" Then
                sql = "SELECT * FROM " & tableName
            End If
        Else
            sql = PortalScript.PortalScriptedValue.EvalToString(sql, context, AddressOf Me.OnSelectorChanged, Nothing, Nothing)
        End If

        ' The ORDER BY tail is cut off first so the filter lands before it, and matching is
        ' case-insensitive through the lowered copy. Example: "SELECT * FROM T WHERE a=1 ORDER BY
        ' b" with filter "c=2" becomes "SELECT * FROM T WHERE ( a=1 ) AND (c=2) ORDER BY b".
        loweredQuery = sql.ToLower
        ' The filter is merged only into a non-empty query without GROUP BY. A Nothing filter, as
        ' SaveDataCollection passes, compares equal to "" in VB, so no WHERE is added there.
        If sql <> "" AndAlso Not (loweredQuery.Contains("group by")) AndAlso queryFilter <> "" Then
            Dim queryText As String = sql
            Dim queryTail As String = ""
            Dim orderPos As Integer = loweredQuery.LastIndexOf("order by")
            ' Position 0 is excluded, so only an ORDER BY that follows other text is split off.
            If orderPos > 0 Then
                queryTail = " " & queryText.Substring(orderPos)
                queryText = queryText.Substring(0, orderPos)
            End If
            Dim wherePos As Integer = queryText.ToLower.IndexOf("where")
            If wherePos > 0 Then
                sql = queryText.Substring(0, wherePos + 5) & " (" & queryText.Substring(wherePos + 5) & ") AND (" & queryFilter & ")" & queryTail
            Else
                sql = queryText & " WHERE (" & queryFilter & ")" & queryTail
            End If
            ' The cleared ByRef filter flows back through BuildDataCollection's filter argument to
            ' show the condition is already in the SQL; with GROUP BY the filter is returned
            ' unchanged.
            queryFilter = ""
        End If

        Return sql
    End Function
    ''' <summary>
    ''' Returns the command for one statement according to its stored method: defaultCommand for the
    ''' empty method, a new text command for "query" except on Select, and a stored-procedure
    ''' command for "storedproc". Parameter values are not assigned here;
    ''' FillDataContext.PrepareCommand fills them at run time from the In settings.
    ''' </summary>
    Public Function BuildSQLCommand( _
          ByVal paneitem As IPortalItem, ByVal connection As DbConnection, ByVal statementType As StatementType, _
          ByVal settingPrefix As String, _
          ByVal context As PortalData.DataContext, ByVal defaultCommand As DbCommand, ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler) As DbCommand
        Dim Command As DbCommand = defaultCommand

        Dim methodtag As String = settingPrefix & "Method"
        Dim method As String = paneitem.Value(methodtag)
        If method = "" Then
        ElseIf method = "query" Then
            ' A Select query is built by BuildSQLQuery instead, so for Select the default command
            ' is kept.
            If statementType <> StatementType.Select Then
                Command = Me.ProviderFactory.CreateCommand()
                ' The text is script-evaluated once, when the command is built, with no selector
                ' handler.
                Command.CommandText = PortalScript.PortalScriptedValue.EvalToString(paneitem.Value(settingPrefix & "Text"), context, Nothing, Nothing, Nothing)
                Command.Connection = connection
            End If
        ElseIf method = "storedproc" Then
            Dim sprocNametag = settingPrefix & "SProc"
            Dim sprocQualifiedName As String = paneitem.Value(sprocNametag)
            If sprocQualifiedName <> "" Then
                Dim spName As String = Nothing, spSchema As String = Nothing
                Me.SeparateSchemaAndName(sprocQualifiedName, spSchema, spName)

                ' If the parameter lookup returns Nothing the default command is kept; otherwise
                ' the command text is the qualified name as stored, brackets included.
                Dim params As PortalAppDB.DBItemInfo() = PortalAppDB.AvailableProcedureParams(connection, spSchema, spName, context)
                If Not params Is Nothing Then
                    Command = Me.ProviderFactory.CreateCommand
                    Command.CommandType = CommandType.StoredProcedure
                    Command.CommandText = sprocQualifiedName
                    Command.Connection = connection

                    Dim param As PortalAppDB.DBItemInfo
                    For Each param In params
                        ' Same key derivation as GetSQLPartFieldList, e.g. "@Id" under "SQLDelete"
                        ' gives SQLDeleteParam-Id.
                        Dim fieldname As String = "Param" & param.Name.Replace("@"c, "-"c).Replace(" "c, "-"c)
                        Dim paramtag As String = settingPrefix & fieldname
                        Dim paramval As String
                        Dim paramCmd As DbParameter = param.CreateParam(Me.ProviderFactory, Nothing)
                        ' A value under the plain Param key is an older single mapping and is
                        ' converted: for input directions it is appended as "{value}" to the In
                        ' setting, comma-separated; for any non-input direction it is appended to
                        ' the Out setting. The old key is then removed and the item saved.
                        ' Example: InputOutput with value "X" and empty settings gives In "{X}"
                        ' and Out "X".
                        paramval = paneitem.Value(paramtag)
                        If paramval <> "" Then
                            If param.Direction = Data.ParameterDirection.Input OrElse param.Direction = Data.ParameterDirection.InputOutput Then
                                Dim paiTagIn As String = settingPrefix & "In" & fieldname
                                Dim inval As String = paneitem.Value(paiTagIn)
                                If inval <> "" Then inval &= ","
                                inval &= "{" & paramval & "}"
                                paneitem.Value(paiTagIn) = inval
                            End If
                            If param.Direction <> Data.ParameterDirection.Input Then
                                Dim paiTagOut As String = settingPrefix & "Out" & fieldname
                                Dim outval As String = paneitem.Value(paiTagOut)
                                If outval <> "" Then outval &= ","
                                outval &= paramval
                                paneitem.Value(paiTagOut) = outval
                            End If
                            paneitem.ItemSettings.RemoveSetting(paramtag, Nothing)
                            paneitem.Save()
                        End If
                        ' Every procedure parameter is added, mapped or not, so the command's list
                        ' matches the procedure's.
                        Command.Parameters.Add(paramCmd)
                    Next
                End If
            End If
        End If
        Return Command
    End Function
    ''' <summary>
    ''' Used for the item's own statements: derives the "SQL" plus kind prefix and passes
    ''' OnSelectorChanged as the handler for Select only.
    ''' </summary>
    Private Function BuildSQLCommand(ByVal paneitem As IPortalItem, ByVal connection As DbConnection, ByVal statementKind As StatementType, ByVal context As PortalData.DataContext, ByVal defaultCommand As DbCommand) As DbCommand
        Dim settingPrefix As String = "SQL" & statementKind.ToString
        Dim changeHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing
        If statementKind = StatementType.Select Then
            changeHandler = AddressOf Me.OnSelectorChanged
        End If
        Return BuildSQLCommand(paneitem, connection, statementKind, settingPrefix, context, defaultCommand, changeHandler)
    End Function
    ' Fill code
    Protected Overrides Function BuildDataCollection(ByVal paneItem As IPortalItem, ByVal context As PortalData.DataContext, ByVal options As Cybetec.IPortalItemRepository.BuildOptions, ByRef filter As String) As Boolean
        ' Loads the item's rows into Me.Table. Returns True on success, including the "none"
        ' method; on failure OnError receives "Notice_ReadError" and False is returned, as it also
        ' is for an empty connection string.
        Dim cs As String = Me.ConnectionString(Me.ProviderName, paneItem, context, "")
        If cs <> "" Then
            Try
                Dim connection As DbConnection = Me.ProviderFactory.CreateConnection
                connection.ConnectionString = cs
                connection.Open()
                Try
                    Dim cmd As DbCommand = Me.ProviderFactory.CreateCommand()
                    cmd.Connection = connection
                    ' The empty and "query" methods share BuildSQLQuery, which also merges the
                    ' ByRef filter; an empty query leaves CommandText unset.
                    Select Case paneItem.Value("SQLSelectMethod")
                        Case "", "query"
                            Dim query As String = BuildSQLQuery(paneItem, context, options, filter)
                            If query <> "" Then cmd.CommandText = query
                        Case "none"
                            ' "none" skips reading and installs an empty table with
                            ' CreateColsIfMissing set; the Finally below still closes the
                            ' connection.
                            Me.Table = New System.Data.DataTable()
                            Me.Collection.ItemParent = paneItem
                            Me.CreateColsIfMissing = True
                            Return True
                        Case Else
                            ' For a stored procedure the command comes from BuildSQLCommand; if it
                            ' returns Nothing, PreFill throws "Missing Method for Select
                            ' operations." and the read fails through OnError.
                            cmd = BuildSQLCommand(paneItem, connection, StatementType.Select, context, Nothing)
                    End Select

                    Dim adapter As DbDataAdapter = Me.ProviderFactory.CreateDataAdapter()
                    adapter.SelectCommand = cmd

                    Dim cmdBuilder As DbCommandBuilder = Me.CreateCommandBuilder()
                    cmdBuilder.DataAdapter = adapter

                    Dim fillContext As FillDataContext = Me.CreateFillDataContext()
                    Try
                        fillContext.Connection = connection
                        fillContext.Adapter = adapter
                        fillContext.Context = context
                        ' Select parameters are evaluated with OnSelectorChanged; options are read
                        ' by Fill and, for the NoItems flag, by PrepareCommand and RetrieveValues.
                        fillContext.ChangedHandler = AddressOf Me.OnSelectorChanged
                        fillContext.Options = options

                        ' Order matters: PreFill sets input parameter values, Fill runs the
                        ' command, and PostFill reads output parameters back into their targets.
                        fillContext.PreFill(StatementType.Select)
                        Dim resultTable As DataTable = fillContext.Fill()
                        fillContext.PostFill(StatementType.Select)
                        ' Me.Table is replaced only after a successful fill, so a failure leaves
                        ' the previous table in place.
                        Me.Table = resultTable
                    Finally
                        fillContext.Dispose()
                    End Try
                    Me.Collection.ItemParent = paneItem
                Finally
                    connection.Close()
                End Try
                Return True
            Catch ex As Exception
                OnError(New Cybetec.PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
            End Try
        End If
        Return False
    End Function

    ' Save Code
    Protected Overrides Function SaveDataCollection(ByVal paneItem As IPortalItem, ByVal savedItem As IPortalItem, ByVal context As PortalData.DataContext) As Boolean
        ' Saves the pending changes of Me.Table through one adapter. The select query is built
        ' with AllItems options and no filter, the command builder derives default insert, update
        ' and delete commands from it, and configured queries or procedures replace those defaults
        ' below.
        Dim options As New Cybetec.IPortalItemRepository.BuildOptions(RepositoryBuildFlags.AllItems)
        Dim cs As String = Me.ConnectionString(Me.ProviderName, paneItem, context, "")
        If cs <> "" Then
            Dim connection As DbConnection = Nothing
            Dim delCommand, upCommand, inCommand As DbCommand
            Try
                connection = Me.ProviderFactory.CreateConnection
                connection.ConnectionString = cs
                connection.Open()
                Dim cmd As DbCommand = Me.ProviderFactory.CreateCommand()
                cmd.Connection = connection
                Dim adapter As DbDataAdapter = Me.ProviderFactory.CreateDataAdapter()
                adapter.SelectCommand = cmd

                delCommand = Nothing : upCommand = Nothing : inCommand = Nothing
                Dim cmdBuilder As DbCommandBuilder = Me.CreateCommandBuilder

                cmdBuilder.DataAdapter = adapter
                ' The builder generates its commands from this select command's result columns, so
                ' the query must read the table being saved.
                Dim query As String = Me.BuildSQLQuery(paneItem, context, options, Nothing)
                cmd.CommandText = query

                Dim fillContext As FillDataContext = Me.CreateFillDataContext()
                fillContext.Connection = connection
                fillContext.Adapter = adapter
                fillContext.Context = context
                fillContext.ChangedHandler = AddressOf Me.OnSelectorChanged
                fillContext.Options = options

                ' Each generated command is fetched separately so one builder failure does not
                ' lose the others; a command that cannot be generated stays Nothing.
                Try
                    Try
                        delCommand = cmdBuilder.GetDeleteCommand
                    Catch ex As Exception
                        ' Non fatal error
                    End Try

                    Try
                        upCommand = cmdBuilder.GetUpdateCommand
                        ' UpdateRowSource.Both lets output parameters and a returned first row
                        ' update the DataRow after each update.
                        upCommand.UpdatedRowSource = UpdateRowSource.Both
                    Catch ex As Exception
                        ' Non fatal error
                    End Try

                    Try
                        inCommand = cmdBuilder.GetInsertCommand
                    Catch ex As Exception
                        ' Non fatal error
                    End Try

                    'If checks pass update the insert command to update the primary key
                    If fillContext.CanKeyUpdateOnInsert AndAlso inCommand IsNot Nothing _
                        AndAlso Me.m_primaryKeys IsNot Nothing AndAlso Me.m_primaryKeys.Length = 1 _
                        AndAlso paneItem.ItemSettings.GetBooleanSetting("KeyUpdateOnAdd", False) Then
                        fillContext.PrepareForInsert(inCommand, Me.m_primaryKeys(0))
                    End If
                Catch ex As Exception
                    ' Any failure in the block replaces the adapter with a fresh one using the
                    ' same select command, to which the builder is not attached, so only commands
                    ' assigned below are used.
                    adapter = Me.ProviderFactory.CreateDataAdapter()
                    adapter.SelectCommand = cmd
                End Try

                ' Commands for the save are evaluated in a context that carries the saved item
                ' alongside the current item and pane.
                Dim cmdContext As New PortalData.DataContext(context, context.Item, savedItem, context.Pane)

                ' Each statement uses the builder's command when its method is empty and the
                ' configured query or procedure otherwise; a statement left with no command makes
                ' Update throw only when a row needs it.
                adapter.UpdateCommand = BuildSQLCommand(paneItem, connection, StatementType.Update, cmdContext, upCommand)
                adapter.DeleteCommand = BuildSQLCommand(paneItem, connection, StatementType.Delete, cmdContext, delCommand)
                adapter.InsertCommand = BuildSQLCommand(paneItem, connection, StatementType.Insert, cmdContext, inCommand)

                ' Applies all pending row changes of Me.Table in one call, running the matching
                ' command per row.
                adapter.Update(Me.Table)

                fillContext.Dispose()
                Return True
            Catch ex As Exception
                ' The error goes to OnError as "Notice_WriteError" and, when present, to the saved
                ' item, and False is returned.
                OnError(New Cybetec.PortalItemErrorEventArgs("Notice_WriteError", paneItem, ex))
                If Not savedItem Is Nothing Then
                    savedItem.SaveError(ex)
                End If
            Finally
                ' Close errors are swallowed so they cannot replace the result or the original
                ' exception.
                If Not connection Is Nothing Then
                    Try
                        connection.Close()
                    Catch ex As Exception
                    End Try
                End If
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Per-operation state shared by fill, save and command execution: connection, adapter or
    ''' standalone command, context and options. Its PrepareCommand and RetrieveValues move values
    ''' between item settings and command parameters; derived classes add provider-specific key
    ''' handling.
    ''' </summary>
    Protected Class FillDataContext
        Implements IDisposable

        ''' <summary>
        ''' Used to map an updated DataRow back to its item through ItemByRow.
        ''' </summary>
        Private m_repository As PortalItemRepositoryDatasetCommon
        Private m_connection As DbConnection
        ''' <summary>
        ''' Set for selects; PrepareCommand passes it to script evaluation only for Select without
        ''' an explicit prefix.
        ''' </summary>
        Private m_changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing
        Private m_options As Cybetec.IPortalItemRepository.BuildOptions = Nothing
        ''' <summary>
        ''' Declared WithEvents so the adapter's row events can be handled in this class or a
        ''' derived one.
        ''' </summary>
        Protected WithEvents m_adapter As DbDataAdapter
        Private m_context As PortalData.DataContext
        ''' <summary>
        ''' When set, PreFill and PostFill act on this command instead of the adapter's
        ''' SelectCommand.
        ''' </summary>
        Private m_cmd As DbCommand = Nothing
        ''' <summary>
        ''' When Nothing, the prefix is derived from the statement type, e.g. "SQLUpdate".
        ''' </summary>
        Private m_settingPrefix As String

        Public Sub New(ByVal rep As PortalItemRepositoryDatasetCommon)
            Me.Repository = rep
        End Sub

        ''' <summary>
        ''' Clears the adapter, context and handler references; the connection is not closed here,
        ''' since the caller closes it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.m_adapter = Nothing
            Me.m_context = Nothing
            Me.m_changedHandler = Nothing
        End Sub

        ' Properties
        Public Property Repository() As PortalItemRepositoryDatasetCommon
            Get
                Return Me.m_repository
            End Get
            Set(ByVal Value As PortalItemRepositoryDatasetCommon)
                Me.m_repository = Value
            End Set
        End Property
        Public Property Connection() As DbConnection
            Get
                Return Me.m_connection
            End Get
            Set(ByVal Value As DbConnection)
                Me.m_connection = Value
            End Set
        End Property
        Public Property ChangedHandler() As IPortalSelectable.SelectorChangedEventHandler
            Get
                Return Me.m_changedHandler
            End Get
            Set(ByVal Value As IPortalSelectable.SelectorChangedEventHandler)
                Me.m_changedHandler = Value
            End Set
        End Property
        Public Property Options() As Cybetec.IPortalItemRepository.BuildOptions
            Get
                Return Me.m_options
            End Get
            Set(ByVal Value As Cybetec.IPortalItemRepository.BuildOptions)
                Me.m_options = Value
            End Set
        End Property
        Public Overridable Property Adapter() As DbDataAdapter
            Get
                Return Me.m_adapter
            End Get
            Set(ByVal Value As DbDataAdapter)
                Me.m_adapter = Value
            End Set
        End Property
        Public Property Context() As PortalData.DataContext
            Get
                Return Me.m_context
            End Get
            Set(ByVal Value As PortalData.DataContext)
                Me.m_context = Value
            End Set
        End Property
        Public Property Cmd() As DbCommand
            Get
                Return Me.m_cmd
            End Get
            Set(ByVal Value As DbCommand)
                Me.m_cmd = Value
            End Set
        End Property
        Public Property SettingPrefix() As String
            Get
                Return Me.m_settingPrefix
            End Get
            Set(ByVal Value As String)
                Me.m_settingPrefix = Value
            End Set
        End Property
        Public Overridable ReadOnly Property CanKeyUpdateOnInsert() As Boolean
            Get
                ' The base provider reports no key retrieval on insert, which hides the
                ' KeyUpdateOnAdd option and skips PrepareForInsert.
                Return False
            End Get
        End Property

        'Methods
        Public Overridable Sub PrepareForInsert(ByVal insertCommand As DbCommand, ByVal primaryKey As String)
            'Meant to be overridden by inherited classes so they can prepare the insert command for their own databases
        End Sub

        Public Overridable Sub PreFill(ByVal type As StatementType)
            ' Cmd wins when present so ExecuteCMD's command is prepared; otherwise the adapter's
            ' SelectCommand is used, and if that is Nothing PrepareCommand throws.
            If Me.m_cmd IsNot Nothing Then
                Me.PrepareCommand(type, Me.m_cmd, Nothing)
            ElseIf Me.m_adapter IsNot Nothing Then
                Me.PrepareCommand(type, Me.m_adapter.SelectCommand, Nothing)
            End If
        End Sub

        Public Overridable Function Fill() As DataTable
            Dim table As DataTable = Nothing
            ' With the NoItems flag the adapter fills a new DataSet from record 0 into a table
            ' named "T1" and that table is returned; otherwise all rows go into a new DataTable.
            ' Options must be set before calling.
            If (Me.Options.Flags And RepositoryBuildFlags.NoItems) <> 0 Then
                Dim schemaSet As DataSet = New DataSet
                Me.Adapter.Fill(schemaSet, 0, 0, "T1")
                table = schemaSet.Tables(0)
            Else
                table = New DataTable()
                Me.Adapter.Fill(table)
            End If
            Return table
        End Function

        Public Overridable Sub PostFill(ByVal type As StatementType)
            ' Mirror of PreFill, reading output parameters back after execution.
            If Me.m_cmd IsNot Nothing Then
                Me.RetrieveValues(type, Me.m_cmd, Nothing)
            ElseIf Me.m_adapter IsNot Nothing Then
                Me.RetrieveValues(type, Me.m_adapter.SelectCommand, Nothing)
            End If
        End Sub

        Protected Overridable Sub PrepareCommand(ByVal type As StatementType, ByVal cmd As DbCommand, ByVal row As DataRow)
            ' Evaluates and assigns each input parameter. The prefix is SettingPrefix if set, else
            ' "SQL" plus the statement; for Select without SettingPrefix the change handler is
            ' used and, under NoItems, the trace label becomes "Get Column Info". When a row is
            ' given, evaluation sees a context whose item is the one behind that row.
            Dim prefix As String = String.Empty
            Dim handler As IPortalSelectable.SelectorChangedEventHandler = Nothing
            Dim kind = type.ToString
            If Not m_settingPrefix Is Nothing Then
                prefix = Me.m_settingPrefix
            Else
                Select Case type
                    Case PortalItemRepositoryDatasetCommon.StatementType.Delete
                        prefix = "SQLDelete"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Insert
                        prefix = "SQLInsert"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Select
                        If Not Me.m_options Is Nothing AndAlso (Me.m_options.Flags And RepositoryBuildFlags.NoItems) <> 0 Then
                            kind = "Get Column Info"
                        End If
                        prefix = "SQLSelect"
                        handler = Me.m_changedHandler
                    Case PortalItemRepositoryDatasetCommon.StatementType.Update
                        prefix = "SQLUpdate"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Command
                        prefix = "SQLCommand"
                End Select
            End If

            ' A Nothing command means no method was configured for this statement; it is traced
            ' and thrown so the fill or save reports it.
            If cmd Is Nothing Then
                Dim errormsg As String = "Missing Method for " & kind & " operations."
                PortalTrace.Current.Trace(PortalTrace.TraceTypeError, "Database Error", "", errormsg, Nothing)
                Throw New Exception(errormsg)
            End If

            Dim traceParams As ArrayList = Nothing
            If PortalTrace.Current.Tracing Then traceParams = New ArrayList

            Dim evalContext As PortalData.DataContext = Me.m_context
            If Not row Is Nothing Then
                Dim paneitem As IPortalItem = Me.Repository.ItemByRow(row)
                evalContext = New PortalData.DataContext(Me.m_context, Me.m_context.Item, paneitem, Me.m_context.Pane)
            End If

            ' Only Input and InputOutput parameters are evaluated; the others keep their values.
            For Each param As DbParameter In cmd.Parameters
                Dim fieldname As String = "Param" & param.ParameterName.Replace("@"c, "-"c).Replace(" "c, "-"c)
                Dim paramtag As String = prefix & fieldname
                Dim paiTag As String
                Select Case param.Direction
                    Case Data.ParameterDirection.Input, Data.ParameterDirection.InputOutput
                        Dim valerror As String = "Error evaluating stored proc parameter"
                        Dim value As Object = Nothing
                        Try
                            paiTag = prefix & "In" & fieldname
                            ' The In setting is read from the context's Item while scripts are
                            ' evaluated against evalContext; an empty setting leaves the
                            ' parameter's existing value, such as a builder parameter bound to a
                            ' source column.
                            Dim paiVal As String = Me.m_context.Item.Value(paiTag)
                            If paiVal <> "" Then
                                ' The raw text is kept in value first so the error trace below
                                ' shows it if EvalToDBType, which converts to the parameter's
                                ' DbType, throws.
                                value = paiVal
                                value = PortalScript.PortalScriptedValue.EvalToDBType(paiVal, param.DbType, evalContext, handler, Nothing, True, Nothing)
                                param.Value = value
                            End If
                            If Not traceParams Is Nothing Then
                                Dim name As String = param.ParameterName
                                ' Trace names show the data direction, e.g. "@Id << Id << {x}" for
                                ' a column-bound parameter that also has a mapping.
                                If param.SourceColumn <> "" Then
                                    name &= " << " & param.SourceColumn
                                End If
                                If paiVal <> "" Then
                                    name &= " << " & paiVal
                                End If
                                traceParams.Add(New NameValue(name, param.Value))
                            End If
                        Catch ex As Exception
                            valerror = "Error preparing stored proc parameter"
                            ' The failure is traced with the command and parameter and then
                            ' rethrown so the whole operation fails.
                            PortalTrace.Current.Trace(PortalTrace.TraceTypeError, valerror, cmd.CommandType.ToString, cmd.CommandText, New NameValue("Name", param.ParameterName), New NameValue("Value", value))
                            Throw ex
                        End Try
                End Select
            Next

            If Not traceParams Is Nothing Then
                PortalTrace.Current.Trace(PortalTrace.TraceTypeDatabase, kind, cmd.CommandType.ToString, cmd.CommandText, traceParams.ToArray)
            End If
        End Sub

        Protected Overridable Sub RetrieveValues(ByVal type As StatementType, ByVal cmd As DbCommand, ByVal row As DataRow)
            ' Copies output, input-output and return values into the targets listed under the Out
            ' setting. Prefix rules match PrepareCommand, except that a NoItems Select without
            ' SettingPrefix returns at once and reads nothing back.
            Dim prefix As String = String.Empty
            If Not Me.m_settingPrefix Is Nothing Then
                prefix = Me.m_settingPrefix
            Else
                Select Case type
                    Case PortalItemRepositoryDatasetCommon.StatementType.Delete
                        prefix = "SQLDelete"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Insert
                        prefix = "SQLInsert"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Select
                        If Not Me.m_options Is Nothing AndAlso (Me.m_options.Flags And RepositoryBuildFlags.NoItems) <> 0 Then
                            Return
                        End If
                        prefix = "SQLSelect"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Update
                        prefix = "SQLUpdate"
                    Case PortalItemRepositoryDatasetCommon.StatementType.Command
                        prefix = "SQLCommand"
                End Select
            End If

            Dim traceParams As ArrayList = Nothing
            If PortalTrace.Current.Tracing Then traceParams = New ArrayList

            Dim evalContext As PortalData.DataContext = Me.m_context
            If Not row Is Nothing Then
                Dim paneitem As IPortalItem = Me.Repository.ItemByRow(row)
                evalContext = New PortalData.DataContext(Me.m_context, Me.m_context.Item, paneitem, Me.m_context.Pane)
            End If

            For Each param As DbParameter In cmd.Parameters
                Dim fieldname As String = "Param" & param.ParameterName.Replace("@"c, "-"c).Replace(" "c, "-"c)
                Dim paramtag As String = prefix & fieldname
                Dim paiTag As String
                paiTag = prefix & "Out" & fieldname
                Select Case param.Direction
                    Case Data.ParameterDirection.Output, Data.ParameterDirection.InputOutput, Data.ParameterDirection.ReturnValue
                        Dim pai As String = Me.m_context.Item.Value(paiTag)
                        If pai <> "" Then
                            ' The Out setting is a comma-separated list, so "A,B" writes the same
                            ' value to both targets; DBNull is turned into Nothing before each
                            ' write.
                            Dim arr As String() = pai.Split(","c)
                            For Each pd As String In arr
                                If TypeOf param.Value Is DBNull Then param.Value = Nothing
                                evalContext.SetValue(pd, param.Value, False)
                            Next
                        End If
                        If Not traceParams Is Nothing Then
                            Dim name As String = param.ParameterName
                            If param.SourceColumn <> "" Then
                                name &= " >> " & param.SourceColumn
                            End If
                            If pai <> "" Then
                                name &= " >> " & pai
                            End If
                            traceParams.Add(New NameValue(name, param.Value))
                        End If
                End Select
            Next
            ' Results are traced only when at least one output-side parameter exists.
            If Not traceParams Is Nothing AndAlso traceParams.Count > 0 Then
                PortalTrace.Current.Trace(PortalTrace.TraceTypeDatabase, "Results", cmd.CommandType.ToString, cmd.CommandText, traceParams.ToArray)
            End If
        End Sub

        Protected Overridable Sub OnRowUpdating(ByVal sender As Object, ByVal args As System.Data.Common.RowUpdatingEventArgs)
            ' Per-row hook: prepares the command the adapter is about to run with that row's item
            ' as context; the adapter's StatementType converts to this class's enum because the
            ' numbers match.
            If Not args.Command Is Nothing Then
                Me.PrepareCommand(args.StatementType, args.Command, args.Row)
            End If
        End Sub
        Protected Overridable Sub OnRowUpdated(ByVal sender As Object, ByVal args As System.Data.Common.RowUpdatedEventArgs)
            ' Per-row counterpart that copies output values into their targets after the row's
            ' command has run.
            If Not args.Command Is Nothing Then
                Me.RetrieveValues(args.StatementType, args.Command, args.Row)
            End If
        End Sub
    End Class

End Class
