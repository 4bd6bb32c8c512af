''' <summary>
''' Two data classes with no behaviour of their own: ModelEncaFacturaF holds header, issuer,
''' receiver and total values, and lists of phrases, complements and detail lines. Each entry in its
''' Detalle list is a ModelDetFacturaF, which in turn holds its own DetLote list. Callers fill the
''' properties and read them back, since nothing here validates or calculates.
''' </summary>
Public Class ModelEncaFacturaF
    Public Property CardCode As String = ""
    ''' <summary>
    ''' DocDueDate has no initializer, so it keeps Date's default (January 1 of year 1) until a
    ''' caller assigns it.
    ''' </summary>
    Public Property DocDueDate As Date
    Public Property Comentarios As String = ""
    ''' <summary>
    ''' Starts at -1 rather than 0, like FormaDeEnvio, so an unassigned value differs from a code of
    ''' zero.
    ''' </summary>
    Public Property CodigoVendedor As Integer = -1
    Public Property Adicional As String = ""
    Public Property DireccionDeEntrega As String = ""
    Public Property Campana As String = ""
    Public Property FormaDeEnvio As Integer = -1
    Public Property DocInterno As String = ""

    'Encabezado
    Public Property CodigoMoneda As String = ""
    ''' <summary>
    ''' Kept as a String, not a Date, so no format is enforced here and the text is carried as
    ''' assigned.
    ''' </summary>
    Public Property FechaHoraEmision As String = ""
    Public Property Tipo As String = ""
    Public Property AfiliacionIVA As String = ""

    'Emisor
    Public Property CodigoEstablecimiento As String = ""
    Public Property NITEmisor As String = ""
    Public Property NombreComercial As String = ""
    Public Property NombreEmisor As String = ""
    Public Property EDireccion As String = ""
    Public Property ECodigoPostal As String = ""
    Public Property EMunicipio As String = ""
    Public Property EDepartamento As String = ""
    Public Property EPais As String = ""

    'Receptor
    Public Property IDReceptor As String = ""
    Public Property NombreReceptor As String = ""
    Public Property CorreoReceptor As String = ""
    Public Property RDireccion As String = ""
    Public Property RCodigoPostal As String = ""
    Public Property RMunicipio As String = ""
    Public Property RDepartamento As String = ""
    Public Property RPais As String = ""

    ''' <summary>
    ''' Each list is created with the object, so callers can Add at once; it becomes Nothing only if
    ''' a caller assigns Nothing.
    ''' </summary>
    Public Property Frases As New List(Of ModelFrases)
    Public Property Detalle As New List(Of ModelDetFacturaF)

    Public Property NombreCorto As String = ""
    ''' <summary>
    ''' Stored values only: nothing here sums them from Detalle, so they stay 0 until set.
    ''' </summary>
    Public Property TotalMontoImpuesto As Double = 0
    Public Property GranTotal As Double = 0


    Public Property ComplementoFESP As New List(Of ModelComplementoFESP)
    Public Property ComplementoFCAM As New List(Of ModelComplementoFCAM)
    Public Property ComplementoFEXP As New List(Of ModelComplementoFEXP)
    Public Property ComplementoNCND As New List(Of ModelComplementoNCND)

    'OJO VARIABLE TEMPORAL: Este contador temporal se descontinuará en el JSON con nuevo WS con complemento estructurado
    Public Property Valor1 As String = ""
    Public Property Valor2 As String = ""
    Public Property Valor3 As String = ""
    Public Property Valor4 As String = ""


End Class

Public Class ModelDetFacturaF
    Public Property BienOServicio As String = ""
    ''' <summary>
    ''' Defaults to 0 and nothing here numbers the lines, so callers must assign it.
    ''' </summary>
    Public Property NumeroLinea As Integer = 0
    Public Property Cantidad As Double = 0
    Public Property UnidadMedida As String = ""
    Public Property Descripcion As String = ""
    Public Property PrecioUnitario As Double = 0
    Public Property Precio As Double = 0
    Public Property Descuento As Double = 0

    Public Property NombreCorto As String = ""
    Public Property CodigoUnidadGravable As Integer
    Public Property MontoGravable As Double = 0
    Public Property MontoImpuesto As Double = 0
    ''' <summary>
    ''' Like MontoGravable and MontoImpuesto, this value is not derived here from Cantidad,
    ''' PrecioUnitario or Descuento.
    ''' </summary>
    Public Property Total As Double = 0

    Public Property ItemCode As String = ""
    Public Property AccountCode As String = ""
    Public Property TaxCode As String = ""
    Public Property Almacen As String = ""
    Public Property Centro As String = ""
    Public Property Direccion As String = ""
    Public Property Departamento As String = ""
    Public Property Color As String = ""
    Public Property Talla As String = ""


    ''' <summary>
    ''' Created with each line, so lots can be added without a Nothing check.
    ''' </summary>
    Public Property DetLote As New List(Of ModelDetLote)


End Class
