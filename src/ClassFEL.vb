''' <summary>
''' The invoice JSON in column CAMPO of SP_GET_FACTURAS_UN: one or more headers under Encabezado.
''' </summary>
Public Class ClassFEL
    Public Property Encabezado As New List(Of ModelEncaFacturaF)
End Class
