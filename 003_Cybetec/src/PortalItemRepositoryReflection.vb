' Builds portal items from the value returned by a method called through reflection. The method is
' either an Invokable-marked method from the data context or a web method of a proxy generated
' from a WSDL URL in the connection string. Admin field lists let a user choose a method for each
' setting prefix (DataSelect, DataUpdate, DataInsert, DataDelete), bind its parameters to scripted
' values, and send its out values and result to context names. BuildFromItem invokes DataSelect,
' walks the returned object as XPath nodes and wraps each node as a PortalItemReflection; SaveItem
' and DetachItem invoke the insert, update or delete method before the base handling. Context must
' be set by BuildFromItem before SaveItem, DetachItem or GenerateItemID run, because they derive
' per-item contexts from it.
Imports System.Text
Imports PortalData

Public Class PortalItemRepositoryReflection
    Inherits PortalItemRepositoryBase
    Implements IPortalItemRepositoryCMDProvider, IDataRepositoryProvider

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal clone As PortalItemRepositoryReflection)
        MyBase.New(clone)
    End Sub

    ''' <summary>
    ''' Set by BuildFromItem; SaveItem, DetachItem and GenerateItemID build per-item contexts from
    ''' it.
    ''' </summary>
    Private m_context As PortalData.DataContext
    Public Property Context() As PortalData.DataContext
        Get
            Return m_context
        End Get
        Set(ByVal value As PortalData.DataContext)
            m_context = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetMethods when the connection string has a user id, and given by Invoke to the
    ''' created object's Credentials property.
    ''' </summary>
    Private m_credentials As System.Net.ICredentials
    Public Property Credentials() As System.Net.ICredentials
        Get
            Return m_credentials
        End Get
        Set(ByVal value As System.Net.ICredentials)
            m_credentials = value
        End Set
    End Property

    ''' <summary>
    ''' Names from the pane's "Key" setting, split on commas; GenerateItemID evaluates each one
    ''' against an item.
    ''' </summary>
    Private m_primaryKeys As String()
    Public Property PrimaryKeys As String()
        Get
            Return m_primaryKeys
        End Get
        Set(ByVal value As String())
            m_primaryKeys = value
        End Set
    End Property


    Private Shared Function FieldDescriptor(ByVal group As FieldSubGroup, ByVal settingPrefix As String, ByVal label As String, ByVal fieldindex As Integer) As FieldDescriptor
        Dim descr As New FieldDescriptor(group, label, fieldindex)
        descr.FieldNamePrefix = settingPrefix
        Return descr
    End Function

    Private Shared Function FieldDescriptor(ByVal group As FieldSubGroup, ByVal settingPrefix As String, ByVal label As String, ByVal extrahtml As String, ByVal fieldindex As Integer) As FieldDescriptor
        Dim descr As New FieldDescriptor(group, label, extrahtml, fieldindex)
        descr.FieldNamePrefix = settingPrefix
        Return descr
    End Function

    ''' <summary>
    ''' The id that is stored in a setting and matched by GetMethods and Invoke; a method Find on a
    ''' type Catalog gives "Catalog.Find". Only the type name is used, without its namespace.
    ''' </summary>
    Private Shared Function MethodID(ByVal method As Reflection.MethodInfo) As String
        Return method.ReflectedType.Name & "." & method.Name
    End Function

    ''' <summary>
    ''' The item argument is not used; fields are built for context.Item.
    ''' </summary>
    Public Sub AddCMDFields(ByVal fieldlist As System.Collections.IList, ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, ByVal fieldIndex As Integer) Implements IPortalItemRepositoryCMDProvider.AddCMDFields
        Me.AddMethodFieldList(fieldlist, context, fieldsubgroup, settingPrefix, fieldIndex)
    End Sub

    Public Sub ExecuteCMD(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, ByVal settingPrefix As String) Implements IPortalItemRepositoryCMDProvider.ExecuteCMD
        Me.Invoke(context, settingPrefix)
    End Sub

    ''' <summary>
    ''' Field indexes are relative to startFieldIndex: +2 is the connection string, +6 the method
    ''' choice, and +10 onward the parameters and result. Parameter fields appear only for the
    ''' method already stored under settingPrefix, so choosing a method shows its parameters on the
    ''' next build of the list.
    ''' </summary>
    Public Sub AddMethodFieldList(ByVal fieldlist As IList, ByVal context As DataContext, ByVal group As FieldSubGroup, ByVal settingPrefix As String, ByVal startFieldIndex As Integer)

        AddConnectionFieldList(fieldlist, ProviderName, context.Item, context, settingPrefix, group, startFieldIndex)

        Dim methods As Reflection.MethodInfo() = GetMethods(context, settingPrefix)

        Dim invokeField As New PortalFieldChoice(context.Item, settingPrefix, FieldDescriptor(group, settingPrefix, "Invoke Method", startFieldIndex + 6), False, True)
        invokeField.AddItem("(Not Set)", "", False)
        ' A separator entry; its value has no dot, so it never equals a MethodID and Invoke finds
        ' no method for it.
        invokeField.AddItem("  --------------", "_0", False)

        Dim item As IPortalItem = context.Item
        Dim methodName = item.Value(settingPrefix)
        For Each m As Reflection.MethodInfo In methods
            Dim invokeKey As String = Nothing
            Dim attrs As Attribute() = m.GetCustomAttributes(GetType(PortalAction.Invokable), False)
            If attrs.Length > 0 Then
                ' Only the first Invokable attribute's Title is used as the display text.
                invokeKey = CType(attrs(0), PortalAction.Invokable).Title
            End If
            Dim mid = MethodID(m)
            ' A Nothing string compares equal to "" in VB, so a method without the attribute or
            ' with an empty title is listed by its id.
            If invokeKey = "" Then
                invokeKey = mid
            End If

            If (methodName = mid) Then
                Dim index As Integer = startFieldIndex + 10
                For Each p As Reflection.ParameterInfo In m.GetParameters
                    If p.ParameterType IsNot GetType(PortalData.DataContext) Then
                        ' Datacontext parameter is filled automaticly
                        Dim stocklistEx = New ArrayList()
                        ' Choices are the stock not-set entries, plus every enum value when the
                        ' parameter is an enum.
                        stocklistEx.AddRange(PortalData.DataCollection.StockItems_Notset)
                        If p.ParameterType.IsEnum Then
                            stocklistEx.AddRange([Enum].GetValues(p.ParameterType))
                        End If
                        ' The key is settingPrefix followed by the parameter name, which is what
                        ' Invoke reads; prefix "DataSelect" and parameter "id" give
                        ' "DataSelectid".
                        Dim fld As PortalFieldChoice = PortalData.DataCollection.CreateScriptableChoice(fieldlist, context.Item, settingPrefix & p.Name, FieldDescriptor(group, settingPrefix, "Parameter " & p.Name, index), context, False, stocklistEx.ToArray, False)
                        fld.IconURL = "icons/Rew.gif"
                        index += 1
                        ' An out parameter gets a second field, "<prefix><name>-out", that names
                        ' where its value goes; each field takes the next index, so the out field
                        ' directly follows its input field.
                        If p.IsOut Then
                            fld = PortalData.DataCollection.CreateFieldSettingChoice(fieldlist, context.Item, settingPrefix & p.Name & "-out", FieldDescriptor(group, settingPrefix, "Parameter " & p.Name, index), context, False, False, True, True, False, True)
                            fld.IconURL = "icons/Fwd.gif"
                            index += 1
                        End If
                    End If
                Next
                ' The result field takes the next free index, with key "<prefix>-result", which
                ' Invoke reads for the return value.
                Dim fldresult As PortalFieldChoice = PortalData.DataCollection.CreateFieldSettingChoice(fieldlist, context.Item, settingPrefix & "-result", FieldDescriptor(group, settingPrefix, "Result", index), context, False, False, True, True, False, True)
                fldresult.IconURL = "icons/Fwd.gif"
            End If
            ' The choice shows the title but stores the id, so renaming a title does not break a
            ' stored selection.
            invokeField.AddItem(invokeKey, mid, False)
        Next

        fieldlist.Add(invokeField)

    End Sub


    Public ReadOnly Property ProviderName As String Implements IDataRepositoryProvider.ProviderName
        Get
            Return "Cybetec.PortalItemRepositoryReflection"
        End Get
    End Property

    Overridable Sub AddConnectionFieldList(ByVal fieldlist As IList, ByVal provider As String, ByVal item As IPortalItem, ByVal context As DataContext, ByVal settingPrefix As String, ByVal fieldsubgroup As FieldSubGroup, Optional ByVal fieldIndexStart As Integer = 0)
        ' The key is settingPrefix & "ConnectionString", which the ConnectionString property
        ' reads; the choices are the names PortalAppDB reports for this provider name.
        Dim fld As New FieldDescriptor(fieldsubgroup, "ConnectionString", fieldIndexStart + 2)
        Dim connectionStringField As New PortalFieldChoice(item, settingPrefix & "ConnectionString", fld, False, True)

        For Each csname As String In PortalAppDB.AvailableConnectionStrings(context, provider)
            connectionStringField.AddItem(csname, csname, False)
        Next
        fieldlist.Add(connectionStringField)
    End Sub

    ''' <summary>
    ''' Reads the keys url, user id, password, domain, assembly and base-class from a connection
    ''' string, using the non-ODBC parsing rules (MyBase.New(False)). Every getter except Url
    ''' returns Nothing when its key is absent.
    ''' </summary>
    Public Class AssemblyConnectionStringBuilder
        Inherits System.Data.Common.DbConnectionStringBuilder

        Public Sub New(ByVal connectionString As String)
            MyBase.New(False)

            MyBase.ConnectionString = connectionString
        End Sub

        Public Property Url As String
            Get
                Return Me.Item("url")
            End Get
            Set(ByVal value As String)
                Me.Item("url") = value
            End Set
        End Property

        Public Property UserName As String
            Get
                If MyBase.ContainsKey("user id") Then
                    Return Me.Item("user id")
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                Me.Item("user id") = value

            End Set
        End Property

        Public Property Password As String
            Get
                If MyBase.ContainsKey("password") Then
                    Return Me.Item("password")
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                Me.Item("password") = value
            End Set
        End Property

        Public Property Domain As String
            Get
                If MyBase.ContainsKey("domain") Then
                    Return Me.Item("domain")
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                Me.Item("domain") = value
            End Set
        End Property
        Public Property [Assembly] As String
            Get
                If MyBase.ContainsKey("assembly") Then
                    Return Me.Item("assembly")
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                Me.Item("assembly") = value
            End Set
        End Property
        Public Property BaseClass As String
            Get
                If MyBase.ContainsKey("base-class") Then
                    Return Me.Item("base-class")
                End If
                Return Nothing
            End Get
            Set(ByVal value As String)
                Me.Item("base-class") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The stored setting is first evaluated as a script, then resolved by PortalAppDB for the
    ''' given provider, so the setting may hold a name picked from the list or an expression.
    ''' </summary>
    Default Protected Overridable ReadOnly Property ConnectionString(ByVal provider As String, ByVal paneItem As IPortalItem, ByVal context As DataContext, ByVal settingPrefix As String) As String
        Get
            Dim connString As String = PortalScript.PortalScriptedValue.EvalToString(paneItem.Value(settingPrefix & "ConnectionString", ""), context, AddressOf OnSelectorChanged, Nothing, Nothing)
            connString = PortalAppDB.GetConnectionString(connString, provider)

            Return connString
        End Get
    End Property

    ''' <summary>
    ''' The exception from the latest GetMethods call, or Nothing; it is reset at the start of each
    ''' call and read by Invoke.
    ''' </summary>
    Private m_methodsError As Exception = Nothing

    ''' <summary>
    ''' Returns an empty array on any failure, because every exception is caught and kept for
    ''' Invoke. A failure part way through the proxy types returns the methods collected so far.
    ''' </summary>
    Public Function GetMethods(ByVal context As PortalData.DataContext, ByVal settingprefix As String) As Reflection.MethodInfo()
        Dim methodlist As List(Of Reflection.MethodInfo) = New List(Of Reflection.MethodInfo)()
        m_methodsError = Nothing

        Try
            Dim connString As String = ConnectionString(ProviderName, context.Item, context, settingprefix)
            Dim methodname = context.Item.Value(settingprefix)
            ' With no connection string, only context.Invokables is searched, and only for the
            ' Invokable method whose id equals the stored setting, so the list holds at most that
            ' one method and is empty when nothing is stored yet.
            If connString = "" Then
                For Each m As Reflection.MethodInfo In context.Invokables.Methods()
                    If (m.IsDefined(GetType(PortalAction.Invokable), False) AndAlso (MethodID(m) = methodname)) Then
                        methodlist.Add(m)
                        ' Exit Try jumps to the return and hands back the list as built so far.
                        Exit Try
                    End If
                Next
                Exit Try ' no connection string  
            End If


            Dim builder As New AssemblyConnectionStringBuilder(connString)


            Dim assemblyName = builder.Assembly
            ' A connection string with an assembly key yields an empty list.
            If assemblyName <> "" Then
                Exit Try ' No client-side assemblies are supported at the moment.
            End If

            Dim url As String = builder.Url
            If url = "" Then
                Exit Try ' Not enough information.
            End If

            ' The proxy builds an assembly from the WSDL at url; only types that derive directly
            ' from SoapHttpClientProtocolExtended are scanned for methods.
            Dim proxy = New Thinktecture.Tools.Web.Services.DynamicProxy.DynamicWebServiceProxy() With {.EnableMessageAccess = True}

            Dim userName As String = builder.UserName
            If userName <> "" Then
                Dim passwd As String = builder.Password
                Dim domain As String = builder.Domain
                Dim netcred As Net.NetworkCredential = New Net.NetworkCredential(userName, passwd, domain)
                ' Kept on the instance so that Invoke can set the same credentials on the proxy
                ' object it creates.
                Me.Credentials = netcred.GetCredential(New Uri(url), "")
                proxy.Credentials = Me.Credentials
            End If

            proxy.Wsdl = url

            Dim proxyAssembly = proxy.ProxyAssembly
            If (proxyAssembly IsNot Nothing) Then

                For Each t In proxyAssembly.GetTypes()

                    If (t.BaseType Is GetType(Thinktecture.Tools.Web.Services.Extensions.SoapHttpClientProtocolExtended)) Then

                        For Each m As System.Reflection.MethodInfo In t.GetMethods(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)

                            ' DeclaredOnly limits the scan to the proxy's own public instance
                            ' methods; names starting with Begin or End are skipped, which drops
                            ' the asynchronous pairs along with any other method named that way.
                            If (Not m.Name.StartsWith("Begin") AndAlso Not m.Name.StartsWith("End")) Then
                                methodlist.Add(m)
                            End If

                        Next

                    End If
                Next

            End If


        Catch ex As Exception
            m_methodsError = ex
        End Try

        Return methodlist.ToArray

    End Function

    ''' <summary>
    ''' Returns Nothing when no method is stored or no method matches the id; if loading the
    ''' methods failed, that error is raised instead. GetMethods runs on
    ''' every call, so a web service WSDL is fetched again each time. Exceptions from the invoked
    ''' method propagate to the caller.
    ''' </summary>
    Public Function Invoke(ByVal context As PortalData.DataContext, ByVal settingPrefix As String) As Object
        Dim retval As Object = Nothing
        Dim method As System.Reflection.MethodInfo = Nothing
        Dim item As IPortalItem = context.Item
        Dim methodName = item.Value(settingPrefix)
        ' With an empty setting, Invoke returns Nothing without loading any methods.
        If (methodName <> "") Then
            For Each m As Reflection.MethodInfo In Me.GetMethods(context, settingPrefix)
                If (MethodID(m) = methodName) Then
                    method = m
                    Exit For
                End If
            Next
            ' A loading error is raised only when no method matched; a partial list that contains
            ' the method still allows the call.
            If method Is Nothing AndAlso m_methodsError IsNot Nothing Then
                Throw New Exception(String.Format("Could not load methods to call '{0}'", methodName), m_methodsError)
            End If
        End If

        If Not method Is Nothing Then
            Dim args As ArrayList = New ArrayList()
            Dim outargIndex As Integer = 0
            Dim tokenizedArgs As ArrayList = Nothing

            ' The argument log is built only while tracing is on.
            If (PortalTrace.Current().Tracing) Then
                tokenizedArgs = New ArrayList()
            End If


            For Each p As Reflection.ParameterInfo In method.GetParameters()
                ' DataContext parameters receive the current context. Every other parameter, out
                ' parameters included, is evaluated from the script in "<prefix><param name>" and
                ' converted to the parameter type.
                If (p.ParameterType Is GetType(PortalData.DataContext)) Then
                    args.Add(context)
                Else
                    Dim argValueExpression As String = context.Item.Value(settingPrefix & p.Name)
                    Dim argValue As Object = PortalScript.PortalScriptedValue.Eval(argValueExpression, context, Nothing, Nothing, Nothing)
                    Dim typedArgValue As Object = PortalHelper.ConvertToTypedValue(argValue, p.ParameterType, Nothing)

                    If (Not tokenizedArgs Is Nothing) Then
                        Dim argName As String = p.Name
                        If (argValueExpression <> "") Then
                            argName = argName & " << " & argValueExpression
                        End If
                        tokenizedArgs.Add(New NameValue(argName, typedArgValue))
                    End If
                    args.Add(typedArgValue)
                End If

            Next

            ' A new instance of the declaring type is created for each call, so that type needs a
            ' public parameterless constructor even when the method keeps no state.
            Dim methodContainer As Object = Activator.CreateInstance(method.ReflectedType)
            If (methodContainer Is Nothing) Then
                Throw New Exception(String.Format("Could not create Invokable object '{0}' to call method '{1}'", method.ReflectedType.Name, method.Name))
            End If

            If (Not Me.Credentials Is Nothing) Then
                ' Looks only for a non-indexed Credentials property of type ICredentials; types
                ' without one are called without credentials.
                Dim credProperty As System.Reflection.PropertyInfo = method.ReflectedType.GetProperty("Credentials", GetType(System.Net.ICredentials), New Type() {})
                If credProperty IsNot Nothing Then
                    credProperty.SetValue(methodContainer, Me.Credentials, New Object() {})
                End If
            End If


            Dim argArray As Object() = args.ToArray
            ' MethodInfo.Invoke writes ByRef and out results back into argArray, which is why the
            ' same array is read afterwards.
            retval = method.Invoke(methodContainer, argArray)

            ' outargIndex grows for every parameter, DataContext ones included, so it stays
            ' aligned with argArray; for (ctx, id, out total), total is read at index 2.
            For Each p As Reflection.ParameterInfo In method.GetParameters()

                If (p.ParameterType IsNot GetType(PortalData.DataContext)) AndAlso (p.IsOut) Then

                    ' returns result in out param(s)
                    Dim resultNameList As String = context.Item.Value(settingPrefix & p.Name & "-out")
                    If (resultNameList <> "") Then
                        ' Each comma-separated name receives the same value; names are not
                        ' trimmed, so "a, b" sets " b". DBNull is turned into Nothing first.
                        For Each resultName As String In resultNameList.Split(",")
                            If (TypeOf (argArray(outargIndex)) Is System.DBNull) Then
                                argArray(outargIndex) = Nothing
                            End If
                            context.SetValue(resultName, argArray(outargIndex), True)
                        Next
                    End If

                    If (Not tokenizedArgs Is Nothing) Then
                        Dim argName As String = p.Name
                        If (resultNameList <> "") Then
                            argName = argName & " >> " & resultNameList
                        End If
                        tokenizedArgs.Add(New NameValue(argName, argArray(outargIndex)))
                    End If

                End If

                outargIndex += 1

            Next


            ' the returned value of the method
            Dim resultlist As String = context.Item.Value(settingPrefix & "-result")
            If (resultlist <> "") Then
                ' The return value is stored the same way under every listed name, without the
                ' DBNull conversion applied to out values.
                For Each result As String In resultlist.Split(",")
                    context.SetValue(result, retval, True)
                Next
            End If

            If (Not tokenizedArgs Is Nothing) Then
                Dim argName As String = "Result"
                If (resultlist <> "") Then
                    argName = argName & " >> " & resultlist
                End If
                tokenizedArgs.Add(New NameValue(argName, PortalHelper.DumpToString(retval)))
            End If

            If (Not tokenizedArgs Is Nothing) Then
                PortalTrace.Current().Trace(PortalTrace.TraceTypeAction, "Invoke", methodName, method.Name, tokenizedArgs.ToArray)
            End If

        End If
        Return retval
    End Function

    Public Function GetLists(ByVal context As Object) As String()
        Dim allListNames As New List(Of String)
        Try
            Dim parsedData As Object = Me.Invoke(context, "DataSelect")
            ' Nothing and value-type results yield no lists, since they cannot be navigated as
            ' nodes.
            If Not parsedData Is Nothing AndAlso Not parsedData.GetType.IsValueType Then
                Dim data As PortalObjectXPathNavigator = New PortalObjectXPathNavigator(parsedData)

                Dim iter2 = data.Lists
                While iter2.MoveNext()

                    Dim listdef As PortalObjectXPathNavigator = iter2.Current
                    If (listdef.Index < 1) Then
                        Dim nav = listdef.Clone()
                        Dim listpath = "/" & nav.Name

                        While (nav.MoveToParent AndAlso nav.NodeType <> Xml.XPath.XPathNodeType.Root)
                            Dim listName As String = nav.GetAttribute("name", Nothing)

                            If (listName <> "") Then
                                listpath = "/" & nav.Name & "[@name=""" & listName & """]" & listpath
                            Else
                                listpath = "/" & nav.Name & listpath
                            End If
                        End While

                        If Not allListNames.Contains(listpath) Then
                            allListNames.Add(listpath)
                        End If
                    End If
                End While

            End If

        Catch ex As Exception

        End Try

        Return allListNames.ToArray()
    End Function


    ''' <summary>
    ''' Building this list calls the DataSelect method through GetLists. Each group uses base index
    ''' 50 within its own group, and getOnly limits the list to the select group.
    ''' </summary>
    Public Overrides Function GetAdminFieldList(ByVal item As IPortalItem, ByVal context As PortalData.DataContext, Optional ByVal getOnly As Boolean = False) As System.Collections.IList
        Dim fieldlist As New ArrayList

        Dim allListNames As String() = Me.GetLists(context)
        PortalData.DataCollection.CreateScriptableChoice(fieldlist, item, "Filter", PortalData.DataSourceSourceFilter, context, False, allListNames, False)

        Me.AddMethodFieldList(fieldlist, context, FieldGroups.DataSourceSelect, "DataSelect", 50)

        If Not getOnly Then

            Me.AddMethodFieldList(fieldlist, context, FieldGroups.DataSourceUpdate, "DataUpdate", 50)
            Me.AddMethodFieldList(fieldlist, context, FieldGroups.DataSourceInsert, "DataInsert", 50)
            Me.AddMethodFieldList(fieldlist, context, FieldGroups.DataSourceDelete, "DataDelete", 50)
        End If

        Return fieldlist
    End Function



    ''' <summary>
    ''' Fallback id counter; it is never reset, so ids keep rising across builds on the same
    ''' instance.
    ''' </summary>
    Private m_primaryKeyCount As Integer = 0
    ''' <summary>
    ''' Joins the evaluated key values with ":" and uses the result only when it is numeric;
    ''' otherwise the counter supplies the id. Key "id" = 42 gives "42"; keys a=1 and b=2 give
    ''' "1:2", which is not numeric, so the next counter value is used. A key that fails to evaluate
    ''' adds nothing, and a failing first key adds no separator either.
    ''' </summary>
    Protected Function GenerateItemID(ByVal item As PortalItemReflection) As String
        Dim sb As New StringBuilder()

        Dim itemHandle As New PortalData.DataContext(Me.Context, Me.Context.Item, item, Me.Context.Pane)

        If (Not Me.PrimaryKeys Is Nothing) Then

            For Each pkField As String In Me.PrimaryKeys
                Dim fieldValue As Object = Nothing
                If (sb.Length > 0) Then
                    sb.Append(":")
                End If
                If (itemHandle.Eval(pkField, fieldValue, Nothing, Nothing)) Then
                    sb.Append(fieldValue.ToString)
                End If
            Next

        End If
        Dim itemId As String = sb.ToString

        If (sb.Length = 0 OrElse Not IsNumeric(itemId)) Then
            m_primaryKeyCount += 1
            Return m_primaryKeyCount.ToString
        End If

        Return itemId
    End Function

    Public Overrides Function BuildFromItem(ByVal paneItem As IPortalItem, ByVal context As DataContext, Optional ByVal options As IPortalItemRepository.BuildOptions = Nothing, Optional ByVal errorHandler As IPortalItemRepository.ReportErrorEventHandler = Nothing) As Boolean
        ' Set first because Invoke, GenerateItemID and later saves depend on Context.
        Collection.ItemParent = paneItem
        Me.Context = context

        Try
            Dim primaryKeysValue As String = paneItem.Value("Key")
            If (primaryKeysValue = "") Then
                Me.m_primaryKeys = Nothing
            Else
                ' Split on commas without trimming, so names must not contain spaces after the
                ' commas.
                Me.m_primaryKeys = primaryKeysValue.Split(",")
            End If
            Dim parsedData As Object = Me.Invoke(context, "DataSelect")

            If parsedData IsNot Nothing Then
                ' The settings list is replaced only when DataSelect returned a value.
                Me.m_settingsList = New ArrayList
                If Not parsedData.GetType.IsValueType Then
                    Dim data As PortalObjectXPathNavigator = New PortalObjectXPathNavigator(parsedData)

                    Dim filter As String = paneItem.Value("Filter")

                    Dim iter2 As Xml.XPath.XPathNodeIterator
                    ' A Filter setting is applied as an XPath expression; without one, the direct
                    ' element children of the root become items.
                    If (filter <> "") Then
                        iter2 = data.Select(filter)
                    Else
                        iter2 = data.SelectChildren(Xml.XPath.XPathNodeType.Element)
                    End If

                    While iter2.MoveNext()


                        Dim item As New PortalItemReflection(Me, iter2.Current.TypedValue)

                        If (options.Flags And RepositoryBuildFlags.NoItems) = 0 Then

                            item.ItemID = GenerateItemID(item)
                            Me.m_collection.AttachChild(item)
                            Me.m_itemList.Add(item)

                        Else
                            ' With NoItems, no items are attached; instead the distinct setting
                            ' names of every node are gathered to describe the schema.
                            For Each key As String In item.ItemSettings(True)
                                If Not Me.m_settingsList.Contains(key) Then
                                    Me.m_settingsList.Add(key)
                                End If
                            Next

                        End If
                    End While

                Else

                    ' A value-type result becomes a single item with ItemID 0.
                    Dim item As New PortalItemReflection(Me, parsedData)
                    If (options.Flags And RepositoryBuildFlags.NoItems) = 0 Then

                        item.ItemID = 0
                        Me.m_collection.AttachChild(item)
                        Me.m_itemList.Add(item)

                    Else
                        For Each key As String In item.ItemSettings(True)
                            If Not Me.m_settingsList.Contains(key) Then
                                Me.m_settingsList.Add(key)
                            End If
                        Next

                    End If
                End If

            End If

        Catch ex As Exception
            ' Failures are reported through OnError, and the method still returns True.
            Me.OnError(New PortalItemErrorEventArgs("Notice_ReadError", paneItem, ex))
        End Try

        Return True
    End Function


    Public Overrides Function SaveItem(ByVal _item As IPortalItem) As IPortalItemRepository.SaveResults
        ' The per-item context makes the parameter scripts evaluate against the item being saved.
        ' IsNew chooses insert over update, and an exception from Invoke skips the base save.
        Dim handle As PortalData.DataContext = New DataContext(Me.Context, Me.Context.Item, _item, Me.Context.Pane)
        If (_item.IsNew) Then
            Me.Invoke(handle, "DataInsert")
        Else
            Me.Invoke(handle, "DataUpdate")
        End If

        Return MyBase.SaveItem(_item)

    End Function

    Public Overrides Sub DetachItem(ByVal _item As IPortalItem)
        Dim handle As PortalData.DataContext = New DataContext(Me.Context, Me.Context.Item, _item, Me.Context.Pane)
        ' The delete method runs first; if it throws, the base detach does not happen.
        Me.Invoke(handle, "DataDelete")
        MyBase.DetachItem(_item)
    End Sub


    Public Overrides Function Clone() As Object
        ' Uses the copy constructor; what it carries over is decided by the base constructor.
        Return New PortalItemRepositoryReflection(Me)
    End Function

End Class
