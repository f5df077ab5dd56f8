Namespace CapaNegocio
    ''' <summary>
    ''' Línea de un pedido de cliente (pedidosc2_2000).
    ''' </summary>
    Public Class DetallesPedidosClientes
        Public Property Cantidad As Double
        Public Property Cantidad3 As Double

        Public Sub CargarDetalleLinea(ByVal Numero As String, ByVal Referencia As String)
            ' Only the two quantities of the first line matching number and reference are read;
            ' with no match Rows(0) throws, and a NULL quantity fails to convert to Double.
            Dim fila As DataRow = Conectar.Ejecutar("SELECT cantidad, cantidad3 FROM pedidosc2_2000 WHERE numero = @Numero AND referencia = @Referencia", "Numero", Numero, "Referencia", Referencia).Rows(0)
            Cantidad = fila("cantidad")
            Cantidad3 = fila("cantidad3")
        End Sub
    End Class
End Namespace
