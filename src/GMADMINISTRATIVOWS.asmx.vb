Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
''' <summary>
''' ASMX web service over the database named by the "GM62" connection string. The Cargar methods
''' return whole tables or filtered rows as XML strings. The Recibir methods record stock movements
''' through the CapaNegocio objects, or through direct UPDATE statements, and report the outcome as
''' an integer code.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class GMADMINISTRATIVOWS
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns a fixed string without touching the database, so a client can check that the service
    ''' answers before calling the data methods.
    ''' </summary>
    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function
    ''' <summary>
    ''' Returns every product row as the XML text of a DataSet. Each row becomes one element named
    ''' after the table name given to Fill, and each column becomes a child element.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarProductos() As String
        ' Every web method reads this same connection string entry, so changing it in
        ' configuration moves the whole service to another database.
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT     REFERENCIA, NOMBRE, TIPO, SUBGRUPO, UNIDADMEDIDA, REFERENCIAPROVEEDOR, STOCKMAXIMO, STOCKMINIMO, PRECIOBASE, PRECIOVENTA1, PRECIOVENTA2, PRECIOVENTA3, UBICACION, NUEVOPBV, FECHAPBV, GRUPO, DEPARTAMENTO, CCOSTOS, REFERENCIABASE, EQUIVALENCIABASE, NORMAIFI, CODIGOBARRAS, BODEGA, ENSAMBLADO, TIPOCOSTEO FROM         TBLPRODUCTOSN"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        ' Allows 120 seconds for the full-table read, instead of the SqlCommand default of 30
        ' seconds.
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        ' The second argument names the DataTable, and that name becomes the element name of each
        ' row in the XML the caller receives.
        adapter.Fill(ds, "TBLPRODUCTOSN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            ' GetXml wraps the rows in the DataSet's name, "NewDataSet" by default, and leaves out
            ' any column whose value is null. Callers must treat a missing child element as a null
            ' column.
            documentoXml.LoadXml(ds.GetXml())
            ' The document is written back to text through an XmlTextWriter on a StringWriter, and
            ' that text is returned as the SOAP string result.
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Returns the customer table as DataSet XML, built the same way as CargarProductos, with row
    ''' elements named TBLCLIENTESN.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarClientes() As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT     NIT, ZONA, RAZONSOCIAL, SEXO, CONTACTO, DIRECCION, CIUDAD, TELEFONOS, FAX, EMAIL, PLAZOCREDITO, CUPOASIGNADO, PRECIOVENTA, DESCUENTO, ACTIVO, VENDEDOR, GRANCONTRIBUYENTE, RETENEDORFUENTE, RETENEDORICA, CUENTACONTABLE, REGIMENCOMUN, REGIMENSIMPLIFICADO, DIRECCIONENTREGA, CLASIFICACION, OBSERVACIONES, PAIS, TIPOCLIENTE, LOCALIZACION, PERSONA, SECTOR, FECHANACIMIENTO, CODIGOCIUDAD, CATEGORIA, CIUDADENTREGA, TIPODOCUMENTO, APELLIDO1, APELLIDO2, NOMBRE1, NOMBRE2, DV, SIMPLIFICADO, AUTORETENEDOR, DEPARTAMENTO, CODMEDIOSMAGNETICOS, NOMBRECIUDAD FROM         TBLCLIENTESN"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Records goods arriving against a purchase-order line identified by Numero and Referencia. It
    ''' returns 0 when the line was already complete or no row matched, 1 when the quantities were
    ''' increased, and 5 when any step inside the Try throws.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirProducto(ByVal Numero As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String) As Integer
        ' Adds the arrived amount to both cantidad2 and cantidad3. For example, a line holding 4
        ' and 4 that receives 3 ends with 7 and 7.
        Dim sSql As String = "Update pedidosp2_2000 SET cantidad2= cantidad2 + @cantidadllega, cantidad3 = cantidad3 + @cantidadllega WHERE numero=@numero AND referencia=@referencia"
        Dim Trans As New CapaNegocio.Transacciones
        ' The shared Conectar.Conexion is assigned before Trans.Iniciar and before any CapaNegocio
        ' object is used in this call.
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        Try
            Dim dll As New CapaNegocio.DetallesOrdenesCompras
            dll.CargarDetalleLinea(Numero, Referencia)
            ' A line whose Cantidad equals Cantidad3 is treated as fully received. It is marked
            ' Anulado through the business object, the transaction is confirmed, and the UPDATE
            ' below is never run.
            If dll.Cantidad = dll.Cantidad3 Then
                dll.Anulado = 1
                dll.Modificar(dll.Id)
                Trans.Confirmar()
                Return 0
            End If
            ' The UPDATE runs on its own SqlConnection built from the configuration string, not
            ' through the CapaNegocio objects. The Using block disposes that connection on every
            ' return path.
            Using cn As New Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("GM62").ConnectionString)
                Dim cm As New Data.SqlClient.SqlCommand(sSql, cn)
                cm.Parameters.AddWithValue("numero", Numero)
                cm.Parameters.AddWithValue("referencia", Referencia)
                cm.Parameters.AddWithValue("cantidadllega", Cantidad)
                cn.Open()
                Dim afectadas As Integer = cm.ExecuteNonQuery()
                ' ExecuteNonQuery returns zero when no pedidosp2_2000 row has this numero and
                ' referencia. Both outcomes still confirm the transaction; only the return code
                ' differs.
                If afectadas > 0 Then
                    cn.Close()
                    Trans.Confirmar()
                    Return 1
                Else
                    cn.Close()
                    Trans.Confirmar()
                    Return 0
                End If
            End Using
        Catch ex As Exception
            ' Any exception from loading the line, Modificar or the UPDATE rolls back through
            ' Cancelar, and the caller sees 5 instead of a SOAP fault.
            Trans.Cancelar()
            Return 5
        End Try
    End Function
    ''' <summary>
    ''' Records quantity delivered against a customer-order line. It has no transaction and no Try,
    ''' so database errors reach the caller as SOAP faults. Both the already-complete case and a
    ''' successful update return 1; 0 means no row matched.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirProductoPedido(ByVal Numero As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String) As Integer
        ' Besides adding the quantity to cantidad2 and cantidad3, the UPDATE sets anulado back to
        ' 0 on the matched line.
        Dim sSql As String = "Update pedidosc2_2000 SET cantidad2= cantidad2 + @cantidad , cantidad3 = cantidad3 + @cantidad, anulado=0  WHERE numero=@numero AND referencia=@referencia"
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim dll As New CapaNegocio.DetallesPedidosClientes
        ' Conectar.Conexion must already be set when CargarDetalleLinea runs, which is why it is
        ' assigned just above.
        dll.CargarDetalleLinea(Numero, Referencia)
        ' When Cantidad equals Cantidad3, the method returns 1 at once without touching the row,
        ' so callers cannot tell this case from an applied update.
        If dll.Cantidad = dll.Cantidad3 Then
            Return 1
        End If
        Using cn As New Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("GM62").ConnectionString)
            Dim cm As New Data.SqlClient.SqlCommand(sSql, cn)
            cm.Parameters.AddWithValue("cantidad", Cantidad)
            cm.Parameters.AddWithValue("numero", Numero)
            cm.Parameters.AddWithValue("referencia", Referencia)
            ' A CommandTimeout of 0 makes the command wait with no time limit.
            cm.CommandTimeout = 0
            cn.Open()
            Dim afectadas As Integer = cm.ExecuteNonQuery()
            If afectadas > 0 Then
                cn.Close()
                Return 1
            Else
                cn.Close()
                Return 0
            End If
        End Using
    End Function

    ''' <summary>
    ''' Creates one outgoing special document for a single reference, with a header, one detail and
    ''' a movement update, inside one CapaNegocio transaction. It returns 1 on success and 5 after
    ''' Cancelar when any step throws.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirSalida(ByVal Bodega As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String) As Integer
        'Creamos una tranacción , la cual la iniciamos
        'antes de iniciar el proceso de insercion
        Dim Trans As New CapaNegocio.Transacciones
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        'Dentro de un try/Catch
        Try
            'Definimos los objeto de la capa de negocio para la inserción
            Dim encabezado As New CapaNegocio.SalidasEspeciales
            Dim detalles As New CapaNegocio.DetallesSalidasEspeciales
            Dim movimiento As New CapaNegocio.Movimientos
            Dim consecutivo As New CapaNegocio.Consecutivos
            'Obtenemos un nuevo consecutivo
            Dim Numero As String = consecutivo.GetConsecutivo(9)
            ' Bodega goes into the header exactly as received. Unlike RecibirEntrada and the XML
            ' methods, it gets no "00" prefix here, so callers must send the full warehouse code.
            With encabezado
                .Numero = Numero
                .Mes = Mes
                .Anulado = False
                .Fecha = Date.Now
                .PlanProd = "0"
                .PuestoTrabajo = ""
                .CodigoProd = "-"
                .CuentaDebito = ""
                .CuentaCredito = ""
                .Documento = "SAL"
                .Valor = 0
                .Bodega = Bodega
                .Espera = 0
                .Anulado = False
                .FechaCreacion = Date.Now
                .ClaveUsuario = "Belmezo"
                .Observaciones = "Entrada generada por Belmezo"
                .Cliente = "----"
                .Vendedor = "----"
                .NumeroDocumentoEspera = ""
                .Zona = ""
                .InsertarEncabezado()
            End With
            Dim producto As CapaNegocio.Productos
            ' The product is loaded by reference to copy its Nombre into the detail and its
            ' Ccostos into both the detail and the movement key below.
            With detalles
                .Numero = Numero
                .Referencia = Referencia
                producto = New CapaNegocio.Productos
                producto.CargarProducto(Referencia)
                .Descripcion = producto.Nombre
                .Cantidad = Cantidad
                .Valor = 0
                .Descuento = 0
                .TarifaIva = 0
                .Ensamblado = 0
                .Anulado = 0
                .Observacion = ""
                .Factura = ""
                .Ccostos = producto.Ccostos
                .Serie = ""
                .InsertarDetalle()

            End With
            ' Movement rows are keyed by warehouse, month, cost centre and reference. If one
            ' exists, its SalidasEspeciales total grows by Cantidad; for example, 10 plus 4 gives
            ' 14. Otherwise a new row starts with Cantidad as its only outgoing quantity. The add
            ' relies on ValidarExistencia leaving the current totals in the object.
            If movimiento.ValidarExistencia(Bodega, Mes, producto.Ccostos, Referencia) Then
                movimiento.SalidasEspeciales = (movimiento.SalidasEspeciales + Cantidad)
                movimiento.Modificar(Bodega, Mes, producto.Ccostos, Referencia)
            Else
                movimiento.Bodega = Bodega
                movimiento.Mes = Mes
                movimiento.Ccostos = producto.Ccostos
                movimiento.Referencia = Referencia
                movimiento.SalidasEspeciales = Cantidad
                movimiento.FechaUltimaCompra = Date.Now
                movimiento.Insertar()
            End If

            'Confirmamos la transacción
            Trans.Confirmar()
            Return 1
        Catch ex As Exception
            'cancelamos la transacción
            Trans.Cancelar()
            Return 5
        End Try
    End Function
    ''' <summary>
    ''' Reconciles a physical count against the system balance for one reference. When the count
    ''' equals the balance, nothing is written. A lower count produces an adjusting outgoing
    ''' document for the difference, and a higher count produces an adjusting incoming document. All
    ''' three paths return 1; failures return 5 after Cancelar.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirEntrada(ByVal Bodega As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String) As Integer
        ' Prefixes the warehouse code received from the caller; for example, "1" becomes "001"
        ' before any lookup or insert.
        Bodega = "00" & Bodega
        Dim Diferencia As Decimal
        Dim movimiento As New CapaNegocio.Movimientos
        Dim Trans As New CapaNegocio.Transacciones
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        Try
            Dim producto As New CapaNegocio.Productos
            producto.CargarProducto(Referencia)
            ' The Boolean result is ignored. The code only needs the totals loaded into
            ' movimiento, and if no row exists they are whatever the object holds after the call.
            movimiento.ValidarExistencia(Bodega, Mes, producto.Ccostos, Referencia)
            ' The system balance is the opening balance plus special entries plus purchases, minus
            ' special exits and sales. For example, (10 + 5 + 3) - (4 + 2) = 12.
            Dim ExistenciaSistema As Decimal = (movimiento.SaldoInicial + movimiento.EntradasEspeciales + movimiento.Compras) - (movimiento.SalidasEspeciales + movimiento.Ventas)
            ' Cantidad is a Double, so the Decimal balance is compared as a Double. Tiny
            ' fractional differences therefore fall into one of the adjustment branches rather
            ' than this one.
            If ExistenciaSistema = Cantidad Then
                Trans.Confirmar()
                Return 1
            ElseIf ExistenciaSistema > Cantidad Then
                Diferencia = ExistenciaSistema - Cantidad
                Dim salidaEspecial As New CapaNegocio.SalidasEspeciales
                Dim DetallesSal As New CapaNegocio.DetallesSalidasEspeciales
                Dim movimientoSalida As New CapaNegocio.Movimientos
                Dim consecutivo As New CapaNegocio.Consecutivos
                ' This sequence argument matches the one RecibirSalida and RecibirSalidaEspecial
                ' use for their outgoing documents.
                Dim Numero As String = consecutivo.GetConsecutivo(9)
                With salidaEspecial
                    .Numero = Numero
                    .Mes = Mes
                    .Anulado = False
                    .Fecha = Date.Now
                    .PlanProd = 0
                    .CodigoProd = 0
                    .CuentaDebito = ""
                    .CuentaCredito = ""
                    .PuestoTrabajo = "-"
                    .Cliente = "-"
                    .Vendedor = "-"
                    .CodigoProd = "-"
                    .Valor = 0
                    .Bodega = Bodega
                    .Espera = 0
                    .Anulado = False
                    .FechaCreacion = Date.Now
                    .ClaveUsuario = "Belmezo"
                    .Observaciones = "Ajuste Salida generado por Belmezo"
                    .Documento = "SAL"
                    .NumeroDocumentoEspera = ""
                    .Zona = "-"
                    .InsertarEncabezado()
                End With
                With DetallesSal
                    .Numero = Numero
                    .Referencia = Referencia
                    ' The product was already loaded above; reloading it just refreshes the same
                    ' Nombre and Ccostos for the detail.
                    producto.CargarProducto(Referencia)
                    .Descripcion = producto.Nombre
                    .Cantidad = Diferencia
                    .Valor = 0
                    .Descuento = 0
                    .TarifaIva = 0
                    .Ensamblado = 0
                    .Anulado = 0
                    .Observacion = ""
                    .Factura = ""
                    .Ccostos = producto.Ccostos
                    .Serie = ""
                    .InsertarDetalle()
                End With
                ' A fresh Movimientos object is loaded here rather than reusing movimiento. The
                ' Diferencia is then added to the row's SalidasEspeciales, or a row is inserted
                ' with Diferencia as its only outgoing quantity.
                If movimientoSalida.ValidarExistencia(Bodega, Mes, producto.Ccostos, Referencia) Then
                    movimientoSalida.SalidasEspeciales = movimientoSalida.SalidasEspeciales + Diferencia
                    movimientoSalida.Modificar(Bodega, Mes, producto.Ccostos, Referencia)
                Else
                    movimientoSalida.Bodega = Bodega
                    movimientoSalida.Mes = Mes
                    movimientoSalida.Ccostos = producto.Ccostos
                    movimientoSalida.Referencia = Referencia
                    movimientoSalida.SalidasEspeciales = Diferencia
                    movimientoSalida.FechaUltimaCompra = Date.Now
                    movimientoSalida.Insertar()
                End If
                Trans.Confirmar()
                Return 1
            Else
                ' The count is above the system balance. With a balance of 12 and a count of 15,
                ' Diferencia is 3, which is posted as an incoming adjustment.
                Diferencia = Cantidad - ExistenciaSistema
                Dim entradaEspecial As New CapaNegocio.EntradasEspeciales
                Dim DetallesEnt As New CapaNegocio.DetallesEntradasEspeciales
                Dim movimientoEntr As New CapaNegocio.Movimientos
                Dim consecutivo As New CapaNegocio.Consecutivos
                ' Incoming documents use this sequence argument, the same one
                ' RecibirEntradaEspecial uses.
                Dim Numero As String = consecutivo.GetConsecutivo(8)
                With entradaEspecial
                    .Numero = Numero
                    .Mes = Mes
                    .Anulado = False
                    .Fecha = Date.Now
                    .PlanProd = 0
                    .CodigoProd = ""
                    .CuentaDebito = ""
                    .CuentaCredito = ""
                    .Valor = 0
                    .Bodega = Bodega
                    .Espera = 0
                    .Anulado = False
                    .FechaCreacion = Date.Now
                    .ClaveUsuario = "Belmezo"
                    .Observaciones = "Ajuste Entrada generado por Belmezo"
                    .Documento = "ENE"
                    .NumeroDocumentoEspera = ""
                    .Zona = ""
                    .InsertarEncabezado()
                End With
                With DetallesEnt
                    .Numero = Numero
                    .Referencia = Referencia
                    producto.CargarProducto(Referencia)
                    .Descripcion = producto.Nombre
                    .Cantidad = Diferencia
                    .Valor = 0
                    .Descuento = 0
                    .TarifaIva = 0
                    .Ensamblado = 0
                    .Anulado = 0
                    .Observacion = ""
                    .Factura = ""
                    .Ccostos = producto.Ccostos
                    .Serie = ""
                    ' Rollo is set only on incoming details; the outgoing detail classes are never
                    ' given it in this service.
                    .Rollo = 0
                    .InsertarDetalle()
                End With
                ' The Diferencia is added to EntradasEspeciales on the existing movement row, or
                ' becomes the starting EntradasEspeciales of a new row.
                If movimientoEntr.ValidarExistencia(Bodega, Mes, producto.Ccostos, Referencia) Then
                    movimientoEntr.EntradasEspeciales = movimientoEntr.EntradasEspeciales + Diferencia
                    movimientoEntr.Modificar(Bodega, Mes, producto.Ccostos, Referencia)
                Else
                    movimientoEntr.Bodega = Bodega
                    movimientoEntr.Mes = Mes
                    movimientoEntr.Ccostos = producto.Ccostos
                    movimientoEntr.Referencia = Referencia
                    movimientoEntr.EntradasEspeciales = Diferencia
                    movimientoEntr.FechaUltimaCompra = Date.Now
                    movimientoEntr.Insertar()
                End If
                Trans.Confirmar()
                Return 1
            End If
        Catch ex As Exception
            ' Any exception in any branch, including product loading or consecutive allocation,
            ' rolls the whole adjustment back and returns 5.
            Trans.Cancelar()
            Return 5
        End Try

    End Function
    ''' <summary>
    ''' Takes an XML document whose root holds one child per transferred item. Each child carries
    ''' mes, bodegaSalida, bodegaEntrada, referencia and cantidad. One transfer header is written,
    ''' then each item's detail, an incoming movement at the destination and an outgoing movement at
    ''' the source, all in one transaction. It returns 1 on success and 0 on failure.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirTrasladoBodega(ByVal Documento As String) As Integer
        Dim DocumentoXML As New System.Xml.XmlDocument()
        ' With no resolver, LoadXml does not fetch external resources such as DTDs or entities
        ' referenced by the incoming text. Malformed XML throws here, before the Try, so it
        ' reaches the caller as a SOAP fault.
        DocumentoXML.XmlResolver = Nothing
        DocumentoXML.LoadXml(Documento)
        Dim mes As String
        Dim nodoDato As XmlNode
        Dim BodegaSalida As String
        Dim BodegaEntrada As String
        ' This first pass only fills the header values, and each child overwrites them, so the
        ' last child's month and warehouses are used. With no children they stay unassigned and
        ' the header is written without them. A child lacking one of these elements throws outside
        ' the Try.
        For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
            mes = nodoDato.SelectSingleNode("mes").InnerText
            BodegaSalida = "00" & nodoDato.SelectSingleNode("bodegaSalida").InnerText
            BodegaEntrada = "00" & nodoDato.SelectSingleNode("bodegaEntrada").InnerText
        Next
        Dim Referencia As String
        Dim Cantidad As Double
        Dim Trans As New CapaNegocio.Transacciones
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        Try
            Dim traslado As New CapaNegocio.TrasladosBodegas
            Dim DetallesTraslado As New CapaNegocio.DetallesTrasladosBodegas
            Dim movimientoSalida As New CapaNegocio.Movimientos
            Dim consecutivo As New CapaNegocio.Consecutivos
            ' Transfers use their own sequence argument, distinct from the ones used for special
            ' exits and entries.
            Dim Numero As String = consecutivo.GetConsecutivo(10)
            With traslado
                .Numero = Numero
                .Mes = mes
                .Anulado = False
                .Fecha = Date.Now
                .Bodega = BodegaSalida
                .BodegaHacia = BodegaEntrada
                .Espera = 0
                .Anulado = False
                .FechaCreacion = Date.Now
                .ClaveUsuario = "@belmezo"
                .Observaciones = "Traslado Bodega Generado por Belmezo"
                .Valor = 0
                .Nit = "-"
                .NumeroDocumentoEspera = ""
                .Zona = ""
                .Documento = "TRL"
                .InsertarEncabezado()
            End With
            ' The second pass is inside the Try, so a child missing referencia, cantidad or mes
            ' throws and rolls back the header and any details already written.
            For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
                Referencia = nodoDato.SelectSingleNode("referencia").InnerText
                ' Val reads a leading number and always uses a period as the decimal separator.
                ' "12.5" gives 12.5, "3,5" gives 3 and "abc" gives 0, and a 0 is still inserted.
                Cantidad = Val(nodoDato.SelectSingleNode("cantidad").InnerText)
                ' The month is reread per child, so movements use each item's own month while the
                ' header keeps the last child's month.
                mes = nodoDato.SelectSingleNode("mes").InnerText
                Dim producto As CapaNegocio.Productos
                ' A single DetallesTraslado instance is refilled and inserted once per child. Each
                ' field set here is overwritten on every pass.
                With DetallesTraslado
                    .Numero = Numero
                    .Referencia = Referencia
                    producto = New CapaNegocio.Productos
                    producto.CargarProducto(Referencia)
                    .Descripcion = producto.Nombre
                    .Cantidad = Cantidad
                    .Valor = 0
                    .Descuento = 0
                    .Ensamblado = 0
                    .Anulado = 0
                    .Ccostos = producto.Ccostos
                    .CcostosDesde = producto.Ccostos
                    .Lote = ""
                    .Cliente = ""
                    .InsertarDetalle()
                End With
                ' The destination warehouse receives the quantity as EntradasEspeciales, on an
                ' existing row or a new one.
                If movimientoSalida.ValidarExistencia(BodegaEntrada, mes, producto.Ccostos, Referencia) Then
                    movimientoSalida.EntradasEspeciales = movimientoSalida.EntradasEspeciales + Cantidad
                    movimientoSalida.Modificar(BodegaEntrada, mes, producto.Ccostos, Referencia)
                Else
                    movimientoSalida.Bodega = BodegaEntrada
                    movimientoSalida.Mes = mes
                    movimientoSalida.Ccostos = producto.Ccostos
                    movimientoSalida.Referencia = Referencia
                    movimientoSalida.EntradasEspeciales = Cantidad
                    movimientoSalida.FechaUltimaCompra = Date.Now
                    movimientoSalida.Insertar()
                End If

                ' The same Movimientos object is reloaded for the source warehouse, where the
                ' quantity is added to SalidasEspeciales. For example, moving 5 units adds 5 to
                ' the destination's entries and 5 to the source's exits.
                If movimientoSalida.ValidarExistencia(BodegaSalida, mes, producto.Ccostos, Referencia) Then
                    movimientoSalida.SalidasEspeciales = movimientoSalida.SalidasEspeciales + Cantidad
                    movimientoSalida.Modificar(BodegaSalida, mes, producto.Ccostos, Referencia)
                Else
                    movimientoSalida.Bodega = BodegaSalida
                    movimientoSalida.Mes = mes
                    movimientoSalida.Ccostos = producto.Ccostos
                    movimientoSalida.Referencia = Referencia
                    movimientoSalida.SalidasEspeciales = Cantidad
                    movimientoSalida.FechaUltimaCompra = Date.Now
                    movimientoSalida.Insertar()
                End If
            Next
            Trans.Confirmar()
            Return 1
        Catch ex As Exception
            Trans.Cancelar()
            ' This method reports failure as 0, whereas the other Recibir methods that catch
            ' errors return 5.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds one outgoing special document from an XML list of items. Each child carries bodega,
    ''' referencia, cantidad and mes. It writes one header, then one detail and one movement update
    ''' per child, inside a single transaction. It returns 1 on success and 5 after Cancelar.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirSalidaEspecial(ByVal Documento As String) As Integer
        Dim DocumentoXML As New System.Xml.XmlDocument()
        DocumentoXML.XmlResolver = Nothing
        DocumentoXML.LoadXml(Documento)
        Dim mes As String
        Dim nodoDato As XmlNode
        Dim Bodega As String
        ' The header's warehouse and month come from the last child, because each pass overwrites
        ' them. The loop runs before the Try, so a child missing bodega or mes fails as a SOAP
        ' fault with nothing written.
        For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
            mes = nodoDato.SelectSingleNode("mes").InnerText
            Bodega = "00" & nodoDato.SelectSingleNode("bodega").InnerText
        Next
        Dim Referencia As String
        Dim Cantidad As Double
        Dim Trans As New CapaNegocio.Transacciones
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        Try
            Dim salidaEspecial As New CapaNegocio.SalidasEspeciales
            Dim DetallesSal As New CapaNegocio.DetallesSalidasEspeciales
            Dim movimientoSalida As New CapaNegocio.Movimientos
            Dim consecutivo As New CapaNegocio.Consecutivos
            Dim Numero As String = consecutivo.GetConsecutivo(9)
            With salidaEspecial
                .Numero = Numero
                .Mes = mes
                .Anulado = False
                .Fecha = Date.Now
                .PlanProd = "0"
                .CodigoProd = "0"
                .CuentaDebito = ""
                .CuentaCredito = ""
                .PuestoTrabajo = "-"
                .Cliente = "----"
                .Vendedor = "-"
                .Valor = 0
                .Bodega = Bodega
                .Espera = 0
                .FechaCreacion = Date.Now
                .ClaveUsuario = "Belmezo"
                .Observaciones = "Salida generada por Belmezo"
                .Cliente = "----"
                .Vendedor = "----"
                .NumeroDocumentoEspera = ""
                .Zona = "-"
                .Documento = "SAL"
                .InsertarEncabezado()
            End With
            For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
                ' Each child's own warehouse, with the "00" prefix, keys its movement row. Items
                ' may therefore post against warehouses other than the one on the header.
                Bodega = "00" & nodoDato.SelectSingleNode("bodega").InnerText
                Referencia = nodoDato.SelectSingleNode("referencia").InnerText
                Cantidad = Val(nodoDato.SelectSingleNode("cantidad").InnerText)
                mes = nodoDato.SelectSingleNode("mes").InnerText
                Dim producto As CapaNegocio.Productos
                With DetallesSal
                    .Numero = Numero
                    .Referencia = Referencia
                    producto = New CapaNegocio.Productos
                    producto.CargarProducto(Referencia)
                    .Descripcion = producto.Nombre
                    .Cantidad = Cantidad
                    .Valor = 0
                    .Descuento = 0
                    .TarifaIva = 0
                    .Ensamblado = 0
                    .Anulado = 0
                    .Observacion = ""
                    .Factura = ""
                    .Ccostos = producto.Ccostos
                    .Serie = ""
                    .InsertarDetalle()
                End With
                ' Adds the item's quantity to SalidasEspeciales on the existing movement row, or
                ' inserts a row with it. The shared movimientoSalida object is reloaded by
                ' ValidarExistencia for each child.
                If movimientoSalida.ValidarExistencia(Bodega, mes, producto.Ccostos, Referencia) Then
                    movimientoSalida.SalidasEspeciales = movimientoSalida.SalidasEspeciales + Cantidad
                    movimientoSalida.Modificar(Bodega, mes, producto.Ccostos, Referencia)
                Else
                    movimientoSalida.Bodega = Bodega
                    movimientoSalida.Mes = mes
                    movimientoSalida.Ccostos = producto.Ccostos
                    movimientoSalida.Referencia = Referencia
                    movimientoSalida.SalidasEspeciales = Cantidad
                    movimientoSalida.FechaUltimaCompra = Date.Now
                    movimientoSalida.Insertar()
                End If
            Next
            Trans.Confirmar()
            Return 1
        Catch ex As Exception
            Trans.Cancelar()
            ' Any failure in the header, in a detail or in a movement cancels everything written
            ' in this call.
            Return 5
        End Try
    End Function
    ''' <summary>
    ''' Mirror of RecibirEntradaEspecial's outgoing counterpart: it builds one incoming special
    ''' document from the XML item list. The header takes the last child's warehouse and month, and
    ''' each child's quantity is added to EntradasEspeciales for its own warehouse. It returns 1 on
    ''' success and 5 after Cancelar.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirEntradaEspecial(ByVal Documento As String) As Integer
        Dim DocumentoXML As New System.Xml.XmlDocument()
        DocumentoXML.XmlResolver = Nothing
        DocumentoXML.LoadXml(Documento)
        Dim mes As String
        Dim nodoDato As XmlNode
        Dim Bodega As String
        For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
            mes = nodoDato.SelectSingleNode("mes").InnerText
            Bodega = "00" & nodoDato.SelectSingleNode("bodega").InnerText
        Next
        Dim Referencia As String
        Dim Cantidad As Double
        Dim Trans As New CapaNegocio.Transacciones
        Conectar.Conexion = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Trans.Iniciar()
        Try
            Dim entradaEspecial As New CapaNegocio.EntradasEspeciales
            Dim DetallesEnt As New CapaNegocio.DetallesEntradasEspeciales
            Dim movimientoEntr As New CapaNegocio.Movimientos
            Dim consecutivo As New CapaNegocio.Consecutivos
            Dim Numero As String = consecutivo.GetConsecutivo(8)
            With entradaEspecial
                .Numero = Numero
                .Mes = mes
                .Anulado = False
                .Fecha = Date.Now
                .PlanProd = 0
                .CodigoProd = ""
                .CuentaDebito = ""
                .CuentaCredito = ""
                .Valor = 0
                .Bodega = Bodega
                .Espera = 0
                .Anulado = False
                .FechaCreacion = Date.Now
                .ClaveUsuario = "Belmezo"
                .Observaciones = "Entrada generada por Belmezo"
                .NumeroDocumentoEspera = ""
                .Zona = ""
                .Documento = "ENE"
                .InsertarEncabezado()
            End With
            ' Each child is parsed the same way as in RecibirSalidaEspecial, with Val applied to
            ' cantidad, and detail rows are numbered under the single document Numero allocated
            ' above.
            For Each nodoDato In DocumentoXML.DocumentElement.SelectNodes("*")
                Bodega = "00" & nodoDato.SelectSingleNode("bodega").InnerText
                Referencia = nodoDato.SelectSingleNode("referencia").InnerText
                Cantidad = Val(nodoDato.SelectSingleNode("cantidad").InnerText)
                mes = nodoDato.SelectSingleNode("mes").InnerText
                Dim producto As CapaNegocio.Productos
                With DetallesEnt
                    .Numero = Numero
                    .Referencia = Referencia
                    producto = New CapaNegocio.Productos
                    producto.CargarProducto(Referencia)
                    .Descripcion = producto.Nombre
                    .Cantidad = Cantidad
                    .Valor = 0
                    .Descuento = 0
                    .TarifaIva = 0
                    .Ensamblado = 0
                    .Anulado = 0
                    .Observacion = ""
                    .Factura = ""
                    .Ccostos = producto.Ccostos
                    .Serie = ""
                    .Rollo = 0
                    .InsertarDetalle()
                End With
                ' Adds the quantity to EntradasEspeciales for this warehouse, month, cost centre
                ' and reference, or inserts a new movement row starting at that quantity.
                If movimientoEntr.ValidarExistencia(Bodega, mes, producto.Ccostos, Referencia) Then
                    movimientoEntr.EntradasEspeciales = movimientoEntr.EntradasEspeciales + Cantidad
                    movimientoEntr.Modificar(Bodega, mes, producto.Ccostos, Referencia)
                Else
                    movimientoEntr.Bodega = Bodega
                    movimientoEntr.Mes = mes
                    movimientoEntr.Ccostos = producto.Ccostos
                    movimientoEntr.Referencia = Referencia
                    movimientoEntr.EntradasEspeciales = Cantidad
                    movimientoEntr.FechaUltimaCompra = Date.Now
                    movimientoEntr.Insertar()
                End If
            Next
            Trans.Confirmar()
            Return 1
        Catch ex As Exception
            Trans.Cancelar()
            Return 5
        End Try
    End Function

    ''' <summary>
    ''' Writes one line describing a single movement to logfile.txt under the application's /logs
    ''' folder.
    ''' </summary>
    Private Sub LogText(ByVal Bodega As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String)
        ' MapPath with a leading slash resolves against the application's virtual root, so the
        ' folder must exist there or the StreamWriter constructor throws.
        Dim filepath As String = Path.Combine(Server.MapPath("/logs"), "logfile.txt")
        ' StreamWriter with only a path replaces the file's contents, so the file holds only the
        ' most recent entry.
        Dim w As TextWriter = New StreamWriter(filepath)
        ' The values are joined with no separators. Bodega "01", Referencia "A10", Cantidad 2.5
        ' and Mes "M1" give "Salida :01A102.5M1", and the number is formatted with the current
        ' culture.
        w.Write("Salida :" & Bodega & Referencia & Cantidad.ToString & Mes)
        w.Close()
    End Sub
    ''' <summary>
    ''' Writes only the fixed prefix to the same log file, replacing whatever it held.
    ''' </summary>
    Private Sub LogTextHola()
        Dim filepath As String = Path.Combine(Server.MapPath("/logs"), "logfile.txt")
        Dim w As TextWriter = New StreamWriter(filepath)
        w.Write("Salida :")
        w.Close()
    End Sub

    ''' <summary>
    ''' Subtracts a picked quantity from the VENTAS total of one movement row. It has no transaction
    ''' and no Try, and Bodega gets no "00" prefix. It returns 1 if a row matched and 0 otherwise,
    ''' and database errors surface as SOAP faults.
    ''' </summary>
    <WebMethod()> _
    Public Function RecibirMovimientoPicking(ByVal Bodega As String, ByVal Referencia As String, ByVal Cantidad As Double, ByVal Mes As String) As Integer
        ' A row with VENTAS 10 and CANTIDAD 3 ends at 7. A negative Cantidad raises VENTAS
        ' instead.
        Dim sSql As String = "Update TBLMOVIMIENTOS SET VENTAS=VENTAS - @CANTIDAD WHERE BODEGA=@BODEGA AND REFERENCIA=@REFERENCIA AND MES=@MES "
        Using cn As New Data.SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("GM62").ConnectionString)
            Dim cm As New Data.SqlClient.SqlCommand(sSql, cn)
            cm.Parameters.AddWithValue("BODEGA", Bodega)
            cm.Parameters.AddWithValue("REFERENCIA", Referencia)
            cm.Parameters.AddWithValue("MES", Mes)
            cm.Parameters.AddWithValue("CANTIDAD", Cantidad)
            cn.Open()
            Dim afectadas As Integer = cm.ExecuteNonQuery()
            If afectadas > 0 Then
                cn.Close()
                Return 1
            Else
                cn.Close()
                Return 0
            End If
        End Using
    End Function
    ''' <summary>
    ''' Returns every column of the supplier table as DataSet XML. Because Fill is given
    ''' TBLCLIENTESN, each supplier row appears under that element name.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarProveedores() As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT * FROM TBLPROVEEDORESN"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        ' The table name here only labels the rows in the output; it does not select the source
        ' table.
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Returns customer-order headers as DataSet XML, with row elements named TBLCLIENTESN.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarPedidos() As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        ' Only headers whose mes is at or above the fixed numeric bound in this query are
        ' returned.
        Dim sSql As String = "SELECT * FROM pedidosc1_2000 where mes>=201501"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Returns the lines of one customer order as DataSet XML. An unknown Numero yields a DataSet
    ''' containing no rows.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarDetallesPedido(ByVal Numero As String) As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT  numero, id, referencia, descripcion, valor, cantidad2, cantidad, descuento, anulado, tarifaiva, ccostos, UNIDADMEDIDA, DOLARES, ENSAMBLADO FROM pedidosc2_2000 where numero=@numero"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        ' Numero is sent as a parameter, so its text is matched as a value and never becomes part
        ' of the SQL.
        com.Parameters.AddWithValue("numero", Numero)
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Returns all purchase-order headers with the listed columns, unfiltered, as DataSet XML with
    ''' row elements named TBLCLIENTESN.
    ''' </summary>
    <WebMethod()> _
    Public Function CargarOrdenesCompra() As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT  numero, mes, anulado, fecha, nit, valor, iva, descuento, FECHACREACION, CLAVEUSUARIO, DESDOS, REQUISICION, ELABORADOPOR, PUERTOEMB, PUERTODES, INCOTERM, MONEDA, FORMAPAGO, BODEGA, PLAZO, TASACAMBIO, ZONA FROM pedidosp1_2000"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Returns the lines of one purchase order as DataSet XML. Numero is passed as a parameter, and
    ''' the rows are named TBLCLIENTESN.
    ''' </summary>
    <WebMethod()> _
     Public Function CargarDetallesOrdenCompra(ByVal Numero As String) As String
        Dim sConexion As String = ConfigurationManager.ConnectionStrings("GM62").ConnectionString
        Dim cn As New Data.SqlClient.SqlConnection()
        cn.ConnectionString = sConexion
        cn.Open()
        Dim sSql As String = "SELECT     id, numero, referencia, descripcion, valor, cantidad, cantidad2, descuento, tarifaiva, anulado, ccostos, FECHAREQUERIDA, DESPACHOS, UNIDADMEDIDA, DOLARES, CODIGOPEDIDO, ENSAMBLADO FROM pedidosp2_2000 where numero=@numero"
        Dim adapter As New Data.SqlClient.SqlDataAdapter()
        Dim com As New Data.SqlClient.SqlCommand()
        com.Connection = cn
        com.CommandText = sSql
        com.Parameters.AddWithValue("numero", Numero)
        com.CommandTimeout = 120
        adapter.SelectCommand = com
        Dim ds As New DataSet()
        adapter.Fill(ds, "TBLCLIENTESN")
        cn.Close()
        If ds Is Nothing Then
            Return Me.ToString
        Else
            Dim documentoXml As New System.Xml.XmlDocument
            documentoXml.LoadXml(ds.GetXml())
            Dim output As New System.IO.StringWriter
            Dim xw As New System.Xml.XmlTextWriter(output)
            documentoXml.WriteTo(xw)
            Return output.ToString()
        End If
    End Function
    ''' <summary>
    ''' Plain data holder nested in the service class, with one movement's warehouse, reference,
    ''' quantity and month. The public parameterless constructor is what XmlSerializer needs to
    ''' create instances.
    ''' </summary>
    Public Class ListaEntradas
        Public Property Bodega As String
        Public Property Referencia As String
        Public Property Cantidad As Double
        Public Property Mes As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Referencia arrives as an Integer and is stored in a String property through Visual
        ''' Basic's implicit conversion, so 42 becomes "42".
        ''' </summary>
        Public Sub New(ByVal Bodega As String, ByVal Referencia As Integer, ByVal Cantidad As Double, ByVal Mes As String)
            Me.Bodega = Bodega
            Me.Referencia = Referencia
            Me.Cantidad = Cantidad
            Me.Mes = Mes
        End Sub
    End Class
End Class
