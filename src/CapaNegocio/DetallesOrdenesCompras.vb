Namespace CapaNegocio
    ''' <summary>
    ''' Línea de una orden de compra (pedidosp2_2000).
    ''' </summary>
    Public Class DetallesOrdenesCompras
        Public Property Id As Integer
        Public Property Cantidad As Double
        Public Property Cantidad3 As Double
        Public Property Anulado As Boolean

        Public Sub CargarDetalleLinea(ByVal Numero As String, ByVal Referencia As String)
            ' Rows(0) needs at least one line with this order number and reference: with none it
            ' throws, and with several only the first row returned is loaded.
            Dim fila As DataRow = Conectar.Ejecutar("SELECT id, cantidad, cantidad3, anulado FROM pedidosp2_2000 WHERE numero = @Numero AND referencia = @Referencia", "Numero", Numero, "Referencia", Referencia).Rows(0)
            ' The four Object values convert implicitly to the property types, so a NULL in any of
            ' them fails to convert and throws.
            Id = fila("id")
            Cantidad = fila("cantidad")
            Cantidad3 = fila("cantidad3")
            Anulado = fila("anulado")
        End Sub

        ''' <summary>
        ''' The Id argument hides the Id property, so the row changed is the one passed in, while
        ''' Cantidad, Cantidad3 and Anulado come from the properties.
        ''' </summary>
        Public Sub Modificar(ByVal Id As Integer)
            Conectar.Ejecutar("UPDATE pedidosp2_2000 SET cantidad = @Cantidad, cantidad3 = @Cantidad3, anulado = @Anulado WHERE id = @Id",
                              "Cantidad", Cantidad, "Cantidad3", Cantidad3, "Anulado", Anulado, "Id", Id)
        End Sub
    End Class
End Namespace
