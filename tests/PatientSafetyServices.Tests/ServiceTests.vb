''' <summary>
''' Drives the SOAP proxy against a listener on the loopback address that answers each request
''' with the next canned envelope.
''' </summary>
Public Class ServiceTests

    Private Const Port As Integer = 5092

    Private Shared Async Function Serve(ParamArray bodies() As String) As Task(Of List(Of String))
        Dim requests As New List(Of String)
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Try
            For Each body In bodies
                Using client = Await listener.AcceptTcpClientAsync(), stream = client.GetStream()
                    Dim reader As New StreamReader(stream, Encoding.ASCII)
                    Dim length = 0
                    Dim line = reader.ReadLine()
                    Do Until String.IsNullOrEmpty(line)
                        If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15))
                        If line.StartsWith("Expect:", StringComparison.OrdinalIgnoreCase) Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                        line = reader.ReadLine()
                    Loop
                    Dim request(length - 1) As Char
                    Dim read = 0
                    Do While read < length
                        read += reader.Read(request, read, length - read)
                    Loop
                    requests.Add(New String(request))
                    Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & body & "</soap:Body></soap:Envelope>"
                    Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & envelope.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & envelope)
                End Using
            Next
        Finally
            listener.Stop()
        End Try
        Return requests
    End Function

    Private Shared Sub Send(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    <Fact>
    Public Async Function UserByEmailDecodesThePhysicianAndAnUnknownAddressAsNothing() As Task
        Dim server = Serve(
            "<UserByEmailResponse xmlns=""http://www.solrotia.com/""><UserByEmailResult><NPI>1234567893</NPI><IdUser>42</IdUser><IsRegisteredUser>true</IsRegisteredUser><NameFirst>Ada</NameFirst><NameLast>Byron</NameLast><Phone>555-0100</Phone><Email>ada@example.org</Email><City>Leeds</City></UserByEmailResult></UserByEmailResponse>",
            "<UserByEmailResponse xmlns=""http://www.solrotia.com/"" />")
        Dim proxy As New Service() With {.Url = "http://127.0.0.1:" & Port & "/PatientSafety/Service.asmx"}

        Dim physician = proxy.UserByEmail("ada@example.org")
        Dim unknown = proxy.UserByEmail("nobody@example.org")

        Assert.Equal(42, physician.IdUser)
        Assert.True(physician.IsRegisteredUser)
        Assert.Equal("1234567893", physician.NPI)
        Assert.Equal({"Ada", "Byron", "555-0100", "ada@example.org", "Leeds"}, {physician.NameFirst, physician.NameLast, physician.Phone, physician.Email, physician.City})
        Assert.Null(unknown)
        Assert.Contains("<email>ada@example.org</email>", (Await server)(0))
    End Function
End Class
