' Stand-in for Microsoft.JScript.Eval of JScript .NET (Microsoft.JScript.dll), which Mono lacks:
' evaluates source text in an engine, here by Jint.

Namespace Microsoft.JScript

    Public Class Eval
        ''' <summary>Runs the code and gives the value of its last statement as a .NET object
        ''' (numbers as Double, wrapped .NET objects unwrapped, undefined as Nothing).</summary>
        Public Shared Function JScriptEvaluate(ByVal source As Object, ByVal engine As Vsa.VsaEngine) As Object
            Return engine.Jint.Evaluate(CStr(source)).ToObject()
        End Function
    End Class

End Namespace
