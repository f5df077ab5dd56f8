Namespace CapaNegocio
    ''' <summary>
    ''' Contadores de los documentos (8 entradas especiales, 9 salidas especiales, 10 traslados).
    ''' </summary>
    Public Class Consecutivos
        'Avanza el contador del tipo de documento y devuelve el nuevo número
        Public Function GetConsecutivo(ByVal tipo As Integer) As String
            Conectar.Ejecutar("UPDATE TBLCONSECUTIVOS SET NUMERO = NUMERO + 1 WHERE TIPO = @tipo", "tipo", tipo)
            Return Conectar.Ejecutar("SELECT NUMERO FROM TBLCONSECUTIVOS WHERE TIPO = @tipo", "tipo", tipo).Rows(0)("NUMERO").ToString
        End Function
    End Class
End Namespace
