Option Strict Off
Option Explicit On 

Imports System
Imports System.Web.UI
Imports System.Collections.Generic
Imports Cybetec.ExpressionEvaluator
Imports System.Text.RegularExpressions
Imports Microsoft.JScript
Imports Microsoft.JScript.Eval
Imports Microsoft.JScript.Import
Imports Microsoft.Vsa
Imports System.Reflection


''' <summary>
''' Evaluates portal expressions embedded in text and scripts. User VB code is wrapped in a
''' generated class, compiled in memory and run against a data context, while JScript code runs
''' through one shared engine held under a lock. PortalScriptedValue.Eval scans a string for {expr}
''' inlays and tries, in order, the context's own evaluator, data-binder terms starting with "#",
''' named standard values, then "=" expressions through Evaluator and "@" JScript through ExecuteJS,
''' joining the results with the plain text. PortalScriptCache keeps compiled scripts in the ASP.NET
''' cache by signature. EvalToDBType and the type maps convert results for database parameters, and
''' the ClientScript classes render or register script tags in the order they were added.
''' </summary>
Public Class PortalScript
  ''' <summary>
  ''' Text of the first non-warning compiler error; Execute returns it when compilation failed.
  ''' </summary>
  Private m_comperror As String
  ''' <summary>
  ''' Source inserted into the generated Eval body; PortalScriptCache compares it to spot a cache
  ''' entry that holds different code under the same signature.
  ''' </summary>
  Private m_code As String
  ''' <summary>
  ''' Compiled in-memory assembly; Nothing means not compiled or failed, and Execute then reports
  ''' m_comperror instead of running.
  ''' </summary>
  Private m_compresult As System.CodeDom.Compiler.CompilerResults
  ''' <summary>
  ''' ExecuteJS disposes the shared engine once the shared execution count exceeds this number.
  ''' </summary>
  Private Const MAX_EXECUTIONS_BEFORE_RESET As Integer = 1000
  ''' <summary>
  ''' One JScript engine shared by every caller in the process, created lazily inside ExecuteJS.
  ''' </summary>
  Private Shared m_jscriptEngine As JScriptEngine = Nothing
  Private Shared m_jscriptEngineExecutions As Integer = 0
  ''' <summary>
  ''' The lock object is the PortalScript Type object, so every ExecuteJS call in the process runs
  ''' one at a time.
  ''' </summary>
  Private Shared m_jscriptEngineSync As Object = GetType(PortalScript)


  ' compile the code
  Public Sub New(ByVal Code As String, Optional ByVal DoCompile As Boolean = True)
    ' With DoCompile False the caller must call Compile itself; PortalScriptCache does this so it
    ' can cache only scripts that compiled.
    m_code = Code

    If DoCompile Then
      Compile()
    End If
  End Sub

  ' evaluate a script using jscript.net
  Public Shared Function ExecuteJS(ByVal code As String, ByVal context As PortalData.DataContext, ByVal Result As ScriptResult) As Boolean
    ' Binds the context objects as JScript globals, evaluates code, then clears them in Finally so
    ' the shared engine keeps no reference to this context between calls. Returns True with
    ' Result.m_value set, or False with Result.m_error set; the outer Catch covers failures in
    ' creating the engine or reading context properties, such as a Nothing context.
    Try
      Try

        ' The lock is held from setting the globals until clearing them, so one caller's Context
        ' is never visible to another caller's code.
        SyncLock m_jscriptEngineSync

          ' init
          If m_jscriptEngine Is Nothing Then
            ' Also rebuilds the engine after a reset has set it to Nothing.
            m_jscriptEngine = New JScriptEngine()
          End If

          ' init global jscript varibles
          m_jscriptEngine.SetField("Context", context)
          ' Each line reads a property of context, so a Nothing context or SessionContext fails
          ' here and ends in the outer Catch.
          m_jscriptEngine.SetField("Site", context.Site)
          m_jscriptEngine.SetField("Selectors", context.SessionContext.Selectors)
          m_jscriptEngine.SetField("Pane", context.Pane)
          m_jscriptEngine.SetField("Item", context.Item)
          m_jscriptEngine.SetField("Panes", context.Panes)
          m_jscriptEngine.SetField("DataItem", context.DataItem)

          ' eval
          Try
            ' Eval returns the value of the last JScript statement; the Return still runs the
            ' Finally block before leaving.
            Result.m_value = m_jscriptEngine.Eval(code)
            Return True
          Catch ex As System.Exception
            ' Full exception text, including the stack trace.
            Result.m_error = ex.ToString()
            Return False
          Finally
            ' reset global jscript variables
            m_jscriptEngine.SetField("Context", Nothing)
            ' Every global set above is cleared here, even when Eval threw.
            m_jscriptEngine.SetField("Site", Nothing)
            m_jscriptEngine.SetField("Selectors", Nothing)
            m_jscriptEngine.SetField("Pane", Nothing)
            m_jscriptEngine.SetField("Item", Nothing)
            m_jscriptEngine.SetField("Panes", Nothing)
            m_jscriptEngine.SetField("DataItem", Nothing)

            ' check, if the m_jscriptEngine is to be reseted
            m_jscriptEngineExecutions += 1

            ' Example: with the limit 1000, the 1001st call disposes the engine after its
            ' evaluation, and the following call builds a new engine with a new global scope,
            ' dropping anything scripts left there.
            If (m_jscriptEngineExecutions > MAX_EXECUTIONS_BEFORE_RESET) Then
              m_jscriptEngine.Dispose()
              m_jscriptEngine = Nothing
            End If
          End Try

        End SyncLock
      Catch ex As System.Exception
        ' Only the message is kept here, unlike the full text kept for evaluation errors.
        Result.m_error = "Could not Initialize JScript Engine: " & ex.Message
        Return False
      End Try
    Finally
    End Try
  End Function

  ' compile
  Private Function Compile() As Boolean
    ' Wraps m_code in a generated class _PortalExpression whose Eval(Context) runs the code inside
    ' With Context, so the code can reach context members with a leading dot and must assign
    ' Result to return a value. Returns True and keeps m_compresult on success; otherwise stores
    ' the first error text and clears m_compresult.
    Dim Params As New System.CodeDom.Compiler.CompilerParameters(New String() {"mscorlib.dll"})
    ' Compiles straight into an assembly loaded in the current application domain, without writing
    ' an assembly file.
    Params.GenerateInMemory = True
    Params.ReferencedAssemblies.Add("System.dll")
    Params.ReferencedAssemblies.Add("System.Web.dll")

    ' add the portal DLL
    Dim codebase As String = System.Reflection.Assembly.GetAssembly(GetType(PortalScript)).CodeBase
    ' CodeBase is a URI; LocalPath turns it into a file path the compiler accepts, letting the
    ' generated code reference DataContext.
    Params.ReferencedAssemblies.Add(New Uri(codebase).LocalPath)

    ' generate expression
    Dim Begin As String = "Imports System" + vbCrLf + _
                          "Imports System.Web.UI" + vbCrLf + _
                          "Public Class _PortalExpression" + vbCrLf + _
                          "  Public Function Eval( Context as Cybetec.PortalData.DataContext ) as Object" + vbCrLf + _
                          "    Dim Result as Object = Nothing" + vbCrLf + _
                          "    With Context" + vbCrLf

    ' The user code sits between Begin and End on its own lines; for example the code "Result =
    ' .Item" yields a method that returns Context.Item.
    Dim [End] As String = vbCrLf + _
                          "    End With" + vbCrLf + _
                          "    return Result" + vbCrLf + _
                          "  end function" + vbCrLf + _
                          "end class" + vbCrLf

    Dim Codeprovider As New Microsoft.VisualBasic.VBCodeProvider()
    Dim Compiler As System.CodeDom.Compiler.ICodeCompiler = Codeprovider.CreateCompiler()
    ' Compile problems come back in Errors rather than as exceptions.
    m_compresult = Compiler.CompileAssemblyFromSource(Params, Begin + m_code + [End])

    ' errors?
    If m_compresult Is Nothing Or m_compresult.Errors.HasErrors Then
      ' Only the first non-warning error is kept.
      For Each ce As System.CodeDom.Compiler.CompilerError In m_compresult.Errors
        If Not ce.IsWarning Then
          m_comperror = ce.ErrorText
          Exit For
        End If
      Next
      ' Clearing this makes Execute return m_comperror instead of running anything.
      m_compresult = Nothing
      Return False
    End If

    Return True
  End Function

  ' execute the code
  Public Function Execute(ByVal context As PortalData.DataContext, ByVal Result As ScriptResult) As Boolean
    ' Creates a fresh _PortalExpression instance per call and calls Eval late-bound (Option Strict
    ' Off), so no state carries over between runs. Exceptions thrown by the user code are caught
    ' and returned as full text in Result.m_error with False.
    If Not m_compresult Is Nothing Then

      ' instanciate class
      Dim objExpression As Object
      Try
        ' CreateInstance returns Nothing when the type name is not found in the assembly, handled
        ' just below.
        objExpression = m_compresult.CompiledAssembly.CreateInstance("_PortalExpression")
        If objExpression Is Nothing Then
          Result.m_error = "Could not instanciate the expression."
          Return False
        End If

        ' call eval
        Result.m_value = objExpression.Eval(context)

        ' return success
        Return True
      Catch ex As System.Exception
        Result.m_error = ex.ToString()
        Return False
      End Try
    Else
      ' After a failed compile this is the compiler message; if Compile was never called it is
      ' Nothing.
      Result.m_error = m_comperror
      Return False
    End If
  End Function

  ' Script context
  Class ScriptContext
  End Class

  ' Script result
  Public Class ScriptResult
    ''' <summary>
    ''' Evaluation result; m_error below carries the failure text, and the evaluators signal which
    ''' one applies through their Boolean return.
    ''' </summary>
    Public m_value As Object
    Public m_error As String
  End Class


  ' jscript engine
  Public Class JScriptEngine
    Implements IDisposable

    'The commonNamespaces array is used to initialize other namespaces rather
    'than those that are already imported by the global scope.
    Private commonNamespaces As String() = New String() {"System", "System.Collections", "System.ComponentModel", "System.Data", _
                                                         "System.Web", "System.Xml", "Cybetec"}
    'The commonAssemblies array contains assemblies referenced by the application. 
    'This is used to import the assemblies that are not automatically imported 
    'by the global scope.
    Private commonAssemblies As String() = New String() {"mscorlib", "System", "System.Data", "System.Web", "System.Xml", ""}


    ''' <summary>
    ''' Stays Nothing until the first SetField, GetField or Eval; UninitializeJScriptDotNetEngine
    ''' returns it to Nothing so the next use builds a new scope.
    ''' </summary>
    Dim m_jscriptGlobalScope As GlobalScope = Nothing
    ''' <summary>
    ''' Maps a field name to the FieldInfo added to the global scope, so repeated SetField calls
    ''' reuse the same JScript global instead of adding it again.
    ''' </summary>
    Private m_jscriptExternalFields As New Hashtable()

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Disposing closes the VSA engine behind the global scope.
      UninitializeJScriptDotNetEngine()
    End Sub

    ' uninitialize the global scope
    Public Sub UninitializeJScriptDotNetEngine()
      ' A second call finds the scope already Nothing and does nothing.
      If Not m_jscriptGlobalScope Is Nothing Then
        ' stop the VSA engine associated with this global scope.
        CType(m_jscriptGlobalScope.engine, BaseVsaEngine).Close()
        m_jscriptGlobalScope = Nothing
      End If
    End Sub

    ' initialize the global scope
    Public Sub InitializeJScriptDotNetEngine()
      ' This method initializes the JScriptEngine and 
      ' imports the common namespaces.
      If (m_jscriptGlobalScope Is Nothing) Then
        ' The last, empty slot of commonAssemblies receives this assembly's path so JScript code
        ' can use its types.
        Dim codebase As String = System.Reflection.Assembly.GetAssembly(GetType(PortalScript)).CodeBase
        commonAssemblies(commonAssemblies.Length - 1) = codebase.Substring(8)
        ' Creates a VSA engine that references the listed assemblies and returns its global scope.
        m_jscriptGlobalScope = Vsa.VsaEngine.CreateEngineAndGetGlobalScope(False, commonAssemblies)

        ' This allows to refer, for example, the Math class as simply Math 
        ' instead of fully qualifying it as "System.Math".
        ' First the namespaces in the commonNamespaces array are imported, as configured.
        For Each ns As String In commonNamespaces
          ' Import failures are swallowed so one missing namespace does not stop the others from
          ' being imported.
          Try
            ' Nothing entries are skipped.
            If Not ns Is Nothing AndAlso ns IsNot String.Empty Then
              ' Import namespace to the current engine
              JScriptImport(ns, m_jscriptGlobalScope.engine)
            End If
          Catch
          End Try
        Next
      End If
    End Sub

    ' set a field
    Public Sub SetField(ByVal fieldname As String, ByVal value As Object)
      ' The first field set builds the scope.
      If (m_jscriptGlobalScope Is Nothing) Then
        InitializeJScriptDotNetEngine()
      End If

      Dim field As FieldInfo = Nothing

      If m_jscriptExternalFields.Contains(fieldname) Then
        field = m_jscriptExternalFields(fieldname)
      Else
        ' AddField creates a JScript global variable; its FieldInfo is stored so later calls set
        ' the same variable.
        field = m_jscriptGlobalScope.AddField(fieldname)
        m_jscriptExternalFields(fieldname) = field
      End If

      ' set the value
      field.SetValue(m_jscriptGlobalScope, value)
    End Sub

    ' get a field
    Public Function GetField(ByVal fieldname As String) As Object
      ' Builds the scope if needed, but a name never set returns Nothing without being added.
      If (m_jscriptGlobalScope Is Nothing) Then
        InitializeJScriptDotNetEngine()
      End If

      Dim field As FieldInfo = Nothing

      If m_jscriptExternalFields.Contains(fieldname) Then
        field = m_jscriptExternalFields(fieldname)
        Return field.GetValue(m_jscriptGlobalScope)
      End If

      Return Nothing
    End Function

    ' eval
    Public Function Eval(ByVal jscriptCode As String) As Object
      ' Builds the scope on first use, then evaluates in it, so globals set through SetField are
      ' visible to the code.
      If (m_jscriptGlobalScope Is Nothing) Then
        InitializeJScriptDotNetEngine()
      End If

      ' Call eval on our JScript.NET engine that we created here.
      Dim ret As Object = JScriptEvaluate(jscriptCode, m_jscriptGlobalScope.engine)

      ' return the result of evaluating the expression
      Return ret
    End Function
  End Class

  ' cache
  Public Class PortalScriptCache
    ' create a signature
    Public Shared Sub Sign(ByVal Code As String, ByVal Site As String, ByRef Signature As String)
      ' With a site, the signature includes the current time text, so each call gives a new key;
      ' without one it is "IS_" plus the code's hash code, so equal code gives an equal key within
      ' a process, e.g. hash 12345 gives "IS_12345".
      If Site IsNot Nothing Then
        Signature = "IS_" + Site + Now.ToString()
      Else
        ' no or obsolete sigature
        ' We have to make a new one
        Signature = "IS_" + Code.GetHashCode().ToString
      End If
    End Sub

    ' evaluates the code, signature was calculated by the compiler with the code
    Public Shared Function Eval(ByVal Signature As String, ByVal Code As String, ByVal context As PortalData.DataContext, ByVal Result As ScriptResult) As Boolean
      ' Signature is ByVal, so the computed value lives only within this call.
      If Signature Is Nothing Then
        Sign(Code, Nothing, Signature)
      End If

      ' look into cache
      ' if nothing or different code, create
      ' eval
      Dim sc As PortalScript = System.Web.HttpContext.Current.Cache.Item(Signature)
      ' A cached script whose code differs is treated as a miss, which covers two code strings
      ' whose hash codes collide.
      If (sc Is Nothing) OrElse sc.m_code <> Code Then
        ' Compiled explicitly so the result decides whether to cache.
        sc = New PortalScript(Code, False)

        If sc.Compile() Then

          ' Only scripts that compiled are cached, with a 20-minute sliding expiration and no
          ' absolute expiry; failed scripts are rebuilt on every call and report their compile
          ' error through Execute.
          System.Web.HttpContext.Current.Cache.Add(Signature, sc, Nothing, Date.MaxValue, TimeSpan.FromMinutes(20), System.Web.Caching.CacheItemPriority.BelowNormal, Nothing)
        End If
      End If

      ' eval
      Return sc.Execute(context, Result)
    End Function
  End Class

  ' PortalScriptedValue
  Class PortalScriptedValue
    ''' <summary>
    ''' Recognises keyword names case-insensitively, optionally followed by ":format"; sets value
    ''' and returns True, or returns False and leaves value untouched. Example: "today:yyyy" splits
    ''' into "today" and "yyyy", sets value to Date.Today, then replaces it with its formatted
    ''' string.
    ''' </summary>
    Public Shared Function EvalStandardValues(ByVal expression As String, ByRef value As Object) As Boolean
      ' first look for any formatting
      Dim i As Integer = expression.IndexOf(":"c)
      Dim format As String = String.Empty
      If i >= 0 Then
        format = expression.Substring(i + 1)
        expression = expression.Substring(0, i)
      End If

      Dim bResult As Boolean = True
      Select Case expression.ToLower()
        Case "today" : value = Date.Today
        Case "now" : value = Date.Now
        Case "utcnow" : value = Date.UtcNow
        Case "time" : value = Date.Now.ToString("t")
        Case "blank", "empty" : value = ""
        Case "dbnull" : value = System.DBNull.Value
        Case "null", "nothing" : value = Nothing
        Case "true" : value = True
        Case "false" : value = False
        Case "opencurly" : value = "{"
        Case "closecurly" : value = "}"
        Case "cr" : value = vbCr
        Case "lf" : value = vbLf
        Case "crlf" : value = ControlChars.CrLf
        Case "wf_version_" : value = PortalHelper.AssemblyVersionString(Nothing)
        Case "wf_additem_" : value = SpecialIDs.ID_ADDNEWITEM
        Case Else
          bResult = False
      End Select

      ' apply formatting
      If bResult AndAlso format <> "" Then
        value = PortalHelper.SafeCStr(value, "", format)
      End If

      Return bResult
    End Function

    ' DataBinderEval
    Public Shared Function DataBinderEval(ByVal term As String, ByVal context As PortalData.DataContext, ByVal result As ScriptResult) As Boolean
      ' Handles terms starting with "#": "#FindPane(name).path" binds path against the named pane,
      ' any other "#path" binds against the context. Every "#" term returns True even when binding
      ' fails, leaving "!Error!" and the message, so callers stop trying other evaluators;
      ' anything else returns False.
      If Microsoft.VisualBasic.Left(term, 1) = "#" Then
        ' Static, so the regex is built once for all calls. Example: "#FindPane(Header).Title"
        ' gives group 1 "Header" and group 2 "Title".
        Static rxFindPane As New Regex("#FindPane\((?<1>[^\)]*)\)\.(?<2>.*)", RegexOptions.Compiled Or RegexOptions.ExplicitCapture Or RegexOptions.IgnoreCase)

        Dim dataitem As Object = context
        Dim bindterm As String

        ' a bit complicated
        Dim match As Match = rxFindPane.Match(term)
        If match.Success Then
          ' find a named pane, #FindPane(name)
          dataitem = context.Panes(match.Groups(1).Value)
          bindterm = match.Groups(2).Value
        Else
          ' normal case
          bindterm = term.Substring(1)
        End If

        ' to the data binder
        Try
          ' DataBinder.Eval resolves dotted property paths and indexers through reflection.
          result.m_value = DataBinder.Eval(dataitem, bindterm)
        Catch ex As System.Exception
          PortalTrace.Current().Trace(PortalTrace.TraceTypeError, "Script Error", ex.Source, ex.Message, Nothing)
          result.m_error = ex.Message
          result.m_value = "!Error!"
        End Try

        Return True
      Else
        Return False
      End If
    End Function

    ' Eval
    Public Shared Function Eval( _
      ByVal ClearString As String, _
      ByVal context As PortalData.DataContext, _
      Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
      Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing, _
      Optional ByVal additionalVariables As Evaluator.GetVariableEventHandler = Nothing _
      ) As Object

      ' Splits the string into plain text followed by {expression} pairs and evaluates each
      ' expression. A string made of exactly one expression returns that value with its own type;
      ' any surrounding text turns the result into a concatenated string. Example: "{today}"
      ' returns a Date, while "Day {today}" returns a string.
      If ClearString = "" Then Return ClearString

      ' compiled regex
      Static exprMatcher As Regex = Nothing
      ' Group 1 is the text before a brace, group 2 the text inside, which cannot contain braces;
      ' literal braces come from the opencurly and closecurly standard values.
      If exprMatcher Is Nothing Then exprMatcher = New Regex("(?<1>[^{]*)\{(?<2>[^}]*)\}", RegexOptions.Compiled Or RegexOptions.ExplicitCapture Or RegexOptions.IgnoreCase)

      ' find all inlay expressions
      ' of the form <plain>{<expr>}...
      Dim result As Object
      Dim match As Match, start As Integer
      Dim expression As String, value As PortalScript.ScriptResult


      result = Nothing
      start = 0
      match = exprMatcher.Match(ClearString)
      ' Without any braces the input is returned unchanged.
      If (match.Success) Then
        ' evaluate all the expressions
        While match.Success
          ' evaluate the expression
          value = New PortalScript.ScriptResult()
          expression = match.Groups(2).Value

          ' Evaluators are tried in order and the first returning True supplies the value.
          If context.Eval(expression, value.m_value, changedHandler, changingHandler) Then
            ' ok, nothing to do
          ElseIf DataBinderEval(expression, context, value) Then
            ' ok, nothing to do
          ElseIf EvalStandardValues(expression, value.m_value) Then
            ' ok, nothing to do
          Else
            ' error or unknown or not supported
            value.m_value = "!Error!"
            ' Fallback by the first non-space character: "=" runs the rest of the expression
            ' through Evaluator, "@" runs it as JScript, any other character leaves "!Error!". For
            ' "=1+2" the Evaluator receives "1+2".
            For Each c As Char In expression

              If c = "="c Then
                ' VB Expression
                Try
                  ' A new DataContext built from context serves as the Evaluator's extra functions
                  ' and variable source, carrying the selector handlers.
                  Dim cloneContext As New PortalData.DataContext(context)
                  Dim e As Evaluator = New Evaluator()
                  e.ExtraFunctions = cloneContext
                  If additionalVariables IsNot Nothing Then
                    ' additionalVariables is subscribed before the context's own GetVariable
                    ' handler.
                    AddHandler e.GetVariable, additionalVariables
                  End If
                  AddHandler e.GetVariable, AddressOf cloneContext.GetVariable
                  cloneContext.ChangedHandler = changedHandler
                  cloneContext.ChangingHandler = changingHandler
                  value.m_value = e.Eval(expression.Substring(1))
                Catch ex2 As System.Exception
                  ' Failures are traced and the value stays "!Error!".
                  PortalTrace.Current().Trace(PortalTrace.TraceTypeError, "Scripting Error", expression, ex2.Message, Nothing)
                End Try
                Exit For
              ElseIf c = "@"c Then
                ' JScript Code
                If Not ExecuteJS(expression.Substring(1), context, value) Then
                  ' On failure the error is traced and the value stays "!Error!".
                  PortalTrace.Current().Trace(PortalTrace.TraceTypeError, "Script Error", "Javascript", value.m_error, Nothing)
                End If
                Exit For
              ElseIf c <> " "c Then
                ' Everything else not starting with ' ' and alphanumeric
                Exit For
              End If
            Next

          End If

          ' concat
          Dim text As String = match.Groups(1).Value

          ' bind selectors
          If Not value.m_value Is Nothing AndAlso TypeOf value.m_value Is IPortalSelectable Then
            ' The handlers are attached so the caller hears selector changes, and the selectable's
            ' current Value replaces the object itself.
            Dim selectable As IPortalSelectable = CType(value.m_value, IPortalSelectable)
            If Not changedHandler Is Nothing Then AddHandler selectable.SelectorChanged, changedHandler
            If Not changingHandler Is Nothing Then AddHandler selectable.SelectorChanging, changingHandler
            value.m_value = selectable.Value
          End If

          ' While result is Nothing and there is no leading text, the raw value is kept with its
          ' type; once text appears, result becomes a string. Example: "{a}{b}" keeps a's value,
          ' then turns it to a string and appends b.
          If Not result Is Nothing OrElse text.Length > 0 Then
            ' concat
            If result Is Nothing Then
              ' An earlier Nothing value starts the concatenation from an empty string.
              result = ""
            ElseIf TypeOf result Is String Then
            Else
              result = result.ToString()
            End If
            result &= match.Groups(1).Value & PortalHelper.SafeCStr(value.m_value)
          Else
            ' first match (m_value), set result and we are done
            result = value.m_value
          End If

          ' next
          start = match.Index + match.Length
          ' start marks the end of the last match so the trailing text can be appended.
          match = match.NextMatch()
        End While

        ' final concat
        Dim rest As String = ClearString.Substring(start)
        ' Text after the last closing brace, such as "!" in "Hi {x}!".
        If rest.Length > 0 Then
          If result Is Nothing Then result = ""
          result = result.ToString() + rest
        End If

      Else
        ' no replacement needed
        result = ClearString
      End If

      Return result
    End Function

    ' EvalToString
    Public Shared Function EvalToString(ByVal ClearString As String, _
                                ByVal context As PortalData.DataContext, _
                                Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                                Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing, _
                                Optional ByVal additionalVariables As Evaluator.GetVariableEventHandler = Nothing) As String

      ' Byte arrays become Base64 text rather than the type name ToString would give.
      If ClearString = "" Then Return ""

      Dim result As Object = Eval(ClearString, context, changedHandler, changingHandler, additionalVariables)


      If TypeOf result Is Byte() Then
        Return PortalHelper.Base64Encode(CType(result, Byte()))
      ElseIf result IsNot Nothing Then
        Return PortalHelper.SafeCStr(result.ToString())
      Else
        Return ""
      End If
    End Function

    ''' <summary>
    ''' Converts a value for a parameter of the given DbType, using DBNull.Value or Nothing as NULL
    ''' per useDBNull. Empty strings become NULL except for string types, and DBNull passes through.
    ''' With useSafeConversions off, bad input throws; with it on, the Safe helpers get NULL as
    ''' their fallback.
    ''' </summary>
    Public Shared Function EvalToDBType(ByVal value As Object, ByVal dbtype As System.Data.DbType, _
    Optional ByVal useDBNull As Boolean = True, _
     Optional ByVal useSafeConversions As Boolean = False) As Object

      ' IIf evaluates both branches; both are plain values here.
      Dim NULL As Object = IIf(useDBNull, DBNull.Value, Nothing)

      ' conversion
      If value Is Nothing Then
        Return NULL
      End If

      ' translate empty strings into Databaase NULLs. 
      If TypeOf value Is String AndAlso value = "" Then

        ' Example: "" with DbType.Int32 returns DBNull.Value by default, while "" with
        ' DbType.String stays "".
        Select Case dbtype
          Case Data.DbType.String, Data.DbType.AnsiString, Data.DbType.StringFixedLength, Data.DbType.AnsiStringFixedLength
          Case Else
            value = NULL
        End Select
      ElseIf value Is DBNull.Value Then
      Else
        ' convert object to expected value
        Select Case dbtype
          Case Data.DbType.String, Data.DbType.AnsiString, Data.DbType.StringFixedLength, Data.DbType.AnsiStringFixedLength

            ' convert to string
            If useSafeConversions Then
              value = PortalHelper.SafeCStr(value, NULL)
            Else
              value = CStr(value)
            End If
          ' Boolean always uses SafeCBool; with safe conversions off, a NULL result becomes a
          ' FormatException.
          Case Data.DbType.Boolean
            ' convert to boolean
            value = PortalHelper.SafeCBool(value, NULL)
            If useSafeConversions = False AndAlso value Is NULL Then
              Throw New FormatException("Invalid Boolean Conversion")
            End If
          ' Time also converts through CDate, giving a Date, while DBTypeToType maps Time to
          ' TimeSpan.
          Case Data.DbType.Date, Data.DbType.DateTime, Data.DbType.Time
            ' convert to date
            If useSafeConversions Then
              value = PortalHelper.SafeCDate(value, NULL)
            Else
              value = CDate(value)
            End If
          Case Data.DbType.Decimal, Data.DbType.Currency
            ' convert to decimal
            If useSafeConversions Then
              value = PortalHelper.SafeCDecimal(value, NULL)
            Else
              value = CDec(value)
            End If
          Case Data.DbType.Double, Data.DbType.VarNumeric
            ' convert to double
            If useSafeConversions Then
              value = PortalHelper.SafeCDouble(value, NULL)
            Else
              value = CDbl(value)
            End If
          Case Data.DbType.Single
            ' convert to single
            If useSafeConversions Then
              value = PortalHelper.SafeCSingle(value, NULL)
            Else
              value = CSng(value)
            End If
          ' UInt16, Byte and SByte go through CInt and come back as Integer, not the narrower
          ' type.
          Case Data.DbType.Int16, Data.DbType.Int32, Data.DbType.UInt16, Data.DbType.Byte, Data.DbType.SByte
            ' convert to integer
            If useSafeConversions Then
              value = PortalHelper.SafeCInt(value, NULL)
            Else
              value = CInt(value)
            End If
          Case Data.DbType.Int64
            ' convert to long
            If useSafeConversions Then
              value = PortalHelper.SafeCLong(value, NULL)
            Else
              value = CLng(value)
            End If
          ' Guid comes from a string or a byte array, other types through Convert.ChangeType; on
          ' failure with safe conversions the value is returned unchanged.
          Case Data.DbType.Guid
            Try
              If TypeOf value Is String Then
                value = New System.Guid(CStr(value))
              ElseIf TypeOf value Is Byte() Then
                value = New System.Guid(CType(value, Byte()))
              Else
                value = [Convert].ChangeType(value, DBTypeToType(dbtype))
              End If
            Catch ex As System.Exception
              If useSafeConversions = False Then
                Throw ex
              End If
            End Try
          ' Xml values are returned as given.
          Case Data.DbType.Xml
          Case Else
            ' Remaining types, such as Binary, UInt32 and UInt64, go through ChangeType; with safe
            ' conversions a failure returns the original value.
            Try
              value = [Convert].ChangeType(value, DBTypeToType(dbtype))
            Catch ex As System.Exception
              If useSafeConversions = False Then
                Throw ex
              End If
            End Try
        End Select
      End If

      Return value
    End Function

    ''' <summary>
    ''' Evaluates the string, then converts with safe conversions off, so unconvertible results
    ''' throw.
    ''' </summary>
    Public Shared Function EvalToDBType(ByVal ClearString As String, ByVal dbtype As System.Data.DbType, ByVal context As PortalData.DataContext, _
                Optional ByVal changedHandler As IPortalSelectable.SelectorChangedEventHandler = Nothing, _
                Optional ByVal changingHandler As IPortalSelectable.SelectorChangingEventHandler = Nothing, _
                Optional ByVal useDBNull As Boolean = True, _
                Optional ByVal additionalVariables As Evaluator.GetVariableEventHandler = Nothing) As Object
      Dim obj As Object = Eval(ClearString, context, changedHandler, changingHandler, additionalVariables)
      Return EvalToDBType(obj, dbtype, useDBNull, False)
    End Function


    ' conversion
    Public Shared Function DBTypeToType(ByVal dbt As System.Data.DbType) As Type
      ' Target types for ChangeType; unlisted DbTypes map to Object.
      Select Case dbt
        Case Data.DbType.String, Data.DbType.AnsiString, Data.DbType.StringFixedLength, Data.DbType.AnsiStringFixedLength
          Return GetType(String)
        Case Data.DbType.Binary
          Return GetType(Byte())
        Case Data.DbType.Boolean
          Return GetType(Boolean)
        Case Data.DbType.Byte
          Return GetType(Byte)
        Case Data.DbType.Date, Data.DbType.DateTime
          Return GetType(System.DateTime)
        Case Data.DbType.Decimal, Data.DbType.Currency
          Return GetType(Decimal)
        Case Data.DbType.Double, Data.DbType.VarNumeric
          Return GetType(Double)
        Case Data.DbType.Single
          Return GetType(Single)
        Case Data.DbType.Guid
          Return GetType(Guid)
        Case Data.DbType.Int16
          Return GetType(Int16)
        Case Data.DbType.Int32
          Return GetType(Int32)
        Case Data.DbType.Int64
          Return GetType(Int64)
        Case Data.DbType.Object
          Return GetType(Object)
        Case Data.DbType.SByte
          Return GetType(SByte)
        Case Data.DbType.Time
          Return GetType(TimeSpan)
        Case Data.DbType.UInt16
          Return GetType(UInt16)
        Case Data.DbType.UInt32
          Return GetType(UInt32)
        Case Data.DbType.UInt64
          Return GetType(UInt64)
        Case Data.DbType.Xml
          Return GetType(String)
        Case Else
          Return GetType(Object)
      End Select
    End Function

    ' conversion
    Public Shared Function TypeToDBType(ByVal t As System.Type) As Data.DbType
      ' Matches on the short type name, so GetType(Integer), whose Name is "Int32", gives
      ' DbType.Int32; unknown names give Object.
      Select Case t.Name
        Case "String" : Return Data.DbType.String
        Case "Byte" : Return Data.DbType.Byte
        Case "Boolean" : Return Data.DbType.Boolean
        Case "Date" : Return Data.DbType.Date
        Case "DateTime" : Return Data.DbType.DateTime
        Case "Double" : Return Data.DbType.Double
        Case "Single" : Return Data.DbType.Single
        Case "Decimal" : Return Data.DbType.Decimal

        Case "Guid" : Return Data.DbType.Guid
        Case "Int16" : Return Data.DbType.Int16
        Case "Int32" : Return Data.DbType.Int32
        Case "Int64" : Return Data.DbType.Int64
        Case "Object" : Return Data.DbType.Object
        Case "SByte" : Return Data.DbType.SByte
        Case "TimeSpan" : Return Data.DbType.Time
        Case "UInt16" : Return Data.DbType.UInt16
        Case "UInt32" : Return Data.DbType.UInt32
        Case "UInt64" : Return Data.DbType.UInt64

        Case Else : Return Data.DbType.Object
      End Select
    End Function

  End Class

  ''' <summary>
  ''' Inline script entry identified by Key; ClientScriptFile reuses it for external files.
  ''' </summary>
  Public Class ClientScript
    ' setup
    Public Key As String
    Public ScriptText As String
    Public IsFile As Boolean
    Public Filename As String
    Public Language As String = "javascript"

    ' constructor, do nothing
    Protected Sub New()

    End Sub

    ' from text
    Public Sub New(ByVal Key As String, ByVal ScriptText As String)
      Me.Key = Key
      Me.ScriptText = ScriptText
    End Sub

    ' render
    Public Overridable Sub RenderHTML(ByVal writer As System.Web.UI.HtmlTextWriter, ByVal Page As Page)
      ' Writes a script tag with id and language attributes and the text as its body.
      writer.AddAttribute("id", Key)
      writer.AddAttribute("language", Language)
      writer.RenderBeginTag(HtmlTextWriterTag.Script)
      writer.Write(ScriptText)
      writer.RenderEndTag()
      writer.WriteLine()
    End Sub
  End Class

  Public Class ClientScriptFile
    Inherits ClientScript
    ' from file
    Public Sub New(ByVal Key As String, ByVal Filename As String)
      Me.IsFile = True
      Me.Key = Key
      Me.Filename = Filename
    End Sub

    ' render
    Public Overrides Sub RenderHTML(ByVal writer As System.Web.UI.HtmlTextWriter, ByVal Page As Page)
      writer.AddAttribute("id", Key)
      writer.AddAttribute("language", Language)
      ' The src path is mapped through Page.MapPath and PortalHelper.PathMap; the tag has no body.
      writer.AddAttribute("src", CStr(PortalHelper.PathMap(Page.MapPath(Filename), Page)))
      writer.RenderBeginTag(HtmlTextWriterTag.Script)
      writer.RenderEndTag()
      writer.WriteLine()
    End Sub
  End Class


  ''' <summary>
  ''' The dictionary keeps keys unique while m_orderedList keeps registration order for rendering.
  ''' </summary>
  Public Class ClientScriptCollection
    Inherits System.Collections.DictionaryBase
    Private m_orderedList As New List(Of ClientScript)
    Public ReadOnly Property Dictionary() As System.Collections.IDictionary
      Get
        ' Exposes the base class's protected dictionary publicly.
        Return MyBase.Dictionary()
      End Get
    End Property
    ' render
    Public Sub RenderHTML(ByVal writer As System.Web.UI.HtmlTextWriter, ByVal Page As Page)
      ' Rendered in registration order, not dictionary order.
      For Each csc As ClientScript In m_orderedList
        csc.RenderHTML(writer, Page)
      Next
    End Sub

    ' register
    Public Sub Register(ByVal page As Page)
      For Each csc As ClientScript In m_orderedList
        If csc.IsFile Then
          ' Files become includes and text becomes blocks; the True flag asks ASP.NET to wrap the
          ' text in script tags.
          page.ClientScript.RegisterClientScriptInclude(csc.Key, CStr(PortalHelper.PathMap(page.MapPath(csc.Filename), page)))
        Else
          page.ClientScript.RegisterClientScriptBlock(GetType(ClientScript), csc.Key, csc.ScriptText, True)
        End If
      Next
    End Sub

    ' register
    Public Sub Register(ByVal script As ClientScript)
      ' The first script registered under a key wins; later ones with the same key are ignored.
      If Not Dictionary.Contains(script.Key) Then
        Dictionary.Add(script.Key, script)
        Me.m_orderedList.Add(script)
      End If
    End Sub
  End Class

End Class
