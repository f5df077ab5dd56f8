Namespace CapaNegocio
    ''' <summary>
    ''' Línea de un traslado entre bodegas (trasladosbodegas2_2000).
    ''' </summary>
    Public Class DetallesTrasladosBodegas
        Public Property Numero As String
        Public Property Referencia As String
        Public Property Descripcion As String
        Public Property Cantidad As Double
        Public Property Valor As Double
        Public Property Descuento As Double
        Public Property Ensamblado As Integer
        Public Property Anulado As Boolean
        Public Property Ccostos As String
        Public Property CcostosDesde As String
        Public Property Lote As String
        Public Property Cliente As String

        Public Sub InsertarDetalle()
            ' Each listed name is read with CallByName and bound as @name, so it must be a
            ' property here and a column of trasladosbodegas2_2000. Unset Lote, Cliente or centre
            ' fields reach the table as NULL, because Conectar.Ejecutar sends Nothing as DBNull,
            ' while unset numbers go in as 0 and Anulado as False.
            Conectar.Insertar("trasladosbodegas2_2000", Me, "Numero,Referencia,Descripcion,Cantidad,Valor,Descuento,Ensamblado,Anulado,Ccostos,CcostosDesde,Lote,Cliente")
        End Sub
    End Class
End Namespace
