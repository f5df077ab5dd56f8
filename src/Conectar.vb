''' <summary>
''' Conexión de la capa de negocio con la base de datos GM62.
''' </summary>
Public Class Conectar
    'Cadena de conexión que fija el servicio antes de usar la capa de negocio
    Public Shared Conexion As String
    'Transacción que abre Transacciones.Iniciar, una por hilo de petición
    <ThreadStatic()> Public Shared Transaccion As SqlTransaction

    'Ejecuta la sentencia con sus parámetros (nombre, valor, nombre, valor...) en la
    'transacción abierta, o en una conexión propia si no la hay, y devuelve las filas leídas
    Public Shared Function Ejecutar(ByVal sSql As String, ByVal ParamArray parametros() As Object) As DataTable
        Dim com As New SqlCommand(sSql)
        For i As Integer = 0 To parametros.Length - 1 Step 2
            com.Parameters.AddWithValue(parametros(i), If(parametros(i + 1), DBNull.Value))
        Next
        com.Transaction = Transaccion
        com.Connection = If(Transaccion Is Nothing, New SqlConnection(Conexion), Transaccion.Connection)
        Dim tabla As New DataTable
        Dim adapter As New SqlDataAdapter(com)
        adapter.Fill(tabla)
        If Transaccion Is Nothing Then com.Connection.Dispose()
        Return tabla
    End Function

    'Inserta en la tabla una fila con las propiedades del objeto que nombran los campos
    Public Shared Sub Insertar(ByVal tabla As String, ByVal objeto As Object, ByVal campos As String)
        Dim parametros As New List(Of Object)
        For Each campo As String In campos.Split(","c)
            parametros.Add(campo)
            parametros.Add(CallByName(objeto, campo, CallType.Get))
        Next
        Ejecutar("INSERT INTO " & tabla & " (" & campos & ") VALUES (@" & campos.Replace(",", ", @") & ")", parametros.ToArray())
    End Sub
End Class
