Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

' The service as the EPG meets it: its real start, asked with raw HTTP on 127.0.0.1.
Public Class ServiceTests
    Private Shared ReadOnly started As New Lazy(Of Boolean)(AddressOf StartService)

    Private Shared Function StartService() As Boolean
        Dim service As New Thread(AddressOf Program.Main) With {.IsBackground = True}
        service.Start()
        For attempt As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", Common.iListenPort)
                End Using
                Return True
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Return False
    End Function

    Private Shared Function Send(ByVal request As String) As String
        Assert.True(started.Value)
        Using client As New TcpClient("127.0.0.1", Common.iListenPort)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(request)
            client.GetStream().Write(bytes, 0, bytes.Length)
            Dim answer As New IO.MemoryStream
            client.GetStream().CopyTo(answer)
            Return Encoding.GetEncoding("GB2312").GetString(answer.ToArray())
        End Using
    End Function

    ' Asks with the action fields, as the URLs that the service writes do.
    Private Shared Function Ask(ByVal ParamArray fields() As String) As String
        Dim path As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Join(vbTab, fields)))
        Return Send("GET /" & path & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
    End Function

    <Fact>
    Public Sub UnknownActionGetsTheHeadAloneAndTheServiceOutlivesAThrowingRequest()
        Dim head As String = Ask("NoSuchAction", "x")
        Assert.StartsWith("HTTP/1.1 200 OK" & vbLf, head)
        Assert.EndsWith("Content-Type: text/html;charset=GB2312" & vbLf & vbLf, head)

        Assert.Equal("", Ask(Common.ControlList.GetMainList.ToString))
        Assert.StartsWith("HTTP/1.1 200 OK" & vbLf, Ask("NoSuchAction", "x"))
    End Sub

    <Fact>
    Public Sub TextWithoutARequestLineGetsNothing()
        Assert.Equal("", New ProcessClass().ProcessQuery("POST / HTTP/1.0" & vbCrLf & vbCrLf))
    End Sub
End Class
