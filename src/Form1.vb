' Runs as a hidden one-shot process that certifies one invoice and records the outcome. The first
' command-line argument carries an XML block. MyRead takes the database connection and the invoice
' series and number from it, then loads the web-service settings from LANRINIX.xml. Form1_Load
' reads the invoice JSON from SQL Server. InsertarFactura turns that JSON into an ediFactura XML,
' sends it as base64 to the web service, and passes the certification data or error to
' ActualizaJoin, which writes it back through UPDATEFEL. All steps share state through the form's
' public fields, and the process exit code reports the result.
Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Xml
Imports System.Data
Imports System.Security.Cryptography.X509Certificates
Imports System.Convert
Imports Newtonsoft
Imports Newtonsoft.Json
Imports G4SWS2017 = One_DRADEVO_LANRINIX_Local.com.g4sdocumenta.pruebasfel

Public Class Form1
    ''' <summary>
    ''' server, database and user come from the bd node of the command-line XML. Together with pass
    ''' they build connectionString.
    ''' </summary>
    Public server As String
    Public database As String
    Public user As String
    Public pass As String
    ''' <summary>
    ''' These come from the docbeforeprint root. serie and numero identify the invoice both for the
    ''' query in Form1_Load and for the UPDATEFEL call in ActualizaJoin.
    ''' </summary>
    Public codvendedor As String
    Public idtipodoc As String
    Public serie As String
    Public numero As String
    Public n As String
    ''' <summary>
    ''' Set once in Form1_Load. ActualizaJoin opens its own connection with this string, so it
    ''' depends on Form1_Load having set it first.
    ''' </summary>
    Public connectionString As String
    ''' <summary>
    ''' URWS through Data3 are filled by DatosFEL from LANRINIX.xml and passed to the web-service
    ''' proxy in InsertarFactura.
    ''' </summary>
    Public URWS As String
    Public Requestor As String
    Public Transaction As String
    Public Country As String
    Public Entity As String
    Public UserName As String
    Public Data1 As String
    Public Data3 As String


    ''' <summary>
    ''' All work happens here and the form is never shown. The process ends through
    ''' Environment.Exit: 1 when at least one certification was recorded, 0 otherwise, and 3 from
    ''' InsertarFactura when the web-service call fails.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim Estado As Boolean = False


            Me.Hide()
            ' With no command-line argument, Item(0) throws, and the outer handler shows the
            ' message and exits with 0.
            Dim largo As Integer = My.Application.CommandLineArgs.Item(0).Length


            If largo > 15 Then

                ' The first 35 characters are dropped, and the rest must be the docbeforeprint
                ' XML. A length from 16 to 34 makes Substring throw, which the outer handler
                ' reports.
                Dim result As String = My.Application.CommandLineArgs.Item(0).Substring(35, largo - 35)
                ' MyRead runs outside the inner Try, so its parse errors reach the outer handler.
                ' It can also end the process with 0 when DatosFEL fails.
                Me.MyRead(result)
                Dim jsonstring As String
                Try


                    ' The password comes from the pass node of LANRINIX.xml, which DatosFEL sets inside
                    ' MyRead, not from the command-line XML. MyRead must therefore run before this
                    ' line.
                    connectionString = "Server=" + server + ";Database=" + database + ";User id=" + user + ";Password=" + pass + ";"
                    Dim sqlConnection1 As New SqlClient.SqlConnection(connectionString)
                    sqlConnection1.Open()

                    ' SP_GET_FACTURAS_UN is queried as a table-valued function, with serie and
                    ' numero passed as parameters.
                    Dim DA As New SqlClient.SqlDataAdapter("SELECT * FROM [dbo].[SP_GET_FACTURAS_UN] (@serie, @numero)", sqlConnection1)
                    DA.SelectCommand.Parameters.AddWithValue("@serie", serie)
                    DA.SelectCommand.Parameters.AddWithValue("@numero", numero)
                    Dim DT As New DataTable
                    DA.Fill(DT)

                    ' Only the first row is used. With no row nothing is sent and nothing is
                    ' written back, Estado stays False and the process exits with 0.
                    If DT.Rows.Count > 0 Then
                        ' The CAMPO column holds the whole invoice as JSON in the shape of
                        ' ClassFEL.
                        jsonstring = DT.Rows(0).Item("CAMPO").ToString
                        Dim objJson = JsonConvert.DeserializeObject(Of ClassFEL)(jsonstring)
                        Estado = InsertarFactura(objJson)
                    Else

                    End If
                    sqlConnection1.Close()


                Catch ex As Exception
                    ' Connection, query or deserialization failures end here and exit with 0
                    ' without calling ActualizaJoin.
                    MessageBox.Show("Error:" + ex.ToString)
                    System.Environment.Exit(0)
                    Application.Exit()
                End Try


            Else
                ' An argument of 15 characters or fewer is treated as malformed.
                MessageBox.Show("Error en forma de xml")
                System.Environment.Exit(0)
                Application.Exit()
            End If
            ' Estado is True only when InsertarFactura returned True, that is, when at least one
            ' Certificacion node was processed.
            If Estado = True Then
                System.Environment.Exit(1)
            Else
                System.Environment.Exit(0)
            End If

        Catch ex As Exception
            ' The outer handler shows only the exception message, unlike the inner one, which
            ' shows the full ToString.
            MessageBox.Show(ex.Message)
            System.Environment.Exit(0)
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True even when body/LANRINIX has no match, leaving the fields unchanged. A missing child
    ''' node under a match returns False. The file is read again on every call.
    ''' </summary>
    Public Function DatosFEL()
        Dim estado As Boolean = False
        Try
            ' The settings file must sit beside the executable. If it is missing or unreadable,
            ' Load throws and the function returns False.
            Dim PathFile As String = Application.StartupPath + "\LANRINIX.xml"
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(PathFile)
            ' If several LANRINIX nodes exist, the last one's values win.
            Dim userNodes As System.Xml.XmlNodeList = xmlDoc.SelectNodes("body/LANRINIX")
            For Each userNode As System.Xml.XmlNode In userNodes
                URWS = userNode.SelectSingleNode("URWS").InnerText
                Requestor = userNode.SelectSingleNode("Requestor").InnerText
                Transaction = userNode.SelectSingleNode("Transaction").InnerText
                Country = userNode.SelectSingleNode("Country").InnerText
                Entity = userNode.SelectSingleNode("Entity").InnerText
                UserName = userNode.SelectSingleNode("UserName").InnerText
                Data1 = userNode.SelectSingleNode("Data1").InnerText
                Data3 = userNode.SelectSingleNode("Data3").InnerText
                pass = userNode.SelectSingleNode("pass").InnerText

            Next
            estado = True
            Return estado
        Catch ex As Exception
            estado = False
            Return estado
        End Try
    End Function

    ''' <summary>
    ''' Builds the XML by string concatenation and sends its UTF-8 bytes as base64 through
    ''' RequestTransaction. On success it calls ActualizaJoin once per Certificacion in the decoded
    ''' response. On rejection it records the service's code and description. The return value is a
    ''' boxed Boolean, True only when a certification was recorded.
    ''' </summary>
    Public Function InsertarFactura(modeloFactura As ClassFEL)
        Dim estado As Boolean = False
        ' xml starts as Nothing, which VB concatenation treats as empty. If DatosFEL fails or
        ' Encabezado is empty, xml stays Nothing, GetBytes throws, and the outer Catch records
        ' -101 and exits with 0.
        Dim xml As String
        Try
            Dim DocInterno As String
            If DatosFEL() Then

                If modeloFactura.Encabezado.Count > 0 Then

                    ' Each header appends a complete ediFactura document, XML declaration
                    ' included, to the same string. DocInterno keeps the last header's value for
                    ' ActualizaJoin.
                    For Each item As ModelEncaFacturaF In modeloFactura.Encabezado

                        DocInterno = item.DocInterno
                        xml += "<?xml version=""1.0"" encoding=""UTF-8""?>"
                        xml += "<ediFactura xmlns=""Schema-ediFactura"" xmlns:cfe=""http://www.sat.gob.gt/face2/ComplementoFacturaEspecial/0.1.0"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""Schema-ediFactura https://www.documenta.com.gt/schemafel/NativoSchemav2.xsd"">"
                        xml += "<Version>2</Version>"
                        xml += "<Encabezado>"
                        ' Codes and numbers are inserted as they are. Names, addresses, descriptions and
                        ' notes are escaped, so they may contain markup characters such as < or &.
                        xml += "<TipoDocumento>" + item.Tipo + "</TipoDocumento>"
                        xml += "<FechaEmision>" + item.FechaHoraEmision + "</FechaEmision>"
                        xml += "<CodigoMoneda>" + item.CodigoMoneda + "</CodigoMoneda>"

                        ' Export documents are flagged whenever at least one export complement
                        ' exists, the same condition that emits the cex block further down.
                        If item.ComplementoFEXP.Count > 0 Then

                            xml += "<Exportacion>SI</Exportacion>"

                        End If

                        xml += "<IDInterno>" + item.DocInterno + "</IDInterno>"

                        xml += "</Encabezado>"
                        xml += "<Emisor>"
                        xml += "<NIT>" + item.NITEmisor + "</NIT>"
                        xml += "<CodigoDeEstablecimiento>" + item.CodigoEstablecimiento + "</CodigoDeEstablecimiento>"
                        xml += "</Emisor>"
                        xml += "<Comprador>"
                        xml += "<NITComprador>" + item.IDReceptor + "</NITComprador>"
                        xml += "<NombreComprador>" + System.Security.SecurityElement.Escape(item.NombreReceptor) + "</NombreComprador>"
                        xml += "<DireccionComprador>"
                        xml += "<Direccion>" + System.Security.SecurityElement.Escape(item.RDireccion) + "</Direccion>"
                        xml += "<CodigoPostal>" + item.RCodigoPostal + "</CodigoPostal>"
                        xml += "<Municipio>" + System.Security.SecurityElement.Escape(item.RMunicipio) + "</Municipio>"
                        xml += "<Departamento>" + System.Security.SecurityElement.Escape(item.RDepartamento) + "</Departamento>"
                        xml += "<Pais>" + item.RPais + "</Pais>"
                        xml += "</DireccionComprador> "


                        xml += "</Comprador>"
                        xml += "<Detalles>"
                        For Each detalle As ModelDetFacturaF In item.Detalle

                            ' NABN lines carry no Impuestos block, and the totals for NABN also
                            ' leave out ImpuestosTotales.
                            If item.Tipo = "NABN" Then

                                xml += " <Detalle>"
                                xml += "<CodigoIdentificacion>" + detalle.ItemCode + "</CodigoIdentificacion>"
                                xml += "<Categoria>" + detalle.BienOServicio + "</Categoria>"
                                ' Numeric fields are joined with &, which converts them using the
                                ' current culture, so the decimal separator follows the machine's
                                ' regional settings.
                                xml += "<Cantidad>" & detalle.Cantidad & "</Cantidad>"
                                xml += "<UnidadMedida>" + detalle.UnidadMedida + "</UnidadMedida>"
                                xml += "<Descripcion>" + System.Security.SecurityElement.Escape(detalle.Descripcion) + "</Descripcion>"
                                xml += "<PrecioUnitario>" & detalle.PrecioUnitario & "</PrecioUnitario>"
                                xml += "<Monto>" & detalle.Precio & "</Monto>"
                                xml += "<Descuento>" & detalle.Descuento & "</Descuento>"
                                xml += "<MontoDespuesDeDescuento>" & detalle.Precio & "</MontoDespuesDeDescuento>"

                                xml += "</Detalle>"
                            Else

                                ' Every other document type gets exactly one Impuesto per line,
                                ' built from that line's NombreCorto, CodigoUnidadGravable and
                                ' amounts.
                                xml += " <Detalle>"
                                xml += "<CodigoIdentificacion>" + detalle.ItemCode + "</CodigoIdentificacion>"
                                xml += "<Categoria>" + detalle.BienOServicio + "</Categoria>"
                                xml += "<Cantidad>" & detalle.Cantidad & "</Cantidad>"
                                xml += "<UnidadMedida>" + detalle.UnidadMedida + "</UnidadMedida>"
                                xml += "<Descripcion>" + System.Security.SecurityElement.Escape(detalle.Descripcion) + "</Descripcion>"
                                xml += "<PrecioUnitario>" & detalle.PrecioUnitario & "</PrecioUnitario>"
                                xml += "<Monto>" & detalle.Precio & "</Monto>"
                                xml += "<Descuento>" & detalle.Descuento & "</Descuento>"
                                xml += "<MontoDespuesDeDescuento>" & detalle.Precio & "</MontoDespuesDeDescuento>"
                                xml += "<Impuestos>"

                                xml += "<Impuesto>"

                                xml += "<NombreCorto>" + detalle.NombreCorto + "</NombreCorto>"
                                xml += "<CodigoUnidadGravable>" & detalle.CodigoUnidadGravable & "</CodigoUnidadGravable>"
                                xml += "<MontoGravable>" & detalle.MontoGravable & "</MontoGravable>"
                                xml += "<MontoImpuesto>" & detalle.MontoImpuesto & "</MontoImpuesto>"

                                xml += "</Impuesto>"

                                xml += "</Impuestos>"


                                xml += "</Detalle>"
                            End If
                        Next

                        xml += "</Detalles>"
                        xml += "<Totales>"

                        xml += "<TotalDeDescuento>0</TotalDeDescuento>"

                        ' GranTotal fills both SubTotalMenosDescuento and Total.
                        xml += "<SubTotalMenosDescuento>" & item.GranTotal & "</SubTotalMenosDescuento>"
                        If item.Tipo = "NABN" Then

                        Else

                            xml += "<ImpuestosTotales>"

                            ' Only one ImpuestoTotal is written per document, taken from the
                            ' header's NombreCorto and TotalMontoImpuesto.
                            xml += "<ImpuestoTotal NombreCorto=""" + item.NombreCorto + """ TotalMontoImpuesto= """ & item.TotalMontoImpuesto & """ ></ImpuestoTotal>"


                            xml += "</ImpuestosTotales>"

                        End If


                        xml += "<Total>" & item.GranTotal & "</Total>"

                        xml += "</Totales>"


                        If item.ComplementoFESP.Count > 0 Then


                            ' Each complement item gets its own Complementos wrapper. For example,
                            ' two FESP entries produce two Complementos elements in a row.
                            For Each FESP As ModelComplementoFESP In item.ComplementoFESP
                                xml += "<Complementos>"
                                ' The cfe prefix used here is declared on the ediFactura root,
                                ' while the other complements declare their prefixes on their own
                                ' elements.
                                xml += "<Complemento NombreComplemento=""RetencionesFacturaEspecial"" URIComplemento=""http://www.sat.gob.gt/face2/ComplementoFacturaEspecial/0.1.0"">"
                                xml += "<cfe:RetencionesFacturaEspecial Version=""1"">"


                                xml += "<cfe:RetencionISR>" & FESP.RetencionISR & "</cfe:RetencionISR>"

                                xml += "<cfe:RetencionIVA>" & FESP.RetencionIVA & "</cfe:RetencionIVA>"

                                xml += "<cfe:TotalMenosRetenciones>" & FESP.TotalMenosRetenciones & "</cfe:TotalMenosRetenciones>"

                                xml += "</cfe:RetencionesFacturaEspecial>"
                                xml += "</Complemento>"
                                xml += "</Complementos>"
                            Next
                        End If
                        If item.ComplementoFCAM.Count > 0 Then


                            ' Each abono becomes a separate complement holding a single cfc:Abono.
                            For Each FCAM As ModelComplementoFCAM In item.ComplementoFCAM

                                xml += "<Complementos>"
                                xml += "<Complemento NombreComplemento=""AbonosFacturaCambiaria"" URIComplemento=""http://www.sat.gob.gt/dte/fel/CompCambiaria/0.1.0"">"
                                xml += "<cfc:AbonosFacturaCambiaria xmlns:cfc=""http://www.sat.gob.gt/dte/fel/CompCambiaria/0.1.0"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://www.sat.gob.gt/dte/fel/CompCambiaria/0.1.0 GT_Complemento_Cambiaria-0.1.0.xsd"" Version=""1"">"


                                xml += "<cfc:Abono>"
                                xml += "<cfc:NumeroAbono>" & FCAM.NumeroAbono & "</cfc:NumeroAbono>"
                                xml += "<cfc:FechaVencimiento>" + FCAM.FechaVencimiento + "</cfc:FechaVencimiento>"
                                xml += "<cfc:MontoAbono>" & FCAM.MontoAbono & "</cfc:MontoAbono>"
                                xml += "</cfc:Abono>"


                                xml += "</cfc:AbonosFacturaCambiaria>"
                                xml += "</Complemento>"
                                xml += "</Complementos>"

                            Next
                        End If
                        If item.ComplementoFEXP.Count > 0 Then


                            For Each FEXP As ModelComplementoFEXP In item.ComplementoFEXP

                                xml += "<Complementos>"
                                xml += "<Complemento NombreComplemento=""Exportación"" URIComplemento=""http://www.sat.gob.gt/face2/ComplementoExportaciones/0.1.0"">"
                                xml += "<cex:Exportacion xmlns:cex=""http://www.sat.gob.gt/face2/ComplementoExportaciones/0.1.0"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://www.sat.gob.gt/face2/ComplementoExportaciones/0.1.0 file:/C:/Users/Usuario/Documents/PROYECTOS/FACE2/XSD/GT_Complemento_Exportaciones-0.1.0.xsd"" Version=""1"">"

                                xml += "<cex:NombreConsignatarioODestinatario>" + System.Security.SecurityElement.Escape(FEXP.NombreConsignatarioODestinatario) + "</cex:NombreConsignatarioODestinatario>"

                                xml += "<cex:DireccionConsignatarioODestinatario>" + System.Security.SecurityElement.Escape(FEXP.DireccionConsignatarioODestinatario) + "</cex:DireccionConsignatarioODestinatario>"

                                xml += "<cex:INCOTERM>" + FEXP.INCOTERM + "</cex:INCOTERM>"

                                xml += "</cex:Exportacion>"
                                xml += "</Complemento>"
                                xml += "</Complementos>"

                            Next
                        End If
                        ' The note reference is carried in attributes. Only MotivoAjuste is
                        ' escaped; the origin date and authorization number go in as they are.
                        If item.ComplementoNCND.Count > 0 Then


                            For Each NCND As ModelComplementoNCND In item.ComplementoNCND

                                xml += "<Complementos>"
                                xml += "<Complemento NombreComplemento=""ReferenciasNota"" URIComplemento=""http://www.sat.gob.gt/face2/ComplementoReferenciaNota/0.1.0"">"
                                xml += "<cno:ReferenciasNota xmlns:cno=""http://www.sat.gob.gt/face2/ComplementoReferenciaNota/0.1.0"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xsi:schemaLocation=""http://www.sat.gob.gt/face2/ComplementoReferenciaNota/0.1.0 GT_Complemento_Referencia_Nota-0.1.0.xsd""  Version=""0"" FechaEmisionDocumentoOrigen=""" + NCND.FechaEmisionDocumentoOrigen + """ MotivoAjuste=""" + System.Security.SecurityElement.Escape(NCND.MotivoAjuste) + """ NumeroAutorizacionDocumentoOrigen=""" + NCND.NumeroAutorizacionDocumentoOrigen + """/>"

                                xml += "</Complemento>"
                                xml += "</Complementos>"

                            Next
                        End If
                        ' The Adenda repeats DocInterno and carries Valor1, escaped, as the footer
                        ' note.
                        xml += "<Adenda>"

                        xml += "<CamposAdionales>"
                        xml += "<EncabezadoAdicional>"
                        xml += "<NotasDePie>"
                        xml += "<IdInterno>" + item.DocInterno + "</IdInterno>"
                        xml += "<Nota>" + System.Security.SecurityElement.Escape(item.Valor1) + "</Nota>"
                        xml += "</NotasDePie>"
                        xml += "</EncabezadoAdicional>"
                        xml += "</CamposAdionales>"
                        xml += "</Adenda>"

                        xml += "</ediFactura>"
                    Next
                End If
            End If

            'certificar y enviar funcion lanrinix
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(xml)
            ' The service receives the document as base64 of its UTF-8 bytes, matching the
            ' encoding declared in the XML header.
            Dim xmlBase64 As String = System.Convert.ToBase64String(bytes)

            ' The proxy URL comes from URWS in LANRINIX.xml.
            Dim proxyXML As New G4SWS2017.FactWSFront
            proxyXML.Url = URWS
            Dim response As Object
            Dim resultadoWS As Boolean
            Try

                ' Requestor is passed in both the first and fifth positions. response is
                ' late-bound, so Response.Result is looked up at run time and a missing member
                ' also lands in this Catch.
                response = proxyXML.RequestTransaction(Requestor, Transaction, Country, Entity, Requestor, UserName, Data1, xmlBase64, Data3)
                resultadoWS = response.Response.Result
            Catch ex As Exception
                ' Any failure of the call is recorded with code 404, the fixed text and an empty
                ' DocInterno. Exit code 3 then ends the process without returning.
                ActualizaJoin(False, "", "", "", "", "", "404", "404-No se puede resolver el nombre remoto")
                System.Environment.Exit(3)
                Application.Exit()

            End Try

            If resultadoWS = True Then
                ' ResponseData1 holds the certified XML as base64, which is decoded here as ASCII.
                Dim xmlString1 As String = response.ResponseData.ResponseData1.ToString
                Dim dataBytes As Byte() = System.Convert.FromBase64String(xmlString1)
                Dim xmlString As String = System.Text.Encoding.ASCII.GetString(dataBytes)
                Dim xmlDoc1 As New XmlDocument()
                ' Every occurrence of the text dte: is removed before parsing, and the lookup
                ' below uses the unprefixed element names.
                xmlDoc1.LoadXml(xmlString.Replace("dte:", ""))
                Dim uid As String = ""
                ' ActualizaJoin reads the form's serie and numero, so the point-of-sale series and
                ' number identify the row to update.
                Dim serieFel As String = ""
                Dim documentoFel As String = ""
                ' ActualizaJoin runs once per Certificacion node. With none, nothing is written
                ' and the function returns False.
                Dim certificaciones As System.Xml.XmlNodeList = xmlDoc1.SelectNodes("GTDocumento/SAT/DTE/Certificacion")
                For Each certificacion As System.Xml.XmlNode In certificaciones

                    ' Attributes are taken by position, so the certifier's NumeroAutorizacion must
                    ' list the series first and the number second.
                    serieFel = certificacion.SelectSingleNode("NumeroAutorizacion").Attributes.Item(0).Value
                    documentoFel = certificacion.SelectSingleNode("NumeroAutorizacion").Attributes.Item(1).Value
                    ' The text of NumeroAutorizacion is stored as the uuid column.
                    uid = certificacion.SelectSingleNode("NumeroAutorizacion").InnerText
                    Dim FechaHoraCertificacion As String = certificacion.SelectSingleNode("FechaHoraCertificacion").InnerText
                    ActualizaJoin(True, DocInterno, serieFel, documentoFel, FechaHoraCertificacion, uid, "", "")
                    estado = True
                Next
            Else

                ' A rejection writes the service's code and description and returns False, so
                ' Form1_Load exits with 0.
                Dim codeerror As String = response.Response.Code.ToString
                Dim description As String = response.Response.Description.ToString
                ActualizaJoin(False, DocInterno, "", "", "", "", codeerror, description)
                estado = False
            End If

            Return estado
        Catch ex As Exception
            ' Double quotes are removed from the full exception text before it is stored under
            ' code -101, then the process exits with 0.
            ActualizaJoin(False, "", "", "", "", "", "-101", ex.ToString.Replace("""", ""))
            System.Environment.Exit(0)
            Application.Exit()
        End Try
    End Function

    ''' <summary>
    ''' Writes one outcome through UPDATEFEL, keyed by the form's serie and numero rather than by
    ''' the parameters. Any failure shows a message and exits with 0, so a failed write-back ends
    ''' the run even from the success branch.
    ''' </summary>
    Public Sub ActualizaJoin(ByVal estado As Boolean, ByVal DocInterno As String, ByVal serieFel As String, ByVal documentoFel As String, ByVal FechaHoraCertificacion As String, ByVal uuid As String, ByVal codeerror As String, ByVal description As String)
        Try


            Dim sqlConnection1 As New SqlClient.SqlConnection(connectionString)
            sqlConnection1.Open()

            Dim sqlCommand1 As SqlClient.SqlCommand = sqlConnection1.CreateCommand
            ' The description loses apostrophes, double quotes, commas, slashes, periods and @.
            ' For example, "Error: a.b/c, 5@x" becomes "Error: abc 5x".
            Dim descripcion As String = description.Replace("'", "").Replace("""", "").Replace(",", "").Replace("/", "").Replace(".", "").Replace("@", "")
            sqlCommand1.CommandText = "EXEC [dbo].[UPDATEFEL] @serie, @numero, @serieFel, @documentoFel, @FechaHoraCertificacion, @uuid, @descripcion, @documento"
            sqlCommand1.Parameters.AddWithValue("@serie", serie)
            ' numero must parse as Int32. Text such as "15A" throws and ends the process with 0.
            sqlCommand1.Parameters.AddWithValue("@numero", Convert.ToInt32(numero))
            sqlCommand1.Parameters.AddWithValue("@serieFel", serieFel)
            sqlCommand1.Parameters.AddWithValue("@documentoFel", documentoFel)
            sqlCommand1.Parameters.AddWithValue("@FechaHoraCertificacion", FechaHoraCertificacion)
            sqlCommand1.Parameters.AddWithValue("@uuid", uuid)
            sqlCommand1.Parameters.AddWithValue("@descripcion", descripcion)
            ' @documento is the plain concatenation of the strings: serie "A" and numero "15" give
            ' "A15".
            sqlCommand1.Parameters.AddWithValue("@documento", serie + numero)
            sqlCommand1.ExecuteNonQuery()

            sqlConnection1.Close()
        Catch ex As Exception
            MessageBox.Show("Error:" + ex.ToString)
            System.Environment.Exit(0)
            Application.Exit()
        End Try

    End Sub


    ''' <summary>
    ''' Parses the docbeforeprint XML taken from the command line. The indexer returns the first
    ''' child with that name, and a missing child raises NullReferenceException, which reaches
    ''' Form1_Load's outer handler.
    ''' </summary>
    Public Sub MyRead(strXML As String)

        Dim xmldoc As New XmlDocument
        xmldoc.LoadXml(strXML)

        'bd
        Dim lista As XmlNodeList = xmldoc.SelectNodes("docbeforeprint/bd")
        'factura
        Dim lista1 As XmlNodeList = xmldoc.SelectNodes("docbeforeprint")




        ' If several bd nodes exist, the last one's values win.
        For Each bd As XmlNode In lista
            server = bd("server").InnerText
            database = bd("database").InnerText
            user = bd("user").InnerText

        Next

        ' SelectNodes matches only the root, so this loop runs once.
        For Each factura As XmlNode In lista1
            codvendedor = factura("codvendedor").InnerText
            idtipodoc = factura("idtipodoc").InnerText
            serie = factura("serie").InnerText
            numero = factura("numero").InnerText
            n = factura("n").InnerText

        Next

        ' DatosFEL is called here so that a bad settings file stops the run before any database
        ' access. InsertarFactura calls it again later.
        If DatosFEL() = False Then
            Environment.Exit(0)
            Application.Exit()
        End If

    End Sub
End Class
