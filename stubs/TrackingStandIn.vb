''' <summary>
''' Stand-in for the UPS Tracking XML servers www.ups.com and wwwcie.ups.com, which can't be reached
''' here. It listens on 127.0.0.1 and answers each POST from the account and the shipments that
''' TrackingData.xml beside it holds. Requests for https://HOST/ are sent to it through
''' WebRequest.RegisterPrefix, so the library's URLs stay as they are.
''' </summary>
Public Class TrackingStandIn
    Implements IWebRequestCreate

    ''' <summary>The request created last, so a test can read the Timeout and Proxy set on it.</summary>
    Public Shared LastRequest As WebRequest

    Private ReadOnly port As Integer
    Private ReadOnly listener As New HttpListener
    Private ReadOnly data As New XmlDocument

    Public Sub New()
        data.Load(Path.Combine(Path.GetDirectoryName(New Uri(GetType(TrackingStandIn).Assembly.CodeBase).LocalPath), "TrackingData.xml"))
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        For Each host As XmlElement In data.SelectNodes("/TrackingData/Host")
            WebRequest.RegisterPrefix("https://" & host.GetAttribute("Name") & "/", Me)
        Next
    End Sub

    Public Sub Start()
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
    End Sub

    ''' <summary>Sends https://HOST/PATH to http://127.0.0.1:PORT/HOST/PATH.</summary>
    Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        LastRequest = WebRequest.Create("http://127.0.0.1:" & port & "/" & uri.Host & uri.AbsolutePath)
        Return LastRequest
    End Function

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return ' stopped
            End Try
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(Answer(context.Request.Url.Segments(1).TrimEnd("/"c), body))
            context.Response.ContentType = "application/xml"
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>The server's work for one request body: two XML documents, AccessRequest then TrackRequest.</summary>
    Private Function Answer(ByVal host As String, ByVal body As String) As String
        Dim access As New XmlDocument, track As New XmlDocument
        Try
            Dim second As Integer = body.IndexOf("<?xml", 1)
            access.LoadXml(body.Substring(0, second))
            track.LoadXml(body.Substring(second))
        Catch ex As Exception
            Return Failure("10001", "The XML document is not well formed")
        End Try
        Dim account As XmlElement = data.SelectSingleNode("/TrackingData/Account")
        For Each name As String In {"AccessLicenseNumber", "UserId", "Password"}
            If access.SelectSingleNode("/AccessRequest/" & name)?.InnerText <> account.GetAttribute(name) Then
                Return Failure("250002", "Invalid Authentication Information.")
            End If
        Next
        If track.SelectSingleNode("/TrackRequest/Request/RequestAction")?.InnerText <> "Track" Then
            Return Failure("150022", "Invalid request action")
        End If
        Dim number As String = track.SelectSingleNode("/TrackRequest/TrackingNumber")?.InnerText
        For Each known As XmlNode In data.SelectNodes("/TrackingData/Host/Shipment/Package/TrackingNumber")
            Dim shipment As XmlElement = known.ParentNode.ParentNode
            If known.InnerText = number AndAlso CType(shipment.ParentNode, XmlElement).GetAttribute("Name") = host Then
                Dim doc As XmlDocument = Reply("1", "Success")
                Dim copy As XmlElement = doc.DocumentElement.AppendChild(doc.ImportNode(shipment, True))
                If copy.HasAttribute("Warning") Then
                    AddError(doc, "Warning", "ErrorDigest", copy.GetAttribute("Warning"))
                    copy.RemoveAttribute("Warning")
                End If
                Return doc.OuterXml
            End If
        Next
        Return Failure("151018", "Invalid tracking number")
    End Function

    Private Shared Function Reply(ByVal statusCode As String, ByVal status As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<TrackResponse><Response><TransactionReference><XpciVersion>1.0</XpciVersion></TransactionReference>" &
                    "<ResponseStatusCode>" & statusCode & "</ResponseStatusCode><ResponseStatusDescription>" & status &
                    "</ResponseStatusDescription></Response></TrackResponse>")
        Return doc
    End Function

    ''' <summary>Adds Response/Error with the severity, then each name and value pair given.</summary>
    Private Shared Sub AddError(ByVal doc As XmlDocument, ByVal severity As String, ByVal ParamArray fields As String())
        Dim errorNode As XmlNode = doc.SelectSingleNode("/TrackResponse/Response").AppendChild(doc.CreateElement("Error"))
        errorNode.AppendChild(doc.CreateElement("ErrorSeverity")).InnerText = severity
        For i As Integer = 0 To fields.Length - 1 Step 2
            errorNode.AppendChild(doc.CreateElement(fields(i))).InnerText = fields(i + 1)
        Next
    End Sub

    Private Shared Function Failure(ByVal code As String, ByVal description As String) As String
        Dim doc As XmlDocument = Reply("0", "Failure")
        AddError(doc, "Hard", "ErrorCode", code, "ErrorDescription", description)
        Return doc.OuterXml
    End Function
End Class
