' Stand-in for Microsoft.JScript.Vsa.VsaEngine and BaseVsaEngine of JScript .NET (Microsoft.JScript.dll),
' which Mono lacks: one script engine, here a Jint engine allowed to use the given assemblies' types.
Imports System.IO
Imports System.Reflection

Namespace Microsoft.JScript.Vsa

    Public MustInherit Class BaseVsaEngine
        Public MustOverride Sub Close()
    End Class

    Public Class VsaEngine
        Inherits BaseVsaEngine

        Private ReadOnly m_assemblies As New List(Of Assembly)
        Private m_jint As Global.Jint.Engine

        Friend ReadOnly Property Jint As Global.Jint.Engine
            Get
                If m_jint Is Nothing Then Throw New ObjectDisposedException("VsaEngine")
                Return m_jint
            End Get
        End Property

        ''' <summary>assemblyNames are names ("System.Web") or file paths of assemblies; the ones that
        ''' cannot be found are left out.</summary>
        Public Shared Function CreateEngineAndGetGlobalScope(ByVal fast As Boolean, ByVal assemblyNames As String()) As GlobalScope
            Dim engine As New VsaEngine()
            For Each name As String In assemblyNames
                Dim asm As Assembly = FindAssembly(name)
                If asm IsNot Nothing AndAlso Not engine.m_assemblies.Contains(asm) Then engine.m_assemblies.Add(asm)
            Next
            engine.m_jint = New Global.Jint.Engine(Sub(options) Global.Jint.OptionsExtensions.AllowClr(options, engine.m_assemblies.ToArray()))
            Return New GlobalScope(engine)
        End Function

        Private Shared Function FindAssembly(ByVal name As String) As Assembly
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim simpleName As String = name
            If name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) OrElse name.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 Then
                simpleName = Path.GetFileNameWithoutExtension(name)
            End If
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If String.Equals(asm.GetName().Name, simpleName, StringComparison.OrdinalIgnoreCase) Then Return asm
            Next
            Try
                If File.Exists(name) Then Return Assembly.LoadFrom(name)
#Disable Warning BC40000
                Return Assembly.LoadWithPartialName(simpleName)
#Enable Warning BC40000
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>Makes the public top-level types of the namespace globals, except where a global of
        ''' that name exists already (the script's own Math, String, Date, ... stay).</summary>
        Friend Sub ImportNamespace(ByVal ns As String)
            For Each asm As Assembly In m_assemblies
                Dim types As Type()
                Try
                    types = asm.GetExportedTypes()
                Catch ex As Exception
                    Continue For
                End Try
                For Each t As Type In types
                    If t.Namespace = ns AndAlso Not t.IsNested AndAlso t.Name.IndexOf("`"c) < 0 AndAlso Not Jint.Global.HasProperty(t.Name) Then
                        Jint.SetValue(t.Name, t)
                    End If
                Next
            Next
        End Sub

        Public Overrides Sub Close()
            If m_jint IsNot Nothing Then
                m_jint.Dispose()
                m_jint = Nothing
            End If
        End Sub
    End Class

End Namespace
