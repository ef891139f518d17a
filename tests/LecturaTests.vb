Public Class LecturaTests

    Private ReadOnly auditoria As New Auditoria
    Private ReadOnly cmd As SqlCommand = Comando()

    ''' <summary>An audit row of another day or time, written straight into AUDITORIATABLAS or AUDITORIAMOVIMIENTOS.</summary>
    Private Sub Fila(ByVal tabla As String, ByVal empresa As Long, ByVal nombre As String, ByVal fecha As String)
        Sql("INSERT INTO " & tabla & " (CODIGO, EMPRESA, " & If(tabla = "AUDITORIATABLAS", "TABLA", "MOVIMIENTO") & ", MODIFICAR, FECHA) " & _
            "VALUES ((SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM " & tabla & "), @p0, @p1, @p2, @p3)", empresa, nombre, 1, fecha)
    End Sub

    Private Sub Movimiento(ByVal nombre As String, ByVal numero As String, ByVal codUsuario As Long, ByVal codEmpresa As Long)
        auditoria.InsertarMovimiento(nombre, "1", "001", numero, "GS", "1", "1", "", "", "", "100", "", 1, 0, 0, codUsuario, codEmpresa, cmd)
    End Sub

    Private Function Ordenadas(ByVal filas As IEnumerable(Of String)) As String()
        Return filas.OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub TablasYMovimientosDanCadaNombreUnaVez()
        Empresa(40)
        For Each numero As String In {"1", "2"}
            auditoria.InsertarTabla("PROVEEDOR", numero, "x", 1, 0, 0, 1, 40, cmd)
            Movimiento("REMISION", numero, 1, 40)
        Next

        Assert.Equal({"PROVEEDOR|PROVEEDOR"}, Filas(auditoria.Tablas().Tables(0)).Where(Function(f) f.Contains("PROVEEDOR")))
        Assert.Equal({"REMISION|REMISION"}, Filas(auditoria.Movimientos().Tables(0)).Where(Function(f) f.Contains("REMISION")))
    End Sub

    <Fact>
    Public Sub DiasDeAuditoriaDeLaEmpresa()
        Empresa(41)
        For Each numero As String In {"1", "2"}
            auditoria.InsertarTabla("CLIENTE", numero, "x", 1, 0, 0, 1, 41, cmd)
            Movimiento("VENTA", numero, 1, 41)
        Next
        For Each tabla As String In {"AUDITORIATABLAS", "AUDITORIAMOVIMIENTOS"}
            Fila(tabla, 41, "VIEJA", "2020-01-02 10:00:00")
            Fila(tabla, 99, "OTRA", "2020-01-03 10:00:00")
        Next

        Assert.Equal(Ordenadas({"02/01/2020", Hoy()}), Ordenadas(Filas(auditoria.DsRecorrerCodigoTablas(41))))
        Assert.Equal(Ordenadas({"02/01/2020", Hoy()}), Ordenadas(Filas(auditoria.DsRecorrerCodigoMovimientos(41))))
    End Sub

    <Fact>
    Public Sub DetalleDelDiaDeLaEmpresa()
        Empresa(42)
        Empresa(43)
        auditoria.InsertarTabla("ARTICULO", "5", "Arroz", 1, 0, 0, 1, 42, cmd)
        auditoria.InsertarTabla("CLIENTE", "6", "Ana", 0, 0, 1, 2, 42, cmd)
        auditoria.InsertarTabla("CLIENTE", "7", "Otra empresa", 1, 0, 0, 1, 43, cmd)
        Movimiento("COMPRA", "8", 1, 42)
        Movimiento("VENTA", "9", 3, 42)
        Movimiento("VENTA", "10", 1, 43)
        For Each tabla As String In {"AUDITORIATABLAS", "AUDITORIAMOVIMIENTOS"}
            Fila(tabla, 42, "VIEJA", "2020-01-02 10:00:00")
        Next

        Dim tablas As DataTable = New Auditoria().DsRecorrerDescripcionTablas(Hoy(), 42)
        Assert.Equal({"Empresa 42|ARTICULO|5|Arroz|ana|Administrador|Registro creado|" & Hoy(), "Empresa 42|CLIENTE|6|Ana|bea|Supervisor|Registro eliminado|" & Hoy()}, _
                     Filas(tablas.DefaultView.ToTable(False, "EMPRESA", "ARCHIVO", "CODIGO", "DESCRIPCION", "USUARIO", "NIVEL", "ABM", "FECHAABM")))
        Assert.Matches("^\d\d:\d\d:\d\d$", tablas.Rows(0)("HORAABM").ToString())
        Dim movimientos As DataTable = New Auditoria().DsRecorrerDescripcionMovimientos(Hoy(), 42)
        Assert.Equal({"Empresa 42|COMPRA|8|ana|Registro creado|" & Hoy(), "Empresa 42|VENTA|9|ciro|Registro creado|" & Hoy()}, _
                     Filas(movimientos.DefaultView.ToTable(False, "EMPRESA", "MOVIMIENTO", "NUMERO", "USUARIO", "ABM", "FECHAABM")))
        Assert.Matches("^\d\d:\d\d:\d\d$", movimientos.Rows(0)("HORAABM").ToString())
    End Sub

    <Fact>
    Public Sub MonitoreoJuntaTablasYMovimientosPorHora()
        Empresa(44)
        Fila("AUDITORIAMOVIMIENTOS", 44, "ZETA", Now.ToString("yyyy'-'MM'-'dd") & " 00:00:01")
        Fila("AUDITORIATABLAS", 44, "VIEJA", "2020-01-02 10:00:00")
        auditoria.InsertarTabla("ALFA", "1", "x", 1, 0, 0, 1, 44, cmd)
        Dim cn As New SqlConnection

        Dim dt As DataTable = auditoria.Monitoreo(44, Hoy(), cn)

        Assert.Equal({"ZETA|Registro modificado", "ALFA|Registro creado"}, Filas(dt.DefaultView.ToTable(False, "MOVIMIENTO", "ABM")))
        Assert.Equal(ConnectionState.Open, cn.State)
    End Sub

    <Fact>
    Public Sub EliminarHistorialBorraLoQueCumpleLaCondicion()
        Empresa(45)
        auditoria.InsertarTabla("BORRAR", "1", "x", 1, 0, 0, 1, 45, cmd)
        auditoria.InsertarTabla("QUEDA", "1", "x", 1, 0, 0, 1, 45, cmd)
        auditoria.InsertarTabla("BORRAR", "1", "x", 1, 0, 0, 1, 46, cmd)
        Movimiento("BORRAR", "1", 1, 45)

        Assert.True(auditoria.EliminarHistorialTablas("AND TABLA = 'BORRAR'", 45))
        Assert.Equal({"45|QUEDA", "46|BORRAR"}, Filas(Sql("SELECT EMPRESA, TABLA FROM AUDITORIATABLAS WHERE EMPRESA IN (@p0, @p1) ORDER BY EMPRESA", 45, 46)))
        Assert.False(auditoria.EliminarHistorialMovimientos("AND NOEXISTE = 1", 45))
        Assert.Single(Sql("SELECT CODIGO FROM AUDITORIAMOVIMIENTOS WHERE EMPRESA = @p0", 45).Rows)
        Assert.True(auditoria.EliminarHistorialMovimientos("AND MOVIMIENTO = 'BORRAR'", 45))
        Assert.Empty(Sql("SELECT CODIGO FROM AUDITORIAMOVIMIENTOS WHERE EMPRESA = @p0", 45).Rows)
    End Sub

    <Fact>
    Public Sub SistemasModulosYPermisosDelUsuario()
        Sql("INSERT INTO SISTEMAS (CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS) VALUES (@p0, @p1, @p2, @p3), (@p4, @p1, @p5, @p6), (@p7, @p8, @p9, @p10)", _
            471, 47, "01", "VENTAS", 472, "02", "COMPRAS", 481, 48, "03", "OTRO")
        Sql("INSERT INTO MODULOS (CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO) VALUES (@p0, @p1, @p2, @p3), (@p4, @p1, @p2, @p5), (@p6, @p7, @p2, @p8)", _
            10, 471, 47, "FACTURAS", 11, "CLIENTES", 12, 472, "ORDENES")
        Sql("INSERT INTO MODULOUSUARIO (CODMODULO, CODUSUARIO, CODEMPRESA, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], LIMITECREDITO, [DESC], VENCIDAS) " & _
            "VALUES (@p0, @p1, @p2, @p1, @p1, @p1, @p1, @p1, @p1, @p1, @p1) INSERT INTO MODULOUSUARIO (CODMODULO, CODUSUARIO, CODEMPRESA) VALUES (@p3, @p1, @p2)", 10, 1, 47, 11)

        Assert.Equal({"472|02|COMPRAS", "471|01|VENTAS"}, Filas(auditoria.DsSistemas(47)))
        Assert.Equal({"11|CLIENTES", "10|FACTURAS"}, Filas(auditoria.DsModulos(471, 47)))
        Assert.Equal({"11|No|No|No|No|No|No|No|No|No|CLIENTES", "10|Si|Si|Si|Si|Si|Si|Si|Si|No|FACTURAS"}, Filas(auditoria.DsRecorrerModuloUsuario(1, 471, 47)))
    End Sub

    <Fact>
    Public Sub EliminarBorraElCargoOAvisaQueNoPudo()
        Sql("INSERT INTO CARGO (CODCARGO) VALUES (@p0), (@p1) " & _
            "CREATE TABLE PERSONAL (CODPERSONAL NUMERIC(10), CODCARGO NUMERIC(10) REFERENCES CARGO (CODCARGO)) " & _
            "INSERT INTO PERSONAL (CODPERSONAL, CODCARGO) VALUES (@p2, @p1)", 91, 92, 1)

        auditoria.Eliminar(91, cmd)
        Assert.Throws(Of SqlException)(Sub() auditoria.Eliminar(92, cmd))

        Assert.Equal({"92"}, Filas(Sql("SELECT CODCARGO FROM CARGO WHERE CODCARGO IN (@p0, @p1)", 91, 92)))
    End Sub

End Class
