Namespace CapaNegocio
    ''' <summary>
    ''' Línea de una salida especial (salidasespeciales2_2000).
    ''' </summary>
    Public Class DetallesSalidasEspeciales
        Public Property Numero As String
        Public Property Referencia As String
        Public Property Descripcion As String
        Public Property Cantidad As Double
        Public Property Valor As Double
        Public Property Descuento As Double
        Public Property TarifaIva As Double
        Public Property Ensamblado As Integer
        Public Property Anulado As Boolean
        Public Property Observacion As String
        Public Property Factura As String
        Public Property Ccostos As String
        Public Property Serie As String

        Public Sub InsertarDetalle()
            ' Conectar.Insertar reads each listed property by name, so each must exist here and as
            ' a column of salidasespeciales2_2000, and there is no Rollo here. The list order only
            ' has to agree with itself, since the statement binds every value by its @name.
            Conectar.Insertar("salidasespeciales2_2000", Me, "Numero,Referencia,Descripcion,Cantidad,Valor,Descuento,TarifaIva,Ensamblado,Anulado,Observacion,Factura,Ccostos,Serie")
        End Sub
    End Class
End Namespace
