''' <summary>
''' Plain data holders with auto-implemented properties and no logic; only the two batch classes set
''' initializers, so their batch number starts empty and quantity zero, while other string
''' properties start as Nothing and numbers as 0.
''' </summary>
Public Class ModelLoteTraslado
    Public Property BatchNum As String = ""
    Public Property Quantity As Double = 0
End Class

Public Class ModelFrases
    Public Property CodigoEscenario As Integer
    Public Property TipoFrase As Integer
End Class

Public Class ModelComplementoFESP
    Public Property RetencionISR As Double
    Public Property RetencionIVA As Double
    Public Property TotalMenosRetenciones As Double
End Class

Public Class ModelComplementoFCAM
    Public Property NumeroAbono As Double
    ''' <summary>
    ''' Held as text, so no date parsing or format check happens here.
    ''' </summary>
    Public Property FechaVencimiento As String
    Public Property MontoAbono As Double
End Class

Public Class ModelComplementoFEXP
    Public Property NombreConsignatarioODestinatario As String
    Public Property DireccionConsignatarioODestinatario As String
    Public Property INCOTERM As String
End Class

Public Class ModelComplementoNCND
    Public Property FechaEmisionDocumentoOrigen As String
    Public Property MotivoAjuste As String
    Public Property NumeroAutorizacionDocumentoOrigen As String
End Class

''' <summary>
''' Same shape and defaults as ModelLoteTraslado, but a separate type, so values must be copied
''' between them.
''' </summary>
Public Class ModelDetLote
    Public Property BatchNum As String = ""
    Public Property Quantity As Double = 0
End Class
