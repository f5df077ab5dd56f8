Namespace CapaNegocio
    ''' <summary>
    ''' Producto del maestro (TBLPRODUCTOSN).
    ''' </summary>
    Public Class Productos
        Public Property Nombre As String
        Public Property Ccostos As String

        Public Sub CargarProducto(ByVal Referencia As String)
            ' Reads the first product with that reference; with none Rows(0) throws. ToString
            ' turns a NULL name or centre into an empty string rather than Nothing.
            Dim fila As DataRow = Conectar.Ejecutar("SELECT NOMBRE, CCOSTOS FROM TBLPRODUCTOSN WHERE REFERENCIA = @Referencia", "Referencia", Referencia).Rows(0)
            Nombre = fila("NOMBRE").ToString
            Ccostos = fila("CCOSTOS").ToString
        End Sub
    End Class
End Namespace
