' Stand-in for the certifier's SOAP 1.1 web service, to run and test the program here: an HTTP server on
' a loopback port that answers RequestTransaction as the program's proxy (FactWSFront) expects. It
' decodes Data2 (the ediFactura, UTF-8 in Base64), checks it, and certifies it: a new authorization
' UUID, serie and number taken from it, and the time. Each certified document is kept in a folder under
' its authorization number.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' A single background thread serves requests one at a time: it loads the SOAP request, passes the
''' text of Data2 to Certify, and wraps the returned tuple in the response envelope. A rejection
''' returns code 1001, 1002 or 1003 with an empty ResponseData1, and nothing is written to the
''' folder for it.
''' </summary>
Public Class CertifierService
    Private ReadOnly listener As New HttpListener
    Private ReadOnly folder As String

    Public Sub New(port As Integer, folder As String)
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        Me.folder = folder
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Start()
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Answer(listener.GetContext())
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request As New XmlDocument
        request.Load(context.Request.InputStream)
        Dim outcome = Certify(request.SelectSingleNode("//*[local-name()='RequestTransaction']/*[local-name()='Data2']").InnerText)
        Dim body = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<RequestTransactionResponse xmlns=""http://tempuri.org/""><RequestTransactionResult>" &
            $"<Response><Result>{outcome.Result.ToString().ToLower()}</Result><Code>{outcome.Code}</Code><Description>{SecurityElement.Escape(outcome.Description)}</Description></Response>" &
            $"<ResponseData><ResponseData1>{outcome.ResponseData1}</ResponseData1></ResponseData>" &
            "</RequestTransactionResult></RequestTransactionResponse></soap:Body></soap:Envelope>"
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.ContentType = "text/xml; charset=utf-8"
        context.Response.OutputStream.Write(bytes)
        context.Response.Close()
    End Sub

    Private Function Certify(data2 As String) As (Result As Boolean, Code As String, Description As String, ResponseData1 As String)
        Dim document As New XmlDocument, sent As String
        Try
            sent = Encoding.UTF8.GetString(Convert.FromBase64String(data2))
            document.LoadXml(sent)
        Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is FormatException
            Return (False, "1001", "El documento no es un XML bien formado: " & ex.Message, "")
        End Try
        Dim names As New XmlNamespaceManager(document.NameTable)
        names.AddNamespace("e", "Schema-ediFactura")
        If document.SelectSingleNode("/e:ediFactura", names) Is Nothing Then Return (False, "1001", "El documento no es un ediFactura.", "")
        If String.IsNullOrWhiteSpace(document.SelectSingleNode("/e:ediFactura/e:Emisor/e:NIT", names)?.InnerText) Then
            Return (False, "1002", "El NIT del emisor (Emisor/NIT) está vacío, el documento no se certificó.", "")
        End If
        If document.SelectSingleNode("/e:ediFactura/e:Detalles/e:Detalle", names) Is Nothing Then
            Return (False, "1003", "El documento no tiene ningún Detalle en Detalles.", "")
        End If
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Dim hex = uuid.Replace("-", "")
        Dim serie = hex.Substring(0, 8), numero = Convert.ToUInt32(hex.Substring(8, 8), 16)
        Dim fecha = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
        File.WriteAllText(Path.Combine(folder, uuid & ".xml"), sent)
        Dim answer = "<?xml version=""1.0"" encoding=""UTF-8""?><dte:GTDocumento xmlns:dte=""http://www.sat.gob.gt/dte/fel/0.2.0"" Version=""0.1"">" &
            "<dte:SAT ClaseDocumento=""dte""><dte:DTE ID=""DatosCertificados""><dte:Certificacion>" &
            $"<dte:NumeroAutorizacion Serie=""{serie}"" Numero=""{numero}"">{uuid}</dte:NumeroAutorizacion>" &
            $"<dte:FechaHoraCertificacion>{fecha}</dte:FechaHoraCertificacion>" &
            "</dte:Certificacion></dte:DTE></dte:SAT></dte:GTDocumento>"
        Return (True, "1", "Documento certificado.", Convert.ToBase64String(Encoding.UTF8.GetBytes(answer)))
    End Function
End Class
