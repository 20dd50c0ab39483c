' Stand-in for Thinktecture.Tools.Web.Services.DynamicProxy.DynamicWebServiceProxy (Thinktecture's Dynamic Web
' Service Proxy, third-party, served by no registry): setting Wsdl reads the service description from that
' address and compiles SOAP client classes for it (ServiceDescriptionImporter and the C# CodeDom compiler).
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Web.Services.Description
Imports Thinktecture.Tools.Web.Services.Extensions

Namespace Thinktecture.Tools.Web.Services.DynamicProxy

    Public Class DynamicWebServiceProxy
        Private m_wsdl As String
        Private m_proxyAssembly As Assembly

        ''' <summary>Asked for by the callers. The original let proxies record their SOAP messages;
        ''' nothing here reads them, so the stand-in only keeps the flag.</summary>
        Public Property EnableMessageAccess() As Boolean

        ''' <summary>Used to fetch the WSDL; set it before Wsdl.</summary>
        Public Property Credentials() As ICredentials

        ''' <summary>The generated client assembly; its SOAP clients derive from SoapHttpClientProtocolExtended
        ''' and call the address the WSDL names.</summary>
        Public ReadOnly Property ProxyAssembly() As Assembly
            Get
                Return m_proxyAssembly
            End Get
        End Property

        ''' <summary>The address (http, https or file) of the service description; setting it builds ProxyAssembly.</summary>
        Public Property Wsdl() As String
            Get
                Return m_wsdl
            End Get
            Set(ByVal value As String)
                m_proxyAssembly = Nothing
                m_wsdl = value
                m_proxyAssembly = BuildProxyAssembly(value)
            End Set
        End Property

        Private Function BuildProxyAssembly(ByVal url As String) As Assembly
            Dim description As ServiceDescription
            Using client As New WebClient()
                client.Credentials = Credentials
                Using stream As Stream = client.OpenRead(url)
                    description = ServiceDescription.Read(stream)
                End Using
            End Using

            Dim importer As New ServiceDescriptionImporter()
            importer.ProtocolName = "Soap"
            importer.Style = ServiceDescriptionImportStyle.Client
            importer.CodeGenerationOptions = System.Xml.Serialization.CodeGenerationOptions.GenerateProperties
            importer.AddServiceDescription(description, Nothing, Nothing)
            Dim ns As New CodeNamespace("DynamicProxy")
            Dim unit As New CodeCompileUnit()
            unit.Namespaces.Add(ns)
            Dim warnings As ServiceDescriptionImportWarnings = importer.Import(ns, unit)
            If (warnings And ServiceDescriptionImportWarnings.NoCodeGenerated) <> 0 Then
                Throw New InvalidOperationException("No SOAP client could be generated from " & url & " (" & warnings.ToString() & ").")
            End If

            ' the generated clients derive from SoapHttpClientProtocolExtended instead of SoapHttpClientProtocol
            For Each t As CodeTypeDeclaration In ns.Types
                For i As Integer = 0 To t.BaseTypes.Count - 1
                    If t.BaseTypes(i).BaseType = GetType(System.Web.Services.Protocols.SoapHttpClientProtocol).FullName Then
                        t.BaseTypes(i) = New CodeTypeReference(GetType(SoapHttpClientProtocolExtended))
                    End If
                Next
            Next

            Using provider As New Microsoft.CSharp.CSharpCodeProvider()
                Dim params As New CompilerParameters(New String() {"System.dll", "System.Xml.dll", "System.Data.dll", "System.Web.Services.dll", _
                                                                   GetType(SoapHttpClientProtocolExtended).Assembly.Location})
                params.GenerateInMemory = True
                Dim results As CompilerResults = provider.CompileAssemblyFromDom(params, unit)
                If results.Errors.HasErrors Then
                    Throw New InvalidOperationException("The SOAP client for " & url & " does not compile: " & results.Errors(0).ToString())
                End If
                Return results.CompiledAssembly
            End Using
        End Function
    End Class

End Namespace
