' Llamadas SOAP al servicio en marcha, como las hace un dispositivo, y acceso a la base SQLite del stand-in
Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.Data.Sqlite
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Servicio
    Private ReadOnly Cliente As New HttpClient With {.Timeout = TimeSpan.FromMinutes(2)}
    Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    'Llama el método web con sus parámetros (nombre, valor, ...) y devuelve su resultado
    Function Llamar(metodo As String, ParamArray parametros() As Object) As String
        Dim cuerpo As New XElement(Tempuri + metodo)
        For i As Integer = 0 To parametros.Length - 1 Step 2
            cuerpo.Add(New XElement(Tempuri + CStr(parametros(i)), parametros(i + 1)))
        Next
        Dim peticion As New HttpRequestMessage(HttpMethod.Post, "http://127.0.0.1:8080/GMADMINISTRATIVOWS.asmx") With {
            .Content = New StringContent(New XElement(Soap + "Envelope", New XElement(Soap + "Body", cuerpo)).ToString(), Encoding.UTF8, "text/xml")}
        peticion.Headers.Add("SOAPAction", """http://tempuri.org/" & metodo & """")
        Dim respuesta As String = Cliente.Send(peticion).Content.ReadAsStringAsync().Result
        Return XElement.Parse(respuesta).Descendants(Tempuri + (metodo & "Result")).Single().Value
    End Function

    'Ejecuta SQL en la base del stand-in con los valores como @0, @1... y devuelve el primer valor
    Function Sql(texto As String, ParamArray valores() As Object) As Object
        Using cn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("GM62_DB"))
            cn.Open()
            Using cm As SqliteCommand = cn.CreateCommand()
                cm.CommandText = texto
                For i As Integer = 0 To valores.Length - 1
                    cm.Parameters.AddWithValue("@" & i, valores(i))
                Next
                Return cm.ExecuteScalar()
            End Using
        End Using
    End Function

    Sub Producto(referencia As String)
        Sql("INSERT INTO TBLPRODUCTOSN (REFERENCIA, NOMBRE, CCOSTOS) VALUES (@0, @1, '01')", referencia, "Producto " & referencia)
    End Sub

    Function Movimiento(bodega As String, referencia As String, campo As String) As Object
        Return Sql("SELECT " & campo & " FROM TBLMOVIMIENTOS WHERE BODEGA = @0 AND REFERENCIA = @1", bodega, referencia)
    End Function

    Function Contador(tipo As Integer) As Integer
        Return CInt(Sql("SELECT NUMERO FROM TBLCONSECUTIVOS WHERE TIPO = @0", tipo))
    End Function

    'Un elemento de un documento XML; sin cantidad cuando es Nothing
    Function Item(referencia As String, cantidad As String, Optional bodegas As String = "<bodega>7</bodega>") As String
        Return "<i><mes>201601</mes>" & bodegas & "<referencia>" & referencia & "</referencia>" &
               If(cantidad Is Nothing, "", "<cantidad>" & cantidad & "</cantidad>") & "</i>"
    End Function
End Module
