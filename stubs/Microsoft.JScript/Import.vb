' Stand-in for Microsoft.JScript.Import of JScript .NET (Microsoft.JScript.dll), which Mono lacks:
' the "import Namespace" statement, which lets scripts name the namespace's types without qualification.

Namespace Microsoft.JScript

    Public Class Import
        Public Shared Sub JScriptImport(ByVal name As String, ByVal engine As Vsa.VsaEngine)
            engine.ImportNamespace(name)
        End Sub
    End Class

End Namespace
