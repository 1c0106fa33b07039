' Stand-in for the shipping gateway web service, for the tests and the example: not the real service.
' It answers processRequest POSTs to /ECSAPI/service.asmx: a ship request gets a tracking number of
' its own and a freight by its own rate rule, a void request voids what it issued (and fails without
' an account number). It also answers CONNECT as an HTTPS proxy does, with a self-signed certificate
' made at start for one host name.
Imports System.Globalization
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">

Public Class Gateway
    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly issued As New HashSet(Of String)
    Private issuedCount As Integer

    ''' <summary>Makes the certificate for tlsHost and writes it as PEM to certFile.</summary>
    Public Sub New(tlsHost As String, certFile As String)
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=" & tlsHost, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim names As New SubjectAlternativeNameBuilder()
            names.AddDnsName(tlsHost)
            request.CertificateExtensions.Add(names.Build())
            Using made = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1))
                certificate = X509CertificateLoader.LoadPkcs12(made.Export(X509ContentType.Pfx), Nothing)
                File.WriteAllText(certFile, made.ExportCertificatePem())
            End Using
        End Using
    End Sub

    Public Sub Start(port As Integer)
        Listen(port, AddressOf Serve)
    End Sub

    ' One request a connection; a CONNECT tunnel carries one TLS connection with one request in it.
    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim method As String = Nothing, path As String = Nothing
                Dim body = ReadRequest(stream, method, path)
                If method = "CONNECT" Then
                    Write(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(certificate)
                    stream = tls
                    body = ReadRequest(stream, method, path)
                End If
                If method <> "POST" OrElse Not path.EndsWith("/ECSAPI/service.asmx", StringComparison.OrdinalIgnoreCase) Then
                    Respond(stream, "404 Not Found", "")
                    Return
                End If
                Dim doc As New XmlDocument()
                Try
                    doc.LoadXml(body)
                Catch ex As XmlException
                    Respond(stream, "500 Internal Server Error", Envelope(<soap:Fault><faultcode>soap:Client</faultcode><faultstring><%= ex.Message %></faultstring></soap:Fault>))
                    Return
                End Try
                Respond(stream, "200 OK", Envelope(<processRequestResponse><processRequestResult><%= Answer(doc) %></processRequestResult></processRequestResponse>))
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Security.Authentication.AuthenticationException
        End Try
    End Sub

    Private Function Answer(doc As XmlDocument) As XElement()
        Dim shipment = Find(doc.DocumentElement, "ShipmentRequest")
        If shipment IsNot Nothing Then
            Dim shipper = Text(Find(shipment, "Shipper"), "ShipperNumber")
            If shipper = "" Then Return {<Error>The shipper number is missing.</Error>}
            If Text(Find(shipment, "ShipTo"), "PostalCode") = "" Then Return {<Error>The ship-to postal code is missing.</Error>}
            Dim weight = Double.Parse(Text(Find(shipment, "PackageWeight"), "Weight"), CultureInfo.InvariantCulture)
            ' Rate rule: ground (03) 8.00 plus 1.50 a pound; any other service 20.00 plus 3.00 a pound.
            Dim freight = If(Text(Find(shipment, "Service"), "Code") = "03", 8 + 1.5 * weight, 20 + 3 * weight)
            Dim trackingNo As String
            SyncLock issued
                issuedCount += 1
                trackingNo = "1Z" & shipper & issuedCount.ToString("D6")
                issued.Add(trackingNo)
            End SyncLock
            Return {<TrackingNumber><%= trackingNo %></TrackingNumber>, <TotalFreight><%= freight.ToString("0.00", CultureInfo.InvariantCulture) %>USD</TotalFreight>}
        End If
        Dim request = Find(doc.DocumentElement, "Request")
        If request Is Nothing Then Return {<Error>Unknown request.</Error>}
        ' A void without an account number fails, and no refreshed tokens come back.
        If Text(request, "AccountNumber") = "" Then Return {<StatusMessage>The account number is missing.</StatusMessage>}
        Dim voided As Boolean
        SyncLock issued
            voided = issued.Remove(Text(Find(request, "Package"), "TrackingNumber"))
        End SyncLock
        Return {<StatusMessage><%= If(voided, "Voided", "No shipment found within the allowed void period") %></StatusMessage>,
                <AccessToken><%= Guid.NewGuid().ToString("N") %></AccessToken>,
                <RefreshToken><%= Text(request, "RefreshToken") %></RefreshToken>}
    End Function

    ' The first element below parent with that local name, whatever its prefix.
    Private Shared Function Find(parent As XmlNode, localName As String) As XmlElement
        If parent Is Nothing Then Return Nothing
        Return parent.SelectSingleNode(".//*[local-name()='" & localName & "']")
    End Function

    Private Shared Function Text(parent As XmlNode, localName As String) As String
        Dim found = Find(parent, localName)
        Return If(found Is Nothing, "", found.InnerText.Trim())
    End Function

    Private Shared Function Envelope(content As XElement) As String
        Return <?xml version="1.0" encoding="utf-8"?>
               <soap:Envelope><soap:Body><%= content %></soap:Body></soap:Envelope>.ToString()
    End Function

    ' Reads the request line, the headers and a Content-Length body.
    Private Shared Function ReadRequest(stream As Stream, ByRef method As String, ByRef path As String) As String
        Dim head As New StringBuilder()
        Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b = stream.ReadByte()
            If b < 0 Then Throw New IOException("connection closed")
            head.Append(ChrW(b))
        Loop
        Dim lines = head.ToString().Split(vbCrLf)
        method = lines(0).Split(" "c)(0)
        path = lines(0).Split(" "c)(1)
        Dim length = 0
        For Each line In lines.Skip(1)
            Dim parts = line.Split(":"c, 2)
            If parts.Length < 2 Then Continue For
            If parts(0).Trim().Equals("Content-Length", StringComparison.OrdinalIgnoreCase) Then length = CInt(parts(1))
            If parts(0).Trim().Equals("Expect", StringComparison.OrdinalIgnoreCase) Then Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Next
        Dim body(length - 1) As Byte
        stream.ReadExactly(body)
        Return Encoding.UTF8.GetString(body)
    End Function

    Private Shared Sub Respond(stream As Stream, status As String, body As String)
        Dim bytes = Encoding.UTF8.GetBytes(body)
        Write(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Private Shared Sub Write(stream As Stream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Class
