' Stand-in for Microsoft.JScript.GlobalScope of the .NET Framework's JScript .NET (Microsoft.JScript.dll),
' which Mono lacks: the global scope of one engine; its fields are globals of the Jint engine underneath.
Imports System.Globalization
Imports System.Reflection

Namespace Microsoft.JScript

    ''' <summary>
    ''' Keeps only its engine and AddField, where JScript .NET's GlobalScope is a full activation
    ''' object. Each field added gets its value from a Jint global of that name rather than holding
    ''' it. AddField sets the global to Nothing first. The field reports itself as a public static
    ''' Object member.
    ''' </summary>
    Public Class GlobalScope
        Public engine As Vsa.VsaEngine

        Friend Sub New(ByVal engine As Vsa.VsaEngine)
            Me.engine = engine
        End Sub

        ''' <summary>Declares a global variable; the FieldInfo reads and writes it in the engine.</summary>
        Public Function AddField(ByVal name As String) As FieldInfo
            Dim field As New GlobalField(engine, name)
            field.SetValue(Me, Nothing)
            Return field
        End Function

        Private Class GlobalField
            Inherits FieldInfo

            Private ReadOnly m_engine As Vsa.VsaEngine
            Private ReadOnly m_name As String

            Public Sub New(ByVal engine As Vsa.VsaEngine, ByVal name As String)
                m_engine = engine
                m_name = name
            End Sub

            Public Overrides Function GetValue(ByVal obj As Object) As Object
                Return m_engine.Jint.GetValue(m_name).ToObject()
            End Function

            Public Overrides Sub SetValue(ByVal obj As Object, ByVal value As Object, ByVal invokeAttr As BindingFlags, ByVal binder As Binder, ByVal culture As CultureInfo)
                m_engine.Jint.SetValue(m_name, value)
            End Sub

            Public Overrides ReadOnly Property Name As String
                Get
                    Return m_name
                End Get
            End Property

            Public Overrides ReadOnly Property FieldType As Type
                Get
                    Return GetType(Object)
                End Get
            End Property

            Public Overrides ReadOnly Property Attributes As FieldAttributes
                Get
                    Return FieldAttributes.Public Or FieldAttributes.Static
                End Get
            End Property

            Public Overrides ReadOnly Property FieldHandle As RuntimeFieldHandle
                Get
                    Throw New NotSupportedException()
                End Get
            End Property

            Public Overrides ReadOnly Property DeclaringType As Type
                Get
                    Return GetType(GlobalScope)
                End Get
            End Property

            Public Overrides ReadOnly Property ReflectedType As Type
                Get
                    Return GetType(GlobalScope)
                End Get
            End Property

            Public Overrides Function GetCustomAttributes(ByVal inherit As Boolean) As Object()
                Return New Object() {}
            End Function

            Public Overrides Function GetCustomAttributes(ByVal attributeType As Type, ByVal inherit As Boolean) As Object()
                Return New Object() {}
            End Function

            Public Overrides Function IsDefined(ByVal attributeType As Type, ByVal inherit As Boolean) As Boolean
                Return False
            End Function
        End Class
    End Class

End Namespace
