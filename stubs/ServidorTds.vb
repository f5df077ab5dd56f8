' Stand-in for SQL Server (not SQL Server itself): a small TDS 7.4 server on 127.0.0.1:1433 for the
' service's System.Data.SqlClient. It runs the SQL it receives on a SQLite database through
' Microsoft.Data.Sqlite, one SQLite connection for each client connection. Sign-in is not checked.
' Use: GM62Stub <database file> <schema script, run when the file is new> [address:port]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module ServidorTds
    Sub Main(args As String())
        Dim cadena As String = "Data Source=" & args(0)
        Dim nueva As Boolean = Not File.Exists(args(0))
        Using cn As New SqliteConnection(cadena)
            cn.Open()
            Using cm As SqliteCommand = cn.CreateCommand()
                cm.CommandText = If(nueva, File.ReadAllText(args(1)), "") & ";PRAGMA journal_mode=WAL;"
                cm.ExecuteNonQuery()
            End Using
        End Using
        Dim oyente As New TcpListener(IPEndPoint.Parse(If(args.Length > 2, args(2), "127.0.0.1:1433")))
        oyente.Start()
        Console.WriteLine("GM62 stand-in listening on " & oyente.LocalEndpoint.ToString())
        Do
            Dim sesion As New Sesion(oyente.AcceptTcpClient(), cadena)
            Dim hilo As New Thread(AddressOf sesion.Atender)
            hilo.Start()
        Loop
    End Sub
End Module

' Una conexión de cliente: lee sus mensajes TDS y los responde
Class Sesion
    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private ReadOnly db As SqliteConnection
    Private tx As SqliteTransaction
    Private transacciones As Long
    Private tamano As Integer = 4096
    'SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Intercalacion As Byte() = {9, 4, &HD0, 0, &H34}

    Sub New(cliente As TcpClient, cadena As String)
        Me.cliente = cliente
        red = cliente.GetStream()
        db = New SqliteConnection(cadena)
        db.Open()
    End Sub

    Sub Atender()
        Try
            Do
                Dim tipo As Byte, estado As Byte
                Dim datos As Byte() = LeerMensaje(tipo, estado)
                'Una conexión del grupo que se reutiliza pide reiniciarse: deshace lo que quedó abierto
                If (estado And 8) <> 0 Then tx?.Dispose() : tx = Nothing
                Dim r As New BinaryReader(New MemoryStream(datos))
                Dim w As New BinaryWriter(New MemoryStream())
                Select Case tipo
                    Case &H12 'PRELOGIN: versión 15.0, sin cifrado, instancia correcta, sin MARS
                        w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 'LOGIN7
                        Login(datos, w)
                    Case 1 'SQL Batch
                        r.BaseStream.Position = r.ReadInt32()
                        Ejecutar(Encoding.Unicode.GetString(r.ReadBytes(datos.Length)), New List(Of SqliteParameter), w, False)
                    Case 3 'RPC
                        Rpc(r, w)
                    Case &HE 'Transaction Manager Request
                        Transaccion(r, w)
                End Select
                Enviar(CType(w.BaseStream, MemoryStream).ToArray())
            Loop
        Catch ex As IOException
        Finally
            tx?.Dispose()
            db.Dispose()
            cliente.Close()
        End Try
    End Sub

    'Junta los paquetes de un mensaje hasta el de fin de mensaje
    Private Function LeerMensaje(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim encabezado(7) As Byte
        estado = 0
        Do
            red.ReadExactly(encabezado)
            tipo = encabezado(0)
            estado = estado Or encabezado(1)
            Dim cuerpo((encabezado(2) * 256 + encabezado(3)) - 9) As Byte
            red.ReadExactly(cuerpo)
            mensaje.Write(cuerpo)
        Loop While (encabezado(1) And 1) = 0
        Return mensaje.ToArray()
    End Function

    'Parte la respuesta en paquetes del tamaño que pidió el cliente
    Private Sub Enviar(respuesta As Byte())
        Dim paquete As Byte = 1
        Dim inicio As Integer = 0
        Do
            Dim n As Integer = Math.Min(tamano - 8, respuesta.Length - inicio)
            Dim ultimo As Boolean = inicio + n = respuesta.Length
            red.Write(New Byte() {4, If(ultimo, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, paquete, 0})
            red.Write(respuesta, inicio, n)
            inicio += n
            paquete = CByte((paquete + 1) And 255)
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Sub Login(datos As Byte(), w As BinaryWriter)
        ' The requested database name is echoed back as the current one without being looked up,
        ' so any name is accepted, unlike SQL Server, which refuses a login to a database that
        ' does not exist.
        Dim base As String = Encoding.Unicode.GetString(datos, BitConverter.ToUInt16(datos, 68), 2 * BitConverter.ToUInt16(datos, 70))
        Dim pedido As Integer = BitConverter.ToInt32(datos, 8)
        Cambio(w, 1, Texto(base), Texto("master"))
        Cambio(w, 7, Bytes(Intercalacion), {0})
        Token(w, &HAD, Sub(b)
                           b.Write(New Byte() {1, &H74, 0, 0, 4})
                           b.Write(Texto("GM62 stand-in"))
                           b.Write(New Byte() {15, 0, 0, 0})
                       End Sub)
        If pedido > 0 Then tamano = pedido
        Cambio(w, 4, Texto(tamano.ToString()), Texto("4096"))
        Fin(w, &HFD, 0, 0, 0)
    End Sub

    'sp_executesql: la sentencia, la declaración de parámetros y los parámetros por nombre
    Private Sub Rpc(r As BinaryReader, w As BinaryWriter)
        r.BaseStream.Position = r.ReadInt32()
        ' The procedure number is skipped unchecked, so every RPC is run as sp_executesql with the
        ' statement first and its declaration second. SQL Server, by contrast, runs whichever
        ' procedure the request names.
        r.ReadBytes(6) '0xFFFF, número del procedimiento (10) y opciones
        Dim sql As String = Nothing
        Dim parametros As New List(Of SqliteParameter)
        Dim i As Integer = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim nombre As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            r.ReadByte()
            Dim valor As Object = LeerValor(r)
            If i = 0 Then sql = valor
            If i > 1 Then parametros.Add(New SqliteParameter(nombre, If(valor, DBNull.Value)))
            i += 1
        End While
        Ejecutar(sql, parametros, w, True)
    End Sub

    'Lee TYPE_INFO y el valor de un parámetro: NVARCHAR, DECIMALN y los de longitud variable (INTN, FLTN, BITN, DATETIMN)
    Private Function LeerValor(r As BinaryReader) As Object
        Dim tipo As Byte = r.ReadByte()
        Select Case tipo
            Case &HE7
                r.ReadBytes(7) 'longitud máxima e intercalación
                Dim n As UShort = r.ReadUInt16()
                Return If(n = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(n)))
            Case &H6A
                r.ReadBytes(2) 'longitud máxima y precisión
                Dim escala As Byte = r.ReadByte()
                Dim n As Byte = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim signo As Byte = r.ReadByte()
                Dim b As Byte() = r.ReadBytes(n - 1)
                Array.Resize(b, 16)
                Return CDbl(New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), signo = 0, escala))
        End Select
        r.ReadByte()
        Dim v As Byte() = r.ReadBytes(r.ReadByte())
        If v.Length = 0 Then Return Nothing
        Select Case tipo
            Case &H26 : Return If(v.Length = 8, BitConverter.ToInt64(v, 0), BitConverter.ToInt32(v, 0))
            Case &H6D : Return BitConverter.ToDouble(v, 0)
            Case &H68 : Return v(0) <> 0
            Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(BitConverter.ToUInt32(v, 4) / 0.3)
        End Select
        Throw New NotSupportedException("TDS type " & tipo)
    End Function

    'Comenzar, confirmar o deshacer la transacción de esta conexión
    Private Sub Transaccion(r As BinaryReader, w As BinaryWriter)
        r.BaseStream.Position = r.ReadInt32()
        Dim solicitud As UShort = r.ReadUInt16()
        If solicitud = 5 Then transacciones += 1
        Dim descriptor As Byte() = Bytes(BitConverter.GetBytes(transacciones))
        Select Case solicitud
            Case 5
                ' A SQLite deferred transaction takes the write lock at its first write and holds
                ' the whole database until commit or rollback, unlike SQL Server, which locks rows
                ' or pages.
                tx = db.BeginTransaction(deferred:=True)
                Cambio(w, 8, descriptor, {0})
            Case 7
                tx.Commit()
                tx = Nothing
                Cambio(w, 9, {0}, descriptor)
            Case 8
                tx?.Rollback()
                tx = Nothing
                Cambio(w, 10, {0}, descriptor)
        End Select
        Fin(w, &HFD, 0, 0, 0)
    End Sub

    'Ejecuta la sentencia en SQLite y escribe sus columnas, filas y cuenta, o el error
    Private Sub Ejecutar(sql As String, parametros As List(Of SqliteParameter), w As BinaryWriter, enRpc As Boolean)
        Dim inicio As Long = w.BaseStream.Position
        Dim hecho As Byte = If(enRpc, &HFF, &HFD)
        Dim fallo As Boolean = False
        Try
            Using cm As SqliteCommand = db.CreateCommand()
                cm.CommandText = sql
                cm.Transaction = tx
                cm.Parameters.AddRange(parametros)
                Using lector As SqliteDataReader = cm.ExecuteReader()
                    Dim filas As Long = lector.RecordsAffected
                    If lector.FieldCount > 0 Then
                        filas = 0
                        Dim tipos As String = Columnas(lector, w)
                        While lector.Read()
                            Fila(lector, tipos, w)
                            filas += 1
                        End While
                    End If
                    Fin(w, hecho, If(enRpc, &H11, &H10), If(lector.FieldCount > 0, &HC1, 0), filas)
                End Using
            End Using
        Catch ex As Exception
            w.BaseStream.SetLength(inicio)
            Token(w, &HAA, Sub(b)
                               ' Every failure is reported as error 50000, severity 16, with
                               ' SQLite's message text, unlike SQL Server, which sends the number
                               ' and severity of the actual error.
                               b.Write(50000)
                               b.Write(New Byte() {1, 16})
                               b.Write(CUShort(ex.Message.Length))
                               b.Write(Encoding.Unicode.GetBytes(ex.Message))
                               b.Write(New Byte() {0, 0, 0, 0, 0, 0})
                           End Sub)
            Fin(w, hecho, If(enRpc, 3, 2), 0, 0)
            fallo = True
        End Try
        If enRpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            Fin(w, &HFE, If(fallo, 2, 0), 0, 0)
        End If
    End Sub

    'COLMETADATA según el tipo declarado de cada columna; devuelve una letra por columna
    Private Function Columnas(lector As SqliteDataReader, w As BinaryWriter) As String
        Dim tipos As String = ""
        w.Write(CByte(&H81))
        w.Write(CUShort(lector.FieldCount))
        For i As Integer = 0 To lector.FieldCount - 1
            Dim declarado As String = lector.GetDataTypeName(i).ToUpperInvariant()
            ' Column types come from the SQLite declared type, and anything not matched here is
            ' sent as NVARCHAR text. SQL Server, by contrast, reports each column's own type, so a
            ' DECIMAL column arrives here as a string.
            Dim t As Char = If(declarado.StartsWith("INT"), "I"c, If(declarado = "FLOAT" OrElse declarado = "REAL", "F"c,
                            If(declarado.StartsWith("DATE"), "D"c, If(declarado = "BIT", "B"c, "S"c))))
            tipos &= t
            w.Write(0)
            w.Write(CUShort(1))
            Select Case t
                Case "I"c : w.Write(New Byte() {&H26, 4})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                Case Else
                    w.Write(New Byte() {&HE7, &H40, &H1F})
                    w.Write(Intercalacion)
            End Select
            w.Write(Texto(lector.GetName(i)))
        Next
        Return tipos
    End Function

    Private Sub Fila(lector As SqliteDataReader, tipos As String, w As BinaryWriter)
        w.Write(CByte(&HD1))
        For i As Integer = 0 To tipos.Length - 1
            Dim nulo As Boolean = lector.IsDBNull(i)
            Select Case tipos(i)
                Case "I"c : w.Write(CByte(If(nulo, 0, 4))) : If Not nulo Then w.Write(CInt(lector.GetInt64(i)))
                Case "F"c : w.Write(CByte(If(nulo, 0, 8))) : If Not nulo Then w.Write(lector.GetDouble(i))
                Case "B"c : w.Write(CByte(If(nulo, 0, 1))) : If Not nulo Then w.Write(lector.GetBoolean(i))
                Case "D"c
                    w.Write(CByte(If(nulo, 0, 8)))
                    If Not nulo Then
                        Dim f As Date = lector.GetDateTime(i)
                        w.Write((f.Date - New Date(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3)))
                    End If
                Case Else
                    If nulo Then
                        w.Write(UShort.MaxValue)
                    Else
                        Dim s As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(lector.GetValue(i), CultureInfo.InvariantCulture))
                        w.Write(CUShort(s.Length))
                        w.Write(s)
                    End If
            End Select
        Next
    End Sub

    'DONE, DONEPROC o DONEINPROC con su estado, comando y cuenta de filas
    Private Shared Sub Fin(w As BinaryWriter, token As Byte, estado As UShort, comando As UShort, filas As Long)
        w.Write(token)
        w.Write(estado)
        w.Write(comando)
        w.Write(filas)
    End Sub

    'ENVCHANGE con el valor nuevo y el anterior, cada uno con su longitud delante
    Private Shared Sub Cambio(w As BinaryWriter, tipo As Byte, nuevo As Byte(), anterior As Byte())
        Token(w, &HE3, Sub(b)
                           b.Write(tipo)
                           b.Write(nuevo)
                           b.Write(anterior)
                       End Sub)
    End Sub

    'Token con longitud de dos bytes delante del cuerpo
    Private Shared Sub Token(w As BinaryWriter, tipo As Byte, cuerpo As Action(Of BinaryWriter))
        Dim m As New MemoryStream
        cuerpo(New BinaryWriter(m))
        w.Write(tipo)
        w.Write(CUShort(m.Length))
        w.Write(m.ToArray())
    End Sub

    'B_VARCHAR: longitud en caracteres y el texto en UCS-2
    Private Shared Function Texto(s As String) As Byte()
        Return Bytes(Encoding.Unicode.GetBytes(s), s.Length)
    End Function

    'B_VARBYTE: longitud en bytes y los bytes
    Private Shared Function Bytes(b As Byte(), Optional n As Integer = -1) As Byte()
        Return New Byte() {CByte(If(n < 0, b.Length, n))}.Concat(b).ToArray()
    End Function
End Class
