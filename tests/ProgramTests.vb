' Runs the built program as the point-of-sale system does, under Mono (on the display that xvfb-run
' gives), against the two stand-ins of stubs/, and checks its exit code, what UPDATEFEL stored and the
' document that the certifier kept.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.Json.Nodes
Imports System.Xml.Linq
Imports Stubs
Imports Xunit

Public Class ProgramFixture
    Implements IDisposable

    ' The program as built, in the configuration of these tests.
    Public ReadOnly Built As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", New DirectoryInfo(AppContext.BaseDirectory).Parent.Name, "net48")
    ''' <summary>
    ''' A new unique folder on each run, so runs never share tables or certified documents.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("lanrinix").FullName
    Public ReadOnly App As String = Path.Combine(Folder, "app")
    Public ReadOnly Certified As String = Path.Combine(Folder, "certificados")
    ''' <summary>
    ''' The TdsServer writes to this same Store object, so tests put invoices and read UPDATEFEL
    ''' rows through the file the program's database calls use.
    ''' </summary>
    Public ReadOnly Store As New Store(Path.Combine(Folder, "tablas.json"))
    ''' <summary>
    ''' Port 0 lets the listener take a free port at Start; Database.Port is read only after the
    ''' constructor has started it.
    ''' </summary>
    Public ReadOnly Database As New TdsServer(0, Store, "POS", "sa", "StandIn-Pass1")
    ''' <summary>
    ''' FreePort finds a free port and releases it, then the constructor starts the certifier on it.
    ''' The certifier listens at the root prefix, so the /FactWSFront path is answered as well.
    ''' </summary>
    Public ReadOnly CertifierUrl As String = $"http://127.0.0.1:{FreePort()}/FactWSFront"

    Public Sub New()
        Directory.CreateDirectory(App)
        ' Copies only the top-level files of the build output, so a test can rewrite LANRINIX.xml
        ' in App without touching the build.
        For Each file In Directory.GetFiles(Built)
            IO.File.Copy(file, Path.Combine(App, Path.GetFileName(file)))
        Next
        Database.Start()
        Call New CertifierService(New Uri(CertifierUrl).Port, Certified).Start()
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the system choose a free loopback port. It is returned after the
    ''' listener stops, so nothing listens on it until someone binds it.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' The recursive delete removes the copied program, the tables file and the certified documents
    ''' together.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' xUnit creates a new instance for each test, so this constructor resets the settings to the
''' working certifier before every test, undoing PointAt or the File.Delete of an earlier test. Each
''' test uses its own serie so rows never collide.
''' </summary>
Public Class ProgramTests
    Implements IClassFixture(Of ProgramFixture)

    Private Shared ReadOnly E As XNamespace = "Schema-ediFactura"
    Private ReadOnly fixture As ProgramFixture
    Private ReadOnly settings As String

    Public Sub New(fixture As ProgramFixture)
        Me.fixture = fixture
        settings = Path.Combine(fixture.App, "LANRINIX.xml")
        PointAt(fixture.CertifierUrl)
    End Sub

    ' The shipped LANRINIX.xml beside the exe, its URWS pointed at url.
    Private Sub PointAt(url As String)
        ' Loads from Built, not App, so the shipped settings are the base even after a test
        ' changed or deleted the copy.
        Dim document = XDocument.Load(Path.Combine(fixture.Built, "LANRINIX.xml"))
        document.Root.Element("LANRINIX").Element("URWS").Value = url
        document.Save(settings)
    End Sub

    ' The example invoice, changed, under serie and numero in the database; then the program on it.
    Private Function Send(serie As String, numero As String, change As Action(Of JsonNode)) As Integer
        ' change receives the first header of Encabezado and edits it in place; Nothing sends the
        ' example unchanged.
        Dim invoice = JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "factura-ejemplo.json")))
        change?.Invoke(invoice("Encabezado")(0))
        ' Put appends a row, so putting the same serie and numero twice would give
        ' SP_GET_FACTURAS_UN two CAMPO rows.
        fixture.Store.Put(serie, numero, invoice.ToJsonString())
        Return Run(serie, numero)
    End Function

    Private Function Run(serie As String, numero As String) As Integer
        ' The build output is net48, so it runs under mono with the display that xvfb-run gives.
        Dim start As New ProcessStartInfo("mono") With {.UseShellExecute = False}
        start.ArgumentList.Add(Path.Combine(fixture.App, "OneDRADEVOLANRINIXLocal.exe"))
        start.ArgumentList.Add("POS-DOCBEFOREPRINT-0000000000000001<docbeforeprint><bd><server>127.0.0.1," & fixture.Database.Port &
            "</server><database>POS</database><user>sa</user></bd><codvendedor>1</codvendedor><idtipodoc>1</idtipodoc><serie>" & serie &
            "</serie><numero>" & numero & "</numero><n>1</n></docbeforeprint>")
        ' MONO_IOMAP=all makes Mono ignore case and backslashes in file paths.
        start.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(start)
            ' A program waiting on a message box never exits, so after 60 seconds it is killed and
            ' the test fails instead of hanging.
            If Not program.WaitForExit(60000) Then program.Kill() : Throw New TimeoutException("The program did not end: a message box waits.")
            Return program.ExitCode
        End Using
    End Function

    Private Function Stored(serie As String, numero As String, name As String) As String
        ' When nothing was stored, Store.Stored gives Nothing and this line throws, which fails
        ' the test.
        Return fixture.Store.Stored(serie, numero)(name).ToString()
    End Function

    ' The ediFactura that the certifier kept under the authorization stored for the document.
    Private Function Kept(serie As String, numero As String) As XElement
        ' The certifier keeps each document as its UUID plus .xml, so the uuid that UPDATEFEL
        ' stored leads to the kept file.
        Return XElement.Load(Path.Combine(fixture.Certified, Stored(serie, numero, "uuid") & ".xml"))
    End Function

    <Fact>
    Public Sub TwoLineInvoiceIsCertifiedAndItsAuthorizationStored()
        Assert.Equal(1, Send("A", "1", Nothing))
        ' Serie and number are the certifier's Serie and Numero attributes, which it takes from the UUID.
        Dim hex = Stored("A", "1", "uuid").Replace("-", "")
        ' For example, a UUID whose hex starts with 0123ABCD00000010 gives serie 0123ABCD and
        ' documentoFel 16.
        Assert.Equal(hex.Substring(0, 8), Stored("A", "1", "serieFel"))
        Assert.Equal(Convert.ToUInt32(hex.Substring(8, 8), 16).ToString(), Stored("A", "1", "documentoFel"))
        ' Parses the offset-bearing time the certifier wrote and requires it within the last five
        ' minutes.
        Assert.InRange(DateTimeOffset.Parse(Stored("A", "1", "FechaHoraCertificacion")), DateTimeOffset.Now.AddMinutes(-5), DateTimeOffset.Now)
        Assert.Equal("", Stored("A", "1", "descripcion"))
        ' documento is serie and numero joined: A and 1 give A1.
        Assert.Equal("A1", Stored("A", "1", "documento"))

        Dim document = Kept("A", "1")
        Dim lines = document.Element(E + "Detalles").Elements(E + "Detalle")
        Assert.Equal({"Cuaderno", "Entrega"}, lines.Select(Function(line) line.Element(E + "Descripcion").Value))
        ' The example's two lines carry taxes 12 and 3, which sum to the 15 checked below; the
        ' total is 140.
        Assert.Equal({"12", "3"}, lines.Select(Function(line) line.Element(E + "Impuestos").Element(E + "Impuesto").Element(E + "MontoImpuesto").Value))
        Dim totals = document.Element(E + "Totales")
        Assert.Equal("15", totals.Element(E + "ImpuestosTotales").Element(E + "ImpuestoTotal").Attribute("TotalMontoImpuesto").Value)
        Assert.Equal("140", totals.Element(E + "Total").Value)
        ' Without an FEXP complement there is no Exportacion element and no Complementos at all.
        Assert.Null(document.Element(E + "Encabezado").Element(E + "Exportacion"))
        Assert.Empty(document.Elements(E + "Complementos"))
        Dim notes = document.Element(E + "Adenda").Descendants(E + "NotasDePie").Single()
        Assert.Equal("A125", notes.Element(E + "IdInterno").Value)
        Assert.Equal("Gracias por su compra", notes.Element(E + "Nota").Value)
    End Sub

    <Fact>
    Public Sub MarkupCharactersInNamesAndDescriptionsReachTheCertifierAsTyped()
        ' Each value holds &, <, > or quotes. Matching after parsing proves they were escaped
        ' exactly once: raw markup would fail the certifier's parse with code 1001, and a double
        ' escape would leave &amp; in the text.
        Assert.Equal(1, Send("X", "1", Sub(header)
                                           header("NombreReceptor") = "Pérez & Hijos <S.A.>"
                                           header("RDireccion") = "5a Av. ""A"" & 3a Calle"
                                           header("Detalle")(0)("Descripcion") = "Cuaderno 3&4 <rayado>"
                                           header("Valor1") = "Gracias & vuelva"
                                           header("ComplementoNCND") = JsonNode.Parse("[{""FechaEmisionDocumentoOrigen"":""2026-12-01"",""MotivoAjuste"":""Precio \""A&B\"""",""NumeroAutorizacionDocumentoOrigen"":""ABC-1""}]")
                                       End Sub))
        Dim document = Kept("X", "1")
        Assert.Equal("Pérez & Hijos <S.A.>", document.Descendants(E + "NombreComprador").Single().Value)
        Assert.Equal("5a Av. ""A"" & 3a Calle", document.Descendants(E + "Direccion").Single().Value)
        Assert.Equal("Cuaderno 3&4 <rayado>", document.Descendants(E + "Descripcion").First().Value)
        Assert.Equal("Gracias & vuelva", document.Descendants(E + "Nota").Single().Value)
        ' Matched by local name only, so the complement's namespace is not checked.
        Assert.Equal("Precio ""A&B""", document.Descendants().Single(Function(x) x.Name.LocalName = "ReferenciasNota").Attribute("MotivoAjuste").Value)
    End Sub

    <Fact>
    Public Sub NabnDocumentCarriesNoTaxes()
        ' With Tipo NABN both detail lines stay, but no tax element appears anywhere.
        Assert.Equal(1, Send("N", "1", Sub(header) header("Tipo") = "NABN"))
        Dim document = Kept("N", "1")
        Assert.Equal(2, document.Descendants(E + "Detalle").Count())
        Assert.Empty(document.Descendants(E + "Impuestos"))
        Assert.Empty(document.Descendants(E + "ImpuestosTotales"))
    End Sub

    <Fact>
    Public Sub EachComplementGoesInItsOwnComplementos()
        Assert.Equal(1, Send("C", "1", Sub(header)
                                           header("ComplementoFESP") = JsonNode.Parse("[{""RetencionISR"":5,""RetencionIVA"":1,""TotalMenosRetenciones"":134}]")
                                           header("ComplementoFCAM") = JsonNode.Parse("[{""NumeroAbono"":1,""FechaVencimiento"":""2027-01-15"",""MontoAbono"":140}]")
                                           header("ComplementoFEXP") = JsonNode.Parse("[{""NombreConsignatarioODestinatario"":""Importadora"",""DireccionConsignatarioODestinatario"":""Miami"",""INCOTERM"":""FOB""}]")
                                           header("ComplementoNCND") = JsonNode.Parse("[{""FechaEmisionDocumentoOrigen"":""2026-12-01"",""MotivoAjuste"":""Descuento"",""NumeroAutorizacionDocumentoOrigen"":""ABC-1""}]")
                                       End Sub))
        Dim document = Kept("C", "1")
        Dim complements = document.Elements(E + "Complementos").Select(Function(c) c.Elements(E + "Complemento").Single()).ToList()
        ' Each complement must sit in its own Complementos element holding exactly one
        ' Complemento, in FESP, FCAM, FEXP, NCND order.
        Assert.Equal({"RetencionesFacturaEspecial", "AbonosFacturaCambiaria", "Exportación", "ReferenciasNota"}, complements.Select(Function(c) c.Attribute("NombreComplemento").Value))
        Assert.Equal("5", complements(0).Descendants().Single(Function(x) x.Name.LocalName = "RetencionISR").Value)
        Assert.Equal("140", complements(1).Descendants().Single(Function(x) x.Name.LocalName = "MontoAbono").Value)
        Assert.Equal("FOB", complements(2).Descendants().Single(Function(x) x.Name.LocalName = "INCOTERM").Value)
        Assert.Equal("ABC-1", complements(3).Elements().Single().Attribute("NumeroAutorizacionDocumentoOrigen").Value)
        ' An FEXP complement also sets Exportacion to SI in the header.
        Assert.Equal("SI", document.Element(E + "Encabezado").Element(E + "Exportacion").Value)
    End Sub

    <Fact>
    Public Sub RejectionIsStoredWithoutPunctuation()
        ' An empty NITEmisor makes the certifier reject the document with code 1002, and the
        ' program exits with 0.
        Assert.Equal(0, Send("R", "1", Sub(header) header("NITEmisor") = ""))
        ' The certifier's text, with the slash, commas and final period removed.
        Assert.Equal("El NIT del emisor (EmisorNIT) está vacío el documento no se certificó", Stored("R", "1", "descripcion"))
        Assert.Equal("", Stored("R", "1", "uuid"))
    End Sub

    <Fact>
    Public Sub UnreachableCertifierIsStoredAs404()
        ' Points the settings at a port nothing listens on. The change lasts only for this test,
        ' since the next test's constructor resets it.
        PointAt($"http://127.0.0.1:{ProgramFixture.FreePort()}/FactWSFront")
        ' A failed connection ends with exit code 3, and the description is stored with 404- in
        ' front of the message.
        Assert.Equal(3, Send("U", "1", Nothing))
        Assert.Equal("404-No se puede resolver el nombre remoto", Stored("U", "1", "descripcion"))
    End Sub

    <Fact>
    Public Sub DocumentNotInTheDatabaseStoresNothing()
        ' With no row for M/404 the program exits with 0 and never calls UPDATEFEL.
        Assert.Equal(0, Run("M", "404"))
        Assert.Null(fixture.Store.Stored("M", "404"))
    End Sub

    <Fact>
    Public Sub MissingSettingsEndSilentlyAndStoreNothing()
        ' Deletes only the copy in App. The program must then end with 0 without showing a message
        ' box, or Run's timeout fails the test.
        File.Delete(settings)
        Assert.Equal(0, Send("L", "1", Nothing))
        Assert.Null(fixture.Store.Stored("L", "1"))
    End Sub
End Class
