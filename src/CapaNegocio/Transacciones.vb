Namespace CapaNegocio
    ''' <summary>
    ''' Transacción de la petición en curso sobre una conexión propia.
    ''' </summary>
    Public Class Transacciones
        ''' <summary>
        ''' Owned connection: opened by Iniciar and closed by Confirmar or Cancelar.
        ''' </summary>
        Private cn As SqlConnection

        ''' <summary>
        ''' Conectar.Transaccion is per thread, so Iniciar, every statement and the closing call
        ''' must run on one thread; on any other thread Ejecutar uses its own connection outside the
        ''' transaction.
        ''' </summary>
        Public Sub Iniciar()
            cn = New SqlConnection(Conectar.Conexion)
            cn.Open()
            Conectar.Transaccion = cn.BeginTransaction()
        End Sub

        Public Sub Confirmar()
            Try
                Conectar.Transaccion.Commit()
            Finally
                ' Cleared even if Commit throws, so later statements on this thread open fresh
                ' connections.
                Conectar.Transaccion = Nothing
                cn.Close()
            End Try
        End Sub

        Public Sub Cancelar()
            Try
                Conectar.Transaccion.Rollback()
            Finally
                Conectar.Transaccion = Nothing
                cn.Close()
            End Try
        End Sub
    End Class
End Namespace
