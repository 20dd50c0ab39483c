' Stand-in for the SMTP server that a web.config's system.net/mailSettings names: Mono's SmtpClient takes only the
' network host and port from mailSettings (not deliveryMethod or pickupDirectoryLocation), so this server listens
' on that host and port and writes every message it is sent as a .eml file into a folder, the pickup directory.
' Usage: SmtpPickup.exe <web.config> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml

Module SmtpPickup

    Sub Main(ByVal args() As String)
        Dim config As New XmlDocument()
        config.Load(args(0))
        Dim network As XmlElement = CType(config.SelectSingleNode("//*[local-name()='smtp']/*[local-name()='network']"), XmlElement)
        If network Is Nothing Then Return
        Directory.CreateDirectory(args(1))
        Dim listener As New TcpListener(Dns.GetHostAddresses(network.GetAttribute("host"))(0), CInt(network.GetAttribute("port")))
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Converse(client.GetStream(), args(1))
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>One SMTP session: every DATA part is stored as a file of its own.</summary>
    Private Sub Converse(ByVal stream As Stream, ByVal folder As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim writer As New StreamWriter(stream, Encoding.ASCII)
        writer.NewLine = vbCrLf
        writer.AutoFlush = True
        writer.WriteLine("220 localhost SMTP")
        Do
            Dim line As String = reader.ReadLine()
            If line Is Nothing Then Return
            Dim command As String = line.Split(" "c)(0).ToUpperInvariant()
            Select Case command
                Case "QUIT"
                    writer.WriteLine("221 Bye")
                    Return
                Case "DATA"
                    writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim message As New StringBuilder()
                    line = reader.ReadLine()
                    Do Until line Is Nothing OrElse line = "."
                        If line.StartsWith("..") Then line = line.Substring(1)
                        message.Append(line).Append(vbCrLf)
                        line = reader.ReadLine()
                    Loop
                    File.WriteAllText(Path.Combine(folder, Guid.NewGuid().ToString("N") & ".eml"), message.ToString(), Encoding.ASCII)
                    writer.WriteLine("250 OK")
                Case "EHLO", "HELO", "MAIL", "RCPT", "RSET", "NOOP"
                    writer.WriteLine("250 OK")
                Case Else
                    writer.WriteLine("502 Command not implemented")
            End Select
        Loop
    End Sub

End Module
