' Stand-in for the update service behind http://www.jalmetra.example/JalmetraOnLine.xml: a small HTTP server on 127.0.0.1 that the program reaches through http_proxy.

Namespace Jalmetra.UpdateService

    ''' <summary>
    ''' Answers GET requests whose path ends in /JalmetraOnLine.xml with the file, read afresh
    ''' on every request; everything else gets 404. Requests may come in proxy form
    ''' ("GET http://host/path HTTP/1.1") or in origin form ("GET /path HTTP/1.1").
    ''' Arguments: [port (default 8089)] [file (default JalmetraOnLine.xml beside the program)].
    ''' </summary>
    Public Class Server

#Region "Constants"
        Protected Const DEFAULT_PORT As Integer = 8089
        Protected Const DOCUMENT_NAME As String = "JalmetraOnLine.xml"
        Protected Const READ_TIMEOUT As Integer = 10000
#End Region

        Protected _Listener As TcpListener
        Protected _DocumentPath As String

        Public Sub New(ByVal port As Integer, ByVal documentPath As String)
            _Listener = New TcpListener(IPAddress.Loopback, port)
            _DocumentPath = documentPath
        End Sub

        Public Shared Function Main(ByVal args() As String) As Integer
            Dim port As Integer = DEFAULT_PORT
            If args.Length >= 1 AndAlso Not Integer.TryParse(args(0), port) Then
                Console.Error.WriteLine("usage: UpdateService.exe [port] [file]")
                Return 2
            End If
            Dim documentPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DOCUMENT_NAME)
            If args.Length >= 2 Then documentPath = Path.GetFullPath(args(1))

            Dim service As New Server(port, documentPath)
            service.Run()
            Return 0
        End Function

        Public Sub Run()
            _Listener.Start()
            Console.WriteLine("Update service on 127.0.0.1:" & CType(_Listener.LocalEndpoint, IPEndPoint).Port & " serving " & _DocumentPath)
            Do
                Dim client As TcpClient = _Listener.AcceptTcpClient()
                Threading.ThreadPool.QueueUserWorkItem(AddressOf Serve, client)
            Loop
        End Sub

#Region "Request handling"

        Protected Sub Serve(ByVal state As Object)
            Dim client As TcpClient = state
            Try
                client.ReceiveTimeout = READ_TIMEOUT
                client.SendTimeout = READ_TIMEOUT
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII, False)

                Dim requestLine As String = reader.ReadLine()
                If requestLine Is Nothing Then Return
                ' Headers are read to the blank line and not needed otherwise.
                Dim header As String = reader.ReadLine()
                Do While Not String.IsNullOrEmpty(header)
                    header = reader.ReadLine()
                Loop

                Dim parts() As String = requestLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim status As Integer = 404
                Dim body() As Byte = Nothing
                If parts.Length >= 2 AndAlso parts(0) = "GET" AndAlso RequestPath(parts(1)).EndsWith("/" & DOCUMENT_NAME) Then
                    body = ReadDocument()
                    If body IsNot Nothing Then status = 200
                End If
                If body Is Nothing Then body = Encoding.UTF8.GetBytes("Not found" & vbCrLf)

                Console.WriteLine(requestLine & " -> " & status)
                WriteResponse(stream, status, body)
            Catch ex As Exception
                Console.Error.WriteLine("request failed: " & ex.Message)
            Finally
                client.Close()
            End Try
        End Sub

        ''' <summary>The path of a request target, without scheme, host and query.</summary>
        Protected Shared Function RequestPath(ByVal target As String) As String
            Dim absolute As Uri = Nothing
            If Uri.TryCreate(target, UriKind.Absolute, absolute) AndAlso absolute.Scheme.StartsWith("http") Then
                Return absolute.AbsolutePath
            End If
            Dim query As Integer = target.IndexOfAny(New Char() {"?"c, "#"c})
            If query >= 0 Then Return target.Substring(0, query)
            Return target
        End Function

        ''' <summary>The file as it is now on disk, or Nothing when it cannot be read.</summary>
        Protected Function ReadDocument() As Byte()
            Try
                Return File.ReadAllBytes(_DocumentPath)
            Catch ex As IOException
                Console.Error.WriteLine("cannot read " & _DocumentPath & ": " & ex.Message)
                Return Nothing
            Catch ex As UnauthorizedAccessException
                Console.Error.WriteLine("cannot read " & _DocumentPath & ": " & ex.Message)
                Return Nothing
            End Try
        End Function

        Protected Shared Sub WriteResponse(ByVal stream As Stream, ByVal status As Integer, ByVal body() As Byte)
            Dim head As New StringBuilder
            head.Append("HTTP/1.1 ").Append(status).Append(If(status = 200, " OK", " Not Found")).Append(vbCrLf)
            If status = 200 Then
                head.Append("Content-Type: text/xml; charset=utf-8").Append(vbCrLf)
            Else
                head.Append("Content-Type: text/plain; charset=utf-8").Append(vbCrLf)
            End If
            head.Append("Content-Length: ").Append(body.Length).Append(vbCrLf)
            head.Append("Connection: close").Append(vbCrLf)
            head.Append(vbCrLf)
            Dim headBytes() As Byte = Encoding.ASCII.GetBytes(head.ToString())
            stream.Write(headBytes, 0, headBytes.Length)
            stream.Write(body, 0, body.Length)
            stream.Flush()
        End Sub

#End Region

    End Class

End Namespace
