Imports Cybetec
Imports Cybetec.ExpressionEvaluator
Imports Xunit

' {=...} expressions through Cybetec.ExpressionEvaluator and {@...} through the JScript stand-in,
' both as PortalScript.PortalScriptedValue evaluates them.
Public Class ExpressionTests

    ' A context whose data item holds the given settings, as PortalUser.HashPassword builds one.
    Private Shared Function ContextWith(ByVal ParamArray settings As String()) As PortalData.DataContext
        Dim item As New PortalItemSimple(New PortalItemRepositoryMemory())
        For i As Integer = 0 To settings.Length - 1 Step 2
            item(settings(i)) = settings(i + 1)
        Next
        Return New PortalData.DataContext(Site:=Nothing, SessionContext:=New NoSession(), Item:=Nothing, DataItem:=item)
    End Function

    <Fact>
    Public Sub VariablesFunctionsAndOperatorsEvaluate()
        Dim context As PortalData.DataContext = ContextWith("Salt", "s", "Password", "p", "Count", "3")
        ' settings through DataContext.GetVariable, & and + on strings
        Assert.Equal("s-p", PortalScript.PortalScriptedValue.EvalToString("{=Salt & ""-"" + Password}", context))
        ' arithmetic, comparison, Not, AndAlso; keywords and function names ignore case, settings do not
        Assert.Equal(True, PortalScript.PortalScriptedValue.Eval("{=Count + 1 > 3 andalso not Password = ""x""}", context))
        ' a function of ExtraFunctions (the DataContext), with text around the expression
        Assert.Equal("hash " & PortalHelper.MD5String("p"), PortalScript.PortalScriptedValue.Eval("hash {=md5string(Password)}", context))
        ' the caller's variables come before the context's, as for PortalFieldBase's "value"
        Dim valueFirst As Evaluator.GetVariableEventHandler =
            Sub(name As String, ByRef value As Object, ByRef found As Boolean)
                If name = "Password" Then value = "mine" : found = True
            End Sub
        Assert.Equal("mine", PortalScript.PortalScriptedValue.Eval("{=Password}", context, Nothing, Nothing, valueFirst))
    End Sub

    <Fact>
    Public Sub MalformedExpressionsThrowForTheCallerToCatch()
        Dim e As New Evaluator()
        e.ExtraFunctions = ContextWith()
        Assert.Throws(Of FormatException)(Function() e.Eval("""a"" +"))
        Assert.Throws(Of FormatException)(Function() e.Eval("MD5String(""a"""))
        Assert.Throws(Of MissingMemberException)(Function() e.Eval("NoSuchFunction(""a"")"))
    End Sub

    <Fact>
    Public Sub DefaultHashExpressionEqualsTheInstallersHash()
        Dim context As PortalData.DataContext = ContextWith("Salt", "pepper", "Password", "secret")
        Dim installer As New Cybetec.ConfigInstall.CybetecConfigInstaller()
        Dim config As New CybetecConfigSection()
        Dim hash As String = PortalScript.PortalScriptedValue.EvalToString(config.HashExpression, context)
        Assert.Equal(installer.MD5String("pepper" & "secret"), hash)
    End Sub

    <Fact>
    Public Sub JScriptValueEvaluatesWithTheContextAsGlobal()
        Dim context As PortalData.DataContext = ContextWith()
        Assert.Equal(3.0, PortalScript.PortalScriptedValue.Eval("{@1 + 2}", context))
        Assert.Equal("x" & PortalHelper.MD5String("abc"), PortalScript.PortalScriptedValue.EvalToString("x{@Context.MD5String('abc')}", context))
    End Sub

    ' ExecuteJS hands the session's selectors to the script; these tests have no session.
    Private Class NoSession
        Implements IPortalSessionContext
        Public ReadOnly Property Selectors As PortalSelectorList Implements IPortalSessionContext.Selectors
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property InternalSelectors As PortalSelectorList Implements IPortalSessionContext.InternalSelectors
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property SelectorsItem As IPortalItem Implements IPortalSessionContext.SelectorsItem
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property SecurityDomain As PortalSites.DomainInfo Implements IPortalSessionContext.SecurityDomain
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Class
