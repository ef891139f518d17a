''' <summary>
''' Tests that each audit-writing method of Auditoria stores the expected rows. Each test seeds or
''' clears data through the shared helpers, calls the method with a command from Comando, and then
''' reads the audit table back with a query. Rows are compared as strings with columns joined by
''' "|". Tests that use Empresa filter by their own company number, so rows written by the other
''' tests don't show up in their checks.
''' </summary>
Public Class RegistroTests

    Private Const Tablas As String = "SELECT TABLA, NUMCODIGO, DESCRIPCION, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR, IP, MAC FROM AUDITORIATABLAS WHERE EMPRESA = @p0 ORDER BY CODIGO"

    <Fact>
    Public Sub InsertarTablaGrabaElCambioConElSiguienteCodigo()
        Empresa(31)
        Dim auditoria As New Auditoria, cmd As SqlCommand = Comando()
        ' The maximum is taken across every company before the inserts. So the expected ultimo+1
        ' and ultimo+2 show that codes keep counting up across the whole table, not separately for
        ' each company.
        Dim ultimo As Long = CLng(Sql("SELECT ISNULL(MAX(CODIGO), 0) AS C FROM AUDITORIATABLAS").Rows(0)(0))
        ' There is no IP or MAC argument here, so those columns come back empty. The three flags
        ' 1,0,0 land in INSERTAR, MODIFICAR and ELIMINAR in that order.
        auditoria.InsertarTabla("CLIENTE", "7", "Juan", 1, 0, 0, 1, 31, cmd)
        auditoria.InsertarTablaNuevo("CLIENTE", "7", "Juan Perez", 0, 1, 0, "127.0.0.1", "00-11", 2, 31, cmd)

        Assert.Equal({"CLIENTE|7|Juan|ana|Administrador|1|0|0||", "CLIENTE|7|Juan Perez|bea|Supervisor|0|1|0|127.0.0.1|00-11"}, Filas(Sql(Tablas, 31)))
        Assert.Equal({(ultimo + 1).ToString(), (ultimo + 2).ToString()}, Filas(Sql("SELECT CODIGO FROM AUDITORIATABLAS WHERE EMPRESA = @p0 ORDER BY CODIGO", 31)))
    End Sub

    <Fact>
    Public Sub ElNivelSaleDelUsuarioYUnoDesconocidoEsOperadorSinNombre()
        Empresa(32)
        Dim auditoria As New Auditoria, cmd As SqlCommand = Comando()
        ' Users 1, 2 and 3 should resolve to names and levels. User 9 is not known, so it checks
        ' the fallback: an empty name with the level Operador.
        For Each usuario As Long In {1, 2, 3, 9}
            auditoria.InsertarTabla("CLIENTE", "1", "x", 0, 0, 1, usuario, 32, cmd)
        Next

        Assert.Equal({"ana|Administrador", "bea|Supervisor", "ciro|Operador", "|Operador"}, _
                     Filas(Sql("SELECT USUARIO, NIVEL FROM AUDITORIATABLAS WHERE EMPRESA = @p0 ORDER BY CODIGO", 32)))
    End Sub

    <Fact>
    Public Sub InsertarMovimientoGrabaCadaValor()
        Empresa(33)
        Dim auditoria As New Auditoria, cmd As SqlCommand = Comando()
        ' Every value, including the dates, is passed as text. The expected rows show that each
        ' one is stored exactly as given, and an empty observation stays empty.
        auditoria.InsertarMovimiento("FACTURA", "1", "001-001", "15", "GS", "1", "7000", "01/12/2026", "02/12/2026", "obs", "1500", "2 lineas", 1, 0, 0, 1, 33, cmd)
        auditoria.InsertarMovimientoNuevo("RECIBO", "2", "002-001", "16", "US", "7000", "7100", "03/12/2026", "04/12/2026", "", "20", "1 linea", 0, 0, 1, "127.0.0.1", "00-11", 3, 33, cmd)

        Assert.Equal({"FACTURA|1|001-001|15|GS|1|7000|01/12/2026|02/12/2026|obs|1500|2 lineas|ana|Administrador|1|0|0||", _
                      "RECIBO|2|002-001|16|US|7000|7100|03/12/2026|04/12/2026||20|1 linea|ciro|Operador|0|0|1|127.0.0.1|00-11"}, _
                     Filas(Sql("SELECT MOVIMIENTO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHAMOVIMIENTO, FECHAPROCESO, " & _
                               "OBSERVACION, IMPORTE, DETALLE, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR, IP, MAC FROM AUDITORIAMOVIMIENTOS WHERE EMPRESA = @p0 ORDER BY CODIGO", 33)))
    End Sub

    <Fact>
    Public Sub InsertarMovimientoDetalleGrabaCadaLineaDelPedidoDentroDeLaTransaccion()
        ' This seeds order 501 with number 9001 and two lines. Product 12 has quantity 3, gross
        ' 1500.5, net 1400, last cost 1000 and average cost 950. Product 11 reuses 1400 and 1000
        ' for both of its prices and both of its costs.
        Sql("INSERT INTO PEDIDO (CODPEDIDO, NUMPEDIDO, CODSUCURSAL) VALUES (@p0, @p1, @p2) " & _
            "INSERT INTO PEDIDODETALLE (CODPEDIDO, CODPRODUCTO, CANTIDADPEDIDO, PRECIOVENTABRUTO, PRECIOVENTANETO, COSTOULTIMO, COSTOPROMEDIO) " & _
            "VALUES (@p0, @p3, @p4, @p5, @p6, @p7, @p8), (@p0, @p9, @p4, @p6, @p6, @p7, @p7)", 501, 9001, 2, 12, 3, 1500.5, 1400, 1000, 950, 11)
        Dim cmd As SqlCommand = Comando()
        ' The command carries an open transaction, so the method's reads and writes run inside it.
        ' The commit comes before the check reads the rows.
        cmd.Transaction = cmd.Connection.BeginTransaction()

        ' The order is found by its number 9001, not by its code 501. Its branch 2 becomes
        ' CODSUCURSALSTOCK on each line.
        Call New Auditoria().InsertarMovimientoDetalle("77", "9001", "FACTURA", cmd)
        cmd.Transaction.Commit()

        Assert.Equal({"FACTURA|9001|11|3|2|1400|1400|1000|1000", "FACTURA|9001|12|3|2|1500.5|1400|1000|950"}, _
                     Filas(Sql("SELECT MOVIMIENTO, NUMERO, PRODUCTO, CANTIDADMOVIMIENTO, CODSUCURSALSTOCK, PRECIOBRUTO, PRECIONETO, COSTOULTIMO, COSTOPROMEDIO " & _
                               "FROM AUDITORIAMOVIMIENTOSDETALLE WHERE CODIGO = @p0 ORDER BY PRODUCTO", 77)))
    End Sub

    <Fact>
    Public Sub InsertarMovimientoACOPIODetalleGrabaCadaPedidoDelAcopio()
        Sql("INSERT INTO PEDIDO (CODPEDIDO, NUMPEDIDO, CODSUCURSAL) VALUES (@p0, @p1, @p4), (@p2, @p3, @p4) " & _
            "INSERT INTO ACOPIO (CODACOPIO, NUMACOPIO) VALUES (@p5, @p6) " & _
            "INSERT INTO ACOPIODETALLE (CODACOPIO, CODPEDIDO) VALUES (@p5, @p0), (@p5, @p2)", 511, 9011, 512, 9012, 1, 601, 7001)

        ' This writes one row for each order linked to stockpile 601. Each row stores the visible
        ' numbers, 7001 and 9011 or 9012, rather than the internal codes.
        Call New Auditoria().InsertarMovimientoACOPIODetalle("78", "7001", Comando())

        Assert.Equal({"7001|9011", "7001|9012"}, _
                     Filas(Sql("SELECT NUMEROACOPIO, NUMEROPEDIDO FROM AUDITORIAMOVIMIENTOSDETALLEACOPIO WHERE CODIGO = @p0 ORDER BY NUMEROPEDIDO", 78)))
    End Sub

    <Fact>
    Public Sub InsertarLoginMarcaLaColumnaQueSeNombra()
        Empresa(34)
        ' The last argument names the column to mark. "SALIDA" gives SALIDA 1 and INGRESO 0, and
        ' the user "2" passed as text still resolves to bea.
        Call New Auditoria().InsertarLogin(34, "VENTAS", "2026-12-16 08:30:00", "2", "", "127.0.0.1", "00-11", "SALIDA")

        Assert.Equal({"VENTAS|bea|Supervisor|127.0.0.1|00-11|0|1"}, _
                     Filas(Sql("SELECT SISTEMA, USUARIO, NIVEL, IP, MAC, INGRESO, SALIDA FROM AUDITORIALOGIN WHERE EMPRESA = @p0", 34)))
    End Sub

End Class
