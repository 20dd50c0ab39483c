Imports System.Xml
Imports System.Configuration
Imports System.Web

#Region " Config Section Handler "

''' <summary>
''' Turns the XML of the configuration section into a CybetecConfigSection. Each attribute that is
''' present overwrites the matching field, and each attribute that is left out keeps that field's
''' initializer default.
''' </summary>
Public Class CybetecConfigSectionHandler
    Implements IConfigurationSectionHandler

    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
        Dim config As New CybetecConfigSection()

        ' None of these reads passes required, so a missing attribute never throws. Public fields
        ' can be passed ByRef here, so each helper writes straight into the new object.
        ConfigHelper.GetBooleanValue(section, "trace", config.Trace)
        ConfigHelper.GetStringValue(section, "smtp-server", config.SMTPServer)
        ConfigHelper.GetStringValue(section, "styles-path", config.StylesPath)
        ConfigHelper.GetStringValue(section, "superadmin-password", config.SuperadminPassword)
        ConfigHelper.GetStringValue(section, "password-salt", config.PasswordSalt)
        ConfigHelper.GetStringValue(section, "password-hash", config.HashExpression)
        ConfigHelper.GetStringValue(section, "default-site", config.DefaultSite)
        ConfigHelper.GetStringValue(section, "help-url", config.HelpUrl)
        ConfigHelper.GetBooleanValue(section, "ajax", config.EnableAjax)

        Return config
    End Function

End Class
#End Region

''' <summary>
''' The field initializers are the defaults in both cases: when an attribute is absent and when
''' Current finds no section at all.
''' </summary>
Public Class CybetecConfigSection
    Public Trace As Boolean = False
    Public SMTPServer As String = "mail"
    Public StylesPath As String = "~/Styles"
    Public SuperadminPassword As String = ""
    Public PasswordSalt As String = ""
    Public DefaultSite As String = "Admin.SitesAdmin"
    Public HashExpression As String = "{=MD5String(Salt+Password)}"
    Public HelpUrl As String = ""
    Public EnableAjax As Boolean = False

    Public Shared Function Current(ByVal context As HttpContext) As CybetecConfigSection
        ' A Nothing argument falls back to the request currently being served.
        If context Is Nothing Then context = HttpContext.Current

        Dim c As CybetecConfigSection = context.GetSection("system.web/cybetec")
        ' The TypeOf test also rejects Nothing, so callers always receive an object and never need
        ' a null check.
        If TypeOf c Is CybetecConfigSection Then Return c
        Return New CybetecConfigSection
    End Function
End Class

Friend Class ConfigHelper
    ''' <summary>
    ''' Each getter takes the attribute off the node with RemoveNamedItem rather than just reading
    ''' it. After reading, the node therefore keeps only attributes no getter asked for. The removed
    ''' attribute, or Nothing, is returned.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal node As XmlNode, ByVal attribute As String, ByVal enumType As Type, ByRef val As Integer, Optional ByVal required As Boolean = False) As XmlNode
        Dim attr = node.Attributes.RemoveNamedItem(attribute)
        If attr Is Nothing Then
            If required Then Throw New ConfigurationErrorsException("Attribute required: " & attribute)
            Return attr
        End If

        ' IsDefined with a string compares against the enum's member names, case-sensitively. An
        ' unknown name leaves val unchanged unless required, in which case the attribute node is
        ' reported with the error.
        If [Enum].IsDefined(enumType, attr.Value) Then
            val = [Enum].Parse(enumType, attr.Value)
        ElseIf required Then
            Throw New ConfigurationErrorsException("Invalid Value", attr)
        End If

        Return attr
    End Function

    Public Shared Function GetStringValue(ByVal node As XmlNode, ByVal attribute As String, ByRef val As String, Optional ByVal required As Boolean = False) As XmlNode
        Dim attr = node.Attributes.RemoveNamedItem(attribute)
        If Not attr Is Nothing Then
            val = attr.Value
        ElseIf required Then
            Throw New ConfigurationErrorsException("Attribute required: " & attribute)
        End If

        Return attr
    End Function

    Public Shared Function GetBooleanValue(ByVal node As XmlNode, ByVal attribute As String, ByRef val As Boolean, Optional ByVal required As Boolean = False) As XmlNode
        Dim attr = node.Attributes.RemoveNamedItem(attribute)
        If Not attr Is Nothing Then
            ' The raw text goes through PortalHelper.SafeCBool with False as its second argument
            ' instead of through CBool.
            val = PortalHelper.SafeCBool(attr.Value, False)
        ElseIf required Then
            Throw New ConfigurationErrorsException("Attribute required: " & attribute)
        End If

        Return attr
    End Function
End Class
