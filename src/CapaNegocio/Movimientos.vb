Namespace CapaNegocio
    ''' <summary>
    ''' Saldos de un producto por bodega, mes y centro de costos (TBLMOVIMIENTOS).
    ''' </summary>
    Public Class Movimientos
        ''' <summary>
        ''' Shared by ValidarExistencia and Insertar, so a balance column added here is read and
        ''' inserted by both, but Modificar names its columns itself and would not follow.
        ''' </summary>
        Private Const Campos As String = "SaldoInicial,EntradasEspeciales,Compras,SalidasEspeciales,Ventas"
        Public Property Bodega As String
        Public Property Mes As String
        Public Property Ccostos As String
        Public Property Referencia As String
        Public Property SaldoInicial As Double
        Public Property EntradasEspeciales As Double
        Public Property Compras As Double
        Public Property SalidasEspeciales As Double
        Public Property Ventas As Double
        ''' <summary>
        ''' Written only by Insertar; ValidarExistencia does not load it and Modificar leaves it
        ''' unchanged.
        ''' </summary>
        Public Property FechaUltimaCompra As Date

        'Carga los saldos de la fila; si no existe los deja en 0 y devuelve False
        Public Function ValidarExistencia(ByVal Bodega As String, ByVal Mes As String, ByVal Ccostos As String, ByVal Referencia As String) As Boolean
            Dim tabla As DataTable = Conectar.Ejecutar("SELECT " & Campos & " FROM TBLMOVIMIENTOS WHERE BODEGA = @Bodega AND MES = @Mes AND CCOSTOS = @Ccostos AND REFERENCIA = @Referencia",
                                                       "Bodega", Bodega, "Mes", Mes, "Ccostos", Ccostos, "Referencia", Referencia)
            For Each campo As String In Campos.Split(","c)
                ' CallByName with CallType.Let sets each balance property by its name. When no row
                ' exists for, say, 007/201601/01/Q1, all five become 0 and the function returns
                ' False. The key arguments are not copied into the properties.
                CallByName(Me, campo, CallType.Let, If(tabla.Rows.Count = 0, 0, tabla.Rows(0)(campo)))
            Next
            Return tabla.Rows.Count > 0
        End Function

        ''' <summary>
        ''' The key comes from the arguments, which hide the same-named properties, and only the
        ''' five balances come from the properties, so ValidarExistencia then Modificar with one key
        ''' rewrites the loaded row.
        ''' </summary>
        Public Sub Modificar(ByVal Bodega As String, ByVal Mes As String, ByVal Ccostos As String, ByVal Referencia As String)
            Conectar.Ejecutar("UPDATE TBLMOVIMIENTOS SET SALDOINICIAL = @SaldoInicial, ENTRADASESPECIALES = @EntradasEspeciales, COMPRAS = @Compras, SALIDASESPECIALES = @SalidasEspeciales, VENTAS = @Ventas WHERE BODEGA = @Bodega AND MES = @Mes AND CCOSTOS = @Ccostos AND REFERENCIA = @Referencia",
                              "SaldoInicial", SaldoInicial, "EntradasEspeciales", EntradasEspeciales, "Compras", Compras, "SalidasEspeciales", SalidasEspeciales, "Ventas", Ventas,
                              "Bodega", Bodega, "Mes", Mes, "Ccostos", Ccostos, "Referencia", Referencia)
        End Sub

        Public Sub Insertar()
            ' Unlike Modificar, this takes the key from the Bodega, Mes, Ccostos and Referencia
            ' properties, which must be set first because ValidarExistencia leaves them untouched.
            Conectar.Insertar("TBLMOVIMIENTOS", Me, "Bodega,Mes,Ccostos,Referencia," & Campos & ",FechaUltimaCompra")
        End Sub
    End Class
End Namespace
