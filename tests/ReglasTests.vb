Imports Xunit

' Las reglas en que descansan los trabajos
Public Class ReglasTests
    'Conteo igual a la existencia: no se registra nada
    <Fact> Sub ConteoIgualNoRegistraNada()
        Producto("Q1")
        ' Balance columns 5, 1, 1, 1, 1 in Campos order under bodega 007; a count of 5 for bodega
        ' 7 must equal what this row holds, and ENTRADASESPECIALES staying at 1 shows no movement
        ' was added.
        Sql("INSERT INTO TBLMOVIMIENTOS VALUES (@0, @1, @2, @3, @4, @5, @6, @7, @8, NULL)", "007", "201601", "01", "Q1", 5, 1, 1, 1, 1)
        ' Counters 8 and 9 are read before the call, so an unchanged value proves no entry or exit
        ' was numbered.
        Dim entradas As Integer = Contador(8), salidas As Integer = Contador(9)
        Assert.Equal("1", Llamar("RecibirEntrada", "Bodega", "7", "Referencia", "Q1", "Cantidad", 5, "Mes", "201601"))
        Assert.Equal(entradas, Contador(8))
        Assert.Equal(salidas, Contador(9))
        Assert.Equal(1.0, CDbl(Movimiento("007", "Q1", "ENTRADASESPECIALES")))
    End Sub

    'Conteo mayor y sin fila de movimiento: entra la diferencia y se crea la fila
    <Fact> Sub ConteoMayorSinMovimientoRegistraEntrada()
        Producto("Q2")
        Assert.Equal("1", Llamar("RecibirEntrada", "Bodega", "7", "Referencia", "Q2", "Cantidad", 3, "Mes", "201601"))
        ' With no movement row the stock is 0, so a count of 3 yields a line of 3, found under the
        ' entry number that counter 8 now holds.
        Assert.Equal(3.0, CDbl(Sql("SELECT cantidad FROM entradasespeciales2_2000 WHERE numero = @0 AND referencia = @1", CStr(Contador(8)), "Q2")))
        Assert.Equal(3.0, CDbl(Movimiento("007", "Q2", "ENTRADASESPECIALES")))
    End Sub

    'Línea de orden de compra ya completa: se anula y responde 0
    <Fact> Sub RecibirProductoEnLineaCompletaLaAnula()
        Sql("INSERT INTO pedidosp2_2000 (id, numero, referencia, cantidad, cantidad2, cantidad3, anulado) VALUES (@0, @1, @2, @3, @3, @3, @4)", 51, "OC5", "Q3", 5, False)
        ' Ordered 5 and already received 5: receiving 4 more answers 0, sets anulado to 1 and
        ' leaves cantidad3 at 5.
        Assert.Equal("0", Llamar("RecibirProducto", "Numero", "OC5", "Referencia", "Q3", "Cantidad", 4, "Mes", "201601"))
        Assert.Equal(1L, CLng(Sql("SELECT anulado FROM pedidosp2_2000 WHERE id = @0", 51)))
        Assert.Equal(5.0, CDbl(Sql("SELECT cantidad3 FROM pedidosp2_2000 WHERE id = @0", 51)))
    End Sub

    'Línea de pedido ya completa: responde 1 y queda igual
    <Fact> Sub RecibirProductoPedidoEnLineaCompletaNoCambia()
        Sql("INSERT INTO pedidosc2_2000 (id, numero, referencia, cantidad, cantidad2, cantidad3, anulado) VALUES (@0, @1, @2, @3, @3, @3, @4)", 61, "PC6", "Q4", 5, True)
        ' The line is already annulled with all three quantities at 5; the call answers 1 and
        ' changes neither cantidad2 nor anulado.
        Assert.Equal("1", Llamar("RecibirProductoPedido", "Numero", "PC6", "Referencia", "Q4", "Cantidad", 4, "Mes", "201601"))
        Assert.Equal(5.0, CDbl(Sql("SELECT cantidad2 FROM pedidosc2_2000 WHERE id = @0", 61)))
        Assert.Equal(1L, CLng(Sql("SELECT anulado FROM pedidosc2_2000 WHERE id = @0", 61)))
    End Sub

    'Un elemento sin cantidad deshace todo el documento: encabezado, líneas, contador y movimientos
    <Theory>
    <InlineData("RecibirSalidaEspecial", 9, "salidasespeciales", "5")>
    <InlineData("RecibirEntradaEspecial", 8, "entradasespeciales", "5")>
    <InlineData("RecibirTrasladoBodega", 10, "trasladosbodegas", "0")>
    Sub DocumentoConElementoFallidoSeDeshace(metodo As String, tipo As Integer, tablas As String, respuesta As String)
        Producto(metodo)
        Dim bodegas As String = "<bodega>5</bodega><bodegaSalida>5</bodegaSalida><bodegaEntrada>6</bodegaEntrada>"
        Dim numero As Integer = Contador(tipo)
        ' The first item has quantity 1 and the second none; the expected answer per document kind
        ' comes from the InlineData.
        Assert.Equal(respuesta, Llamar(metodo, "Documento", "<d>" & Item(metodo, "1", bodegas) & Item(metodo, Nothing, bodegas) & "</d>"))
        ' The counter is back at its old value, so the advance made for this document was rolled
        ' back with it rather than committed apart.
        Assert.Equal(numero, Contador(tipo))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM " & tablas & "1_2000 WHERE numero = @0", CStr(numero + 1))))
        ' The product reference is the method name, so only lines and movements of this document
        ' are counted.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM " & tablas & "2_2000 WHERE referencia = @0", metodo)))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM TBLMOVIMIENTOS WHERE REFERENCIA = @0", metodo)))
    End Sub
End Class
