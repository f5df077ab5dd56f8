Imports Xunit

' Un test por cada trabajo del servicio, llamado por SOAP como lo llama un dispositivo
Public Class TrabajosTests
    ''' <summary>
    ''' Calls a method with no parameters, so the envelope body holds only the empty method element,
    ''' and the result text must match exactly.
    ''' </summary>
    <Fact> Sub HelloWorld()
        Assert.Equal("Hello World", Llamar("HelloWorld"))
    End Sub

    ''' <summary>
    ''' Seeds one product, one client and one supplier straight into the database, then checks that
    ''' each load method returns XML with the seeded name; Contains is used because the lists can
    ''' hold other rows.
    ''' </summary>
    <Fact> Sub DatosMaestros()
        Producto("M1")
        Sql("INSERT INTO TBLCLIENTESN (NIT, RAZONSOCIAL) VALUES (@0, @1)", "C1", "Cliente Uno")
        Sql("INSERT INTO TBLPROVEEDORESN (NIT, RAZONSOCIAL) VALUES (@0, @1)", "V1", "Proveedor Uno")
        Assert.Contains("<NOMBRE>Producto M1</NOMBRE>", Llamar("CargarProductos"))
        Assert.Contains("<RAZONSOCIAL>Cliente Uno</RAZONSOCIAL>", Llamar("CargarClientes"))
        Assert.Contains("<RAZONSOCIAL>Proveedor Uno</RAZONSOCIAL>", Llamar("CargarProveedores"))
    End Sub

    <Fact> Sub PedidosDeClientes()
        ' The two headers differ only in number and month (201501 against 201412), and the test
        ' expects PC3 listed and PC3V left out.
        Sql("INSERT INTO pedidosc1_2000 (numero, mes) VALUES (@0, @1), (@2, @3)", "PC3", "201501", "PC3V", "201412")
        Sql("INSERT INTO pedidosc2_2000 (id, numero, referencia) VALUES (@0, @1, @2)", 30, "PC3", "R3")
        Dim pedidos As String = Llamar("CargarPedidos")
        Assert.Contains("<numero>PC3</numero>", pedidos)
        Assert.DoesNotContain("<numero>PC3V</numero>", pedidos)
        ' Arguments go as name/value pairs, so this builds a Numero element holding PC3 inside the
        ' method element.
        Assert.Contains("<referencia>R3</referencia>", Llamar("CargarDetallesPedido", "Numero", "PC3"))
    End Sub

    <Fact> Sub OrdenesDeCompra()
        Sql("INSERT INTO pedidosp1_2000 (numero, mes) VALUES (@0, @1)", "OC4", "201601")
        Sql("INSERT INTO pedidosp2_2000 (id, numero, referencia) VALUES (@0, @1, @2)", 40, "OC4", "R4")
        Assert.Contains("<numero>OC4</numero>", Llamar("CargarOrdenesCompra"))
        Assert.Contains("<referencia>R4</referencia>", Llamar("CargarDetallesOrdenCompra", "Numero", "OC4"))
    End Sub

    <Fact> Sub RecibirProducto()
        ' The line starts with cantidad 10 and with cantidad2 and cantidad3 both bound to the same
        ' value 1, not voided.
        Sql("INSERT INTO pedidosp2_2000 (id, numero, referencia, cantidad, cantidad2, cantidad3, anulado) VALUES (@0, @1, @2, @3, @4, @4, @5)", 50, "OC5", "R5", 10, 1, False)
        ' Receiving 4 units must answer "1" and raise both received columns from 1 to 5, that is 1
        ' + 4.
        Assert.Equal("1", Llamar("RecibirProducto", "Numero", "OC5", "Referencia", "R5", "Cantidad", 4, "Mes", "201601"))
        Assert.Equal(5.0, CDbl(Sql("SELECT cantidad2 FROM pedidosp2_2000 WHERE id = @0", 50)))
        Assert.Equal(5.0, CDbl(Sql("SELECT cantidad3 FROM pedidosp2_2000 WHERE id = @0", 50)))
    End Sub

    <Fact> Sub RecibirProductoPedido()
        ' Same shape as the purchase-order case, but on a customer-order line that starts voided.
        Sql("INSERT INTO pedidosc2_2000 (id, numero, referencia, cantidad, cantidad2, cantidad3, anulado) VALUES (@0, @1, @2, @3, @4, @4, @5)", 60, "PC6", "R6", 10, 1, True)
        Assert.Equal("1", Llamar("RecibirProductoPedido", "Numero", "PC6", "Referencia", "R6", "Cantidad", 4, "Mes", "201601"))
        Assert.Equal(5.0, CDbl(Sql("SELECT cantidad3 FROM pedidosc2_2000 WHERE id = @0", 60)))
        ' After receiving, the voided flag reads back as 0; it is compared as a Long because
        ' SQLite returns integers as Int64.
        Assert.Equal(0L, CLng(Sql("SELECT anulado FROM pedidosc2_2000 WHERE id = @0", 60)))
    End Sub

    'Dos salidas seguidas toman números seguidos del contador 9
    <Fact> Sub SalidaEspecial()
        Producto("R7a")
        Producto("R7b")
        ' The counter is read before both calls so the two new documents can be checked as numero
        ' + 1 and numero + 2.
        Dim numero As Integer = Contador(9)
        Assert.Equal("1", Llamar("RecibirSalida", "Bodega", "007", "Referencia", "R7a", "Cantidad", 2, "Mes", "201601"))
        ' Item adds month 201601 and warehouse 7 to each element; the document carries 1.5 of R7a
        ' and 3 of R7b.
        Assert.Equal("1", Llamar("RecibirSalidaEspecial", "Documento", "<d>" & Item("R7a", "1.5") & Item("R7b", "3") & "</d>"))
        Assert.Equal(numero + 2, Contador(9))
        Assert.Equal("R7a", CStr(Sql("SELECT referencia FROM salidasespeciales2_2000 WHERE numero = @0", CStr(numero + 1))))
        ' The expected warehouse is "007" although the document element sends 7.
        Assert.Equal("007", CStr(Sql("SELECT bodega FROM salidasespeciales1_2000 WHERE numero = @0", CStr(numero + 2))))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM salidasespeciales2_2000 WHERE numero = @0", CStr(numero + 2))))
        ' R7a adds up both outflows: 2 from the first call plus 1.5 from the document gives 3.5.
        Assert.Equal(3.5, CDbl(Movimiento("007", "R7a", "SALIDASESPECIALES")))
        Assert.Equal(3.0, CDbl(Movimiento("007", "R7b", "SALIDASESPECIALES")))
    End Sub

    <Fact> Sub EntradaEspecial()
        Producto("R8a")
        Producto("R8b")
        Assert.Equal("1", Llamar("RecibirEntradaEspecial", "Documento", "<d>" & Item("R8a", "2") & Item("R8b", "5") & "</d>"))
        ' The counter is read after the call, so it holds the number this entry just took.
        Dim numero As String = CStr(Contador(8))
        Assert.Equal("ENE", CStr(Sql("SELECT documento FROM entradasespeciales1_2000 WHERE numero = @0", numero)))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM entradasespeciales2_2000 WHERE numero = @0", numero)))
        Assert.Equal(2.0, CDbl(Movimiento("007", "R8a", "ENTRADASESPECIALES")))
        Assert.Equal(5.0, CDbl(Movimiento("007", "R8b", "ENTRADASESPECIALES")))
    End Sub

    'Conteo menor que la existencia: sale la diferencia
    <Fact> Sub ConteoDeInventario()
        Producto("R9")
        ' A positional insert that fills every column but the last, so it depends on the table's
        ' column order.
        Sql("INSERT INTO TBLMOVIMIENTOS VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, NULL)", "007", "201601", "01", "R9", 10, 2, 3, 1, 4)
        ' The warehouse is sent as "7" while the seeded row uses "007", and the counted 6 must
        ' still find that row.
        Assert.Equal("1", Llamar("RecibirEntrada", "Bodega", "7", "Referencia", "R9", "Cantidad", 6, "Mes", "201601"))
        ' The difference taken out is expected to be 4 units, filed under the latest number of
        ' counter 9.
        Assert.Equal(4.0, CDbl(Sql("SELECT cantidad FROM salidasespeciales2_2000 WHERE numero = @0 AND referencia = @1", CStr(Contador(9)), "R9")))
        Assert.Equal(5.0, CDbl(Movimiento("007", "R9", "SALIDASESPECIALES")))
    End Sub

    <Fact> Sub TrasladoDeBodega()
        Producto("R10a")
        Producto("R10b")
        ' Replaces Item's default warehouse element with origin 1 and destination 2.
        Dim bodegas As String = "<bodegaSalida>1</bodegaSalida><bodegaEntrada>2</bodegaEntrada>"
        Assert.Equal("1", Llamar("RecibirTrasladoBodega", "Documento", "<d>" & Item("R10a", "1", bodegas) & Item("R10b", "2", bodegas) & "</d>"))
        Dim numero As String = CStr(Contador(10))
        ' The transfer header is found under origin "001" with destination "002", so both
        ' warehouses come back as three-digit codes.
        Assert.Equal("002", CStr(Sql("SELECT bodegahacia FROM trasladosbodegas1_2000 WHERE numero = @0 AND bodega = @1", numero, "001")))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM trasladosbodegas2_2000 WHERE numero = @0", numero)))
        ' The same 2 units post as an inflow at the destination and as an outflow at the origin.
        Assert.Equal(2.0, CDbl(Movimiento("002", "R10b", "ENTRADASESPECIALES")))
        Assert.Equal(2.0, CDbl(Movimiento("001", "R10b", "SALIDASESPECIALES")))
    End Sub

    <Fact> Sub Picking()
        ' Sales start at 5 for R11; no product row is inserted for this reference.
        Sql("INSERT INTO TBLMOVIMIENTOS (BODEGA, MES, CCOSTOS, REFERENCIA, VENTAS) VALUES (@0, @1, @2, @3, @4)", "007", "201601", "01", "R11", 5)
        Assert.Equal("1", Llamar("RecibirMovimientoPicking", "Bodega", "007", "Referencia", "R11", "Cantidad", 2, "Mes", "201601"))
        ' Picking 2 units leaves the sales column at 3, that is 5 minus 2.
        Assert.Equal(3.0, CDbl(Movimiento("007", "R11", "VENTAS")))
    End Sub
End Class
