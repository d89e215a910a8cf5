Imports System.Net
Imports System.Net.Sockets
Imports System.Text

' The service's start: one ProcessClass answers every request the EPG sends to 127.0.0.1.
Public Module Program
    ''' <summary>
    ''' Makes GB2312 available to Encoding.GetEncoding, which .NET Core leaves out by default;
    ''' without it every answer fails.
    ''' </summary>
    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim process As New ProcessClass
        Dim listener As New TcpListener(IPAddress.Loopback, Common.iListenPort)
        listener.Start()
        Console.WriteLine("EPGProxyService listening on 127.0.0.1:" & Common.iListenPort.ToString)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                ' Any exception is swallowed, so a failing request closes only its own connection,
                ' unanswered, and the loop accepts the next client.
                Try
                    Dim stream As NetworkStream = client.GetStream()
                    Dim request As String = ""
                    Dim buffer(4095) As Byte
                    Dim count As Integer
                    ' Reads until the client closes or a blank line, CRLF or bare LF, ends the
                    ' head; a body after the head is not waited for.
                    Do
                        count = stream.Read(buffer, 0, buffer.Length)
                        request &= Encoding.UTF8.GetString(buffer, 0, count)
                    Loop Until count = 0 OrElse request.Contains(vbCrLf & vbCrLf) OrElse request.Contains(vbLf & vbLf)
                    Dim answer() As Byte = Encoding.GetEncoding("GB2312").GetBytes(process.ProcessQuery(request))
                    stream.Write(answer, 0, answer.Length)
                Catch ex As Exception
                End Try
            End Using
        Loop
    End Sub
End Module
