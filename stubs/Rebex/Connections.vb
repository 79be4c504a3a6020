' Stand-in for Rebex.Net.SslMode, with what the clients share beside it (no Rebex types): the first
' reply of a server (an FTP greeting, an SSH identification line) for Ftp.Connect and Sftp.Connect,
' whose libraries connect and log in in one step, and SslMode as MailKit's socket options.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports MailKit.Security

Namespace Rebex.Net

    ''' <summary>How a connection is secured (FTP, IMAP, POP3, SMTP).</summary>
    Public Enum SslMode
        None = 0
        ''' <summary>TLS from the first byte.</summary>
        Implicit = 1
        ''' <summary>Plain first, then upgraded by the protocol's own command.</summary>
        Explicit = 2
    End Enum

    Friend Module ServerGreeting

        ''' <summary>Connects, reads lines until isLast accepts one and returns that line; a server that
        ''' closes first throws IOException.</summary>
        Function Read(host As String, port As Integer, implicitTls As Boolean, acceptAnyCertificate As Boolean, isLast As Func(Of String, Boolean)) As String
            Using tcp As New TcpClient()
                tcp.ReceiveTimeout = 30000
                tcp.Connect(host, port)
                Dim stream As Stream = tcp.GetStream()
                If implicitTls Then
                    Dim tls As New SslStream(stream, False, Function(sender, certificate, chain, errors) acceptAnyCertificate OrElse errors = SslPolicyErrors.None)
                    tls.AuthenticateAsClient(host)
                    stream = tls
                End If
                Using reader As New StreamReader(stream, System.Text.Encoding.UTF8)
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing AndAlso Not isLast(line)
                        line = reader.ReadLine()
                    End While
                    If line Is Nothing Then Throw New IOException("The server at " & host & ":" & port & " closed the connection without the expected greeting.")
                    Return line
                End Using
            End Using
        End Function

    End Module

    ''' <summary>SslMode as MailKit's socket options.</summary>
    Friend Module MailSecurity
        Function ToSocketOptions(security As SslMode) As SecureSocketOptions
            Select Case security
                Case SslMode.Implicit : Return SecureSocketOptions.SslOnConnect
                Case SslMode.Explicit : Return SecureSocketOptions.StartTls
                Case Else : Return SecureSocketOptions.None
            End Select
        End Function
    End Module

End Namespace
