' Stand-in for Thinktecture.Tools.Web.Services.Extensions.SoapHttpClientProtocolExtended (Thinktecture's
' Dynamic Web Service Proxy, third-party, served by no registry): the base class of the SOAP clients that
' DynamicWebServiceProxy generates, by which callers tell them from the other generated types.

Namespace Thinktecture.Tools.Web.Services.Extensions

    Public Class SoapHttpClientProtocolExtended
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    End Class

End Namespace
