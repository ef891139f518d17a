Imports Funcion
Imports BD
Imports System.Data.SqlClient

Public Class Auditoria

    ''' <summary>
    ''' Supplies Descripcion_Tabla, which every insert method calls twice per audit row: once for
    ''' DESUSUARIO and once for NIVELCUENTA.
    ''' </summary>
    Private funcion As New Funcion.Funcion
    Private ser As New BD.ABD
    ''' <summary>
    ''' Second connection of the class. The read methods pass it to ser.Abrir and ser.Cerrar around
    ''' each query. The detail inserters run their inner INSERTs on it while a reader is still open
    ''' on the caller's connection.
    ''' </summary>
    Private sqlc As SqlConnection
    ''' <summary>
    ''' Shared command reused by the read and purge methods. Each one reassigns Connection and
    ''' CommandText before running, so no method can rely on what a previous call left in it.
    ''' InsertarLogin replaces this instance with a new command bound to cnn.
    ''' </summary>
    Private cmd As SqlCommand
    ''' <summary>
    ''' Holds the transaction of the current purge. It is set fresh on each EliminarHistorial call
    ''' and stays assigned to cmd.Transaction after that call returns.
    ''' </summary>
    Private myTrans As SqlTransaction
    Private sql As String
    ''' <summary>
    ''' Shared by DsRecorrerCodigoTablas and DsRecorrerCodigoMovimientos. Both return this same
    ''' instance, so a caller that keeps the first result sees its rows replaced when the other
    ''' method runs.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    ''' <summary>
    ''' Shared by both DsRecorrerDescripcion methods, whose SELECTs produce different column sets.
    ''' That is why those methods clear Columns as well as Rows before filling.
    ''' </summary>
    Private dtDetalle As New DataTable("AUDITORIA")
    Private dtMonitoreo As New DataTable("MONITOREO")
    ''' <summary>
    ''' Connection used by InsertarLogin. Monitoreo does not use it, because its ByRef parameter of
    ''' the same name shadows this field.
    ''' </summary>
    Private cnn As New SqlClient.SqlConnection
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private usuario As String
    Private nivel As String
    Private dtSistema As New DataTable("SISTEMA")
    Private dtModulo As New DataTable("MODULO")
    Private dtModuloUsuario As New DataTable("MODULOUSUARIO")

    Public Sub New()

        ' Creates the shared command and connection once per instance. Every method below assigns
        ' the Connection it needs before executing, instead of relying on this initial state.
        Me.cmd = New SqlCommand
        Me.sqlc = New SqlConnection

    End Sub

    ''' <summary>
    ''' Builds a separate command that carries the caller's connection, transaction and timeout. The
    ''' audit insert or query then runs inside the caller's unit of work without overwriting the
    ''' caller's CommandText or Parameters. If the caller's transaction is later rolled back, the
    ''' audit row is rolled back with it.
    ''' </summary>
    Private Function ComandoAuditoria(ByVal texto As String, ByVal origen As SqlCommand) As SqlCommand
        Dim comando As New SqlCommand(texto, origen.Connection, origen.Transaction)
        comando.CommandTimeout = origen.CommandTimeout
        Return comando
    End Function

    Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, _
                             ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte, _
                             ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)

        ' Both lookups run before the SQL is built, so a failure in either one throws before
        ' anything is written and leaves the caller's transaction untouched.
        usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        Dim cnivel As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        If cnivel = "1" Then
            nivel = "Administrador"
        ElseIf cnivel = "2" Then
            nivel = "Supervisor"
        Else
            nivel = "Operador"
        End If
        sql = ""
        ' The key is computed in the same batch as MAX(CODIGO)+1. With an empty table ISNULL gives
        ' 0+1 = 1; with a current maximum of 41 the new row gets 42. codEmpresa and the three
        ' flags are Long and Byte values, so they are concatenated as plain digits. The text
        ' values go through parameters.
        sql = "DECLARE @CODIGO AS NUMERIC(25) SET @CODIGO = (SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIATABLAS)" & _
            " INSERT INTO AUDITORIATABLAS(CODIGO, EMPRESA, TABLA, NUMCODIGO, DESCRIPCION, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR) VALUES(@CODIGO, " & codEmpresa & ", @TABLA, @NUMCODIGO, @DESCRIPCION," & _
            " @USUARIO, @NIVEL, " & insertar & ", " & modificar & ", " & eliminar & ")"

        ' The command returned by ComandoAuditoria is used only inside this With block and
        ' executed once. It shares the caller's connection, so that connection must already be
        ' open and must have no open reader.
        With ComandoAuditoria(sql, cmd)
            ' If(x, "") turns a Nothing argument into an empty string. Without it AddWithValue
            ' would receive Nothing and the command would fail for lack of a parameter value.
            .Parameters.AddWithValue("@TABLA", If(tabla, ""))
            .Parameters.AddWithValue("@NUMCODIGO", If(codigo, ""))
            .Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
            .Parameters.AddWithValue("@USUARIO", If(usuario, ""))
            .Parameters.AddWithValue("@NIVEL", If(nivel, ""))
            .ExecuteNonQuery()
        End With

    End Sub
    Public Sub InsertarMovimiento(ByVal movimiento As String, ByVal sucursal As String, ByVal comprobante As String, _
                                 ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, _
                                 ByVal cotizacion2 As String, ByVal fechaMovimiento As String, ByVal fechaProceso As String, _
                                 ByVal observacion As String, ByVal importe As String, ByVal detalle As String, _
                                 ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)


        ' Same user and level resolution as InsertarTabla, repeated here because each insert
        ' method resolves the user independently from codUsuario and codEmpresa.
        usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        Dim cnivel As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        If cnivel = "1" Then
            nivel = "Administrador"
        ElseIf cnivel = "2" Then
            nivel = "Supervisor"
        Else
            nivel = "Operador"
        End If
        sql = ""
        ' Uses the same MAX+1 key scheme as InsertarTabla, but against AUDITORIAMOVIMIENTOS, so
        ' the two audit tables number their rows independently. All quotes, dates and amounts
        ' arrive as strings and are bound as text parameters.
        sql = "DECLARE @CODIGO AS NUMERIC(25) SET @CODIGO = (SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIAMOVIMIENTOS)" & _
            " INSERT INTO AUDITORIAMOVIMIENTOS(CODIGO, EMPRESA, MOVIMIENTO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHAMOVIMIENTO, FECHAPROCESO, OBSERVACION, IMPORTE, DETALLE, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR) VALUES(@CODIGO, " & codEmpresa & ", @MOVIMIENTO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHAMOVIMIENTO, @FECHAPROCESO, @OBSERVACION," & _
            " @IMPORTE, @DETALLE, @USUARIO, @NIVEL, " & insertar & ", " & modificar & ", " & eliminar & ")"

        With ComandoAuditoria(sql, cmd)
            .Parameters.AddWithValue("@MOVIMIENTO", If(movimiento, ""))
            .Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
            .Parameters.AddWithValue("@COMPROBANTE", If(comprobante, ""))
            .Parameters.AddWithValue("@NUMERO", If(numero, ""))
            .Parameters.AddWithValue("@MONEDA", If(moneda, ""))
            .Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            .Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            .Parameters.AddWithValue("@FECHAMOVIMIENTO", If(fechaMovimiento, ""))
            .Parameters.AddWithValue("@FECHAPROCESO", If(fechaProceso, ""))
            .Parameters.AddWithValue("@OBSERVACION", If(observacion, ""))
            .Parameters.AddWithValue("@IMPORTE", If(importe, ""))
            .Parameters.AddWithValue("@DETALLE", If(detalle, ""))
            .Parameters.AddWithValue("@USUARIO", If(usuario, ""))
            .Parameters.AddWithValue("@NIVEL", If(nivel, ""))
            .ExecuteNonQuery()
        End With

    End Sub

    ''' <summary>
    ''' Copies every line of the order whose NUMPEDIDO equals numero into
    ''' AUDITORIAMOVIMIENTOSDETALLE under the audit key codigo. It reads through the caller's
    ''' connection and transaction and writes through this class's own connection.
    ''' </summary>
    Public Sub InsertarMovimientoDetalle(ByVal codigo As String, ByVal numero As String, ByVal movimiento As String, ByVal cmd As SqlCommand)

        Dim cmd2 As New SqlCommand
        Dim dr0 As SqlDataReader
        ' The inserts need a connection other than the caller's. A SqlConnection with an open
        ' DataReader cannot execute another command unless multiple active result sets are
        ' enabled. Because of this, the detail rows are written outside the caller's transaction.
        ser.Abrir(Me.sqlc)
        cmd2.Connection = Me.sqlc

        Try
            sql = ""
            ' Ordering by CODPRODUCTO makes the detail rows be inserted in product-code order.
            sql = "select PD.CODPRODUCTO, PD.CANTIDADPEDIDO, P.CODSUCURSAL, PD.PRECIOVENTABRUTO, " & _
                  "PD.PRECIOVENTANETO, PD.COSTOULTIMO, PD.COSTOPROMEDIO from PEDIDODETALLE PD " & _
                  "join PEDIDO P on PD.CODPEDIDO = P.CODPEDIDO where P.NUMPEDIDO = @NUMERO order by PD.CODPRODUCTO "
            With ComandoAuditoria(sql, cmd)
                .Parameters.AddWithValue("@NUMERO", If(numero, ""))
                dr0 = .ExecuteReader
                ' Each row read produces exactly one INSERT, so an order with no lines writes
                ' nothing and an unknown numero is not reported.
                While dr0.Read
                    sql = ""
                    ' Numeric columns are written as literals. ToString follows the current
                    ' culture, so the Replace turns a comma decimal separator into the point that
                    ' T-SQL expects; for example 12,5 becomes 12.5. FECGRA takes the server time,
                    ' and cantidadanterior and cantidadactual are always written as 0.
                    sql = "INSERT INTO AUDITORIAMOVIMIENTOSDETALLE(CODIGO, MOVIMIENTO, NUMERO, PRODUCTO, CANTIDADMOVIMIENTO, CODSUCURSALSTOCK, PRECIOBRUTO, PRECIONETO, COSTOULTIMO, COSTOPROMEDIO, FECGRA, cantidadanterior, cantidadactual ) VALUES" & _
                    " ( @CODIGO , @MOVIMIENTO, @NUMERO, " & dr0("CODPRODUCTO") & ", " & dr0("CANTIDADPEDIDO").ToString.Replace(",", ".") & ", " & dr0("CODSUCURSAL") & ", " & dr0("PRECIOVENTABRUTO").ToString.Replace(",", ".") & "," & _
                    " " & dr0("PRECIOVENTANETO").ToString.Replace(",", ".") & ", " & dr0("COSTOULTIMO").ToString.Replace(",", ".") & ", " & dr0("COSTOPROMEDIO").ToString.Replace(",", ".") & "," & _
                    " GETDATE(), 0, 0 )"
                    cmd2.CommandText = sql
                    ' cmd2 is reused for every row, so its previous parameters must be cleared;
                    ' otherwise the second AddWithValue of @CODIGO would fail as a duplicate name.
                    cmd2.Parameters.Clear()
                    cmd2.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
                    cmd2.Parameters.AddWithValue("@MOVIMIENTO", If(movimiento, ""))
                    cmd2.Parameters.AddWithValue("@NUMERO", If(numero, ""))
                    cmd2.ExecuteNonQuery()
                End While
                dr0.Close()

            End With

        Catch ex As Exception
            ' The error is shown in a message box and swallowed. The caller cannot tell that the
            ' detail copy failed, and rows inserted before the error stay in place because cmd2
            ' has no transaction.
            MsgBox(ex.Message)
            Exit Sub
        Finally
            ' Runs after the early Exit Sub as well. The Nothing check covers an ExecuteReader
            ' that threw before dr0 was assigned, and closing a reader that was already closed in
            ' the Try block has no effect.
            If dr0 IsNot Nothing Then dr0.Close()
            ser.Cerrar(Me.sqlc)
        End Try

    End Sub

    ''' <summary>
    ''' Records, under audit key codigo, one row per order (NUMPEDIDO) linked through ACOPIODETALLE
    ''' to the ACOPIO whose NUMACOPIO equals numeroacopio. It uses the same two-connection pattern
    ''' as InsertarMovimientoDetalle.
    ''' </summary>
    Public Sub InsertarMovimientoACOPIODetalle(ByVal codigo As String, ByVal numeroacopio As String, ByVal cmd As SqlCommand)

        Dim cmd2 As New SqlCommand
        Dim dr0 As SqlDataReader
        ser.Abrir(Me.sqlc)
        cmd2.Connection = Me.sqlc


        Try
            sql = ""
            sql = "select P.NUMPEDIDO as NUMEROPEDIDO from ACOPIODETALLE AD JOIN PEDIDO P on " & _
                  "AD.CODPEDIDO = P.CODPEDIDO JOIN ACOPIO A on AD.CODACOPIO = A.CODACOPIO where A.NUMACOPIO = @NUMEROACOPIO "
            With ComandoAuditoria(sql, cmd)
                .Parameters.AddWithValue("@NUMEROACOPIO", If(numeroacopio, ""))
                dr0 = .ExecuteReader
                While dr0.Read
                    sql = ""
                    sql = "INSERT INTO AUDITORIAMOVIMIENTOSDETALLEACOPIO(CODIGO, NUMEROACOPIO, NUMEROPEDIDO) VALUES " & _
                          "(@CODIGO, @NUMEROACOPIO, @NUMEROPEDIDO)"
                    cmd2.CommandText = sql
                    cmd2.Parameters.Clear()
                    cmd2.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
                    cmd2.Parameters.AddWithValue("@NUMEROACOPIO", If(numeroacopio, ""))
                    ' NUMEROPEDIDO comes from the reader, so an order linked to the same acopio by
                    ' several detail lines produces the same number more than once; the query has
                    ' no DISTINCT.
                    cmd2.Parameters.AddWithValue("@NUMEROPEDIDO", dr0("NUMEROPEDIDO").ToString)
                    cmd2.ExecuteNonQuery()
                End While


                dr0.Close()
            End With

        Catch ex As Exception
            ' As in InsertarMovimientoDetalle, failures appear only as a message box, and rows
            ' already written on the second connection are kept.
            MsgBox(ex.Message)
            Exit Sub
        Finally
            If dr0 IsNot Nothing Then dr0.Close()
            ser.Cerrar(Me.sqlc)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the caller's command object directly instead of through ComandoAuditoria. It
    ''' overwrites that command's CommandText, but it takes part in whatever transaction the command
    ''' already carries.
    ''' </summary>
    Public Sub Eliminar(ByVal codigo As Long, ByVal cmd As SqlCommand)

        Try
            sql = ""
            ' codigo is a Long, so the concatenated filter is always a bare number.
            sql = "DELETE FROM CARGO WHERE CODCARGO = " & codigo & " "
            With cmd
                .CommandText = sql
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            ' A bare Throw rethrows the original exception with its stack trace, so the caller's
            ' own rollback logic sees the real error.
            Throw
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Returns one row per distinct TABLA in AUDITORIATABLAS, with the same value in both the
    ''' ARCHIVO and VALOR columns.
    ''' </summary>
    Public Function Tablas() As DataSet

        Dim ds As New DataSet
        ser.Abrir(Me.sqlc)
        sql = ""
        sql = "SELECT DISTINCT TABLA AS ARCHIVO, TABLA AS VALOR FROM AUDITORIATABLAS"


        Try
            cmd.Connection = Me.sqlc

            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            ' Any error is swallowed by the empty Catch and the method then returns an empty
            ' DataSet, so a caller cannot tell a failure from a table with no history.
            da.Fill(ds)
        Catch ex As Exception
        Finally
            ser.Cerrar(Me.sqlc)
        End Try
        Return ds

    End Function

    ''' <summary>
    ''' Same pattern as Tablas, applied to the distinct MOVIMIENTO values of AUDITORIAMOVIMIENTOS.
    ''' </summary>
    Public Function Movimientos() As DataSet

        Dim ds As New DataSet
        ser.Abrir(Me.sqlc)
        sql = ""
        sql = "SELECT DISTINCT MOVIMIENTO AS ARCHIVO, MOVIMIENTO AS VALOR FROM AUDITORIAMOVIMIENTOS"

        Try
            cmd.Connection = Me.sqlc

            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(ds)
        Catch ex As Exception
        Finally
            ser.Cerrar(Me.sqlc)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Deletes the table audit history of one company inside its own named transaction. It returns
    ''' True only after a successful commit and False after any error.
    ''' </summary>
    Public Function EliminarHistorialTablas(ByVal condicion As String, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(Me.sqlc)
        ' The transaction name passed here must match the name passed to Rollback in the Catch
        ' block below.
        myTrans = Me.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarHistoTablas")
        cmd.Connection = Me.sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' condicion is appended verbatim after the company filter, so it must begin with its
            ' own connector. For example, " AND TABLA = 'X'" yields WHERE EMPRESA = 5 AND TABLA =
            ' 'X', while an empty condicion deletes all rows for that company.
            sql = "DELETE FROM AUDITORIATABLAS " & _
                   " WHERE EMPRESA = " & codEmpresa & " " & condicion & ""

            With cmd
                .CommandText = sql
                .ExecuteNonQuery()
            End With

            Me.myTrans.Commit()
            Return True


        Catch ex As Exception
            ' If the rollback itself fails, for example because the connection was already lost,
            ' every path still ends in Return False.
            Try
                Me.myTrans.Rollback("EliminarHistoTablas")
            Catch ex2 As Exception
                'This catch block will handle any errors that may have occurred
                'on the server that would cause the rollback to fail, such as
                'a closed connection.
                If myTrans.Connection IsNot Nothing Then
                    Return False

                End If
            End Try
            Return False
        Finally
            ' Runs on success and on failure alike, so sqlc is handed back to ser.Cerrar whichever
            ' Return was taken.
            ser.Cerrar(Me.sqlc)
        End Try


    End Function
    ''' <summary>
    ''' Same purge as EliminarHistorialTablas, applied to AUDITORIAMOVIMIENTOS with its own
    ''' transaction name. The same rule holds for condicion: it must start with AND or be empty.
    ''' </summary>
    Public Function EliminarHistorialMovimientos(ByVal condicion As String, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(Me.sqlc)
        ' The name here must match the name passed to Rollback below, or the rollback call fails.
        myTrans = Me.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarHistoMovimientos")
        cmd.Connection = Me.sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "DELETE FROM AUDITORIAMOVIMIENTOS " & _
                   " WHERE EMPRESA = " & codEmpresa & " " & condicion & ""

            With cmd
                .CommandText = sql
                .ExecuteNonQuery()
            End With

            Me.myTrans.Commit()
            Return True


        Catch ex As Exception
            Try
                Me.myTrans.Rollback("EliminarHistoMovimientos")
            Catch ex2 As Exception
                'This catch block will handle any errors that may have occurred
                'on the server that would cause the rollback to fail, such as
                'a closed connection.
                If myTrans.Connection IsNot Nothing Then
                    Return False

                End If
            End Try
            Return False
        Finally
            ser.Cerrar(Me.sqlc)
        End Try


    End Function

    'recorre el detalle de los codigos de tablasE INSERTA EN UN DATATABLE
    Public Function DsRecorrerCodigoTablas(ByVal codigo As Long) As DataTable
        'limpiar la tabla
        dtCodigo.Rows.Clear()

        ' Only Rows were cleared above. The column FECHA created by the first fill is reused,
        ' which works because both code methods select a single column named FECHA.
        ser.Abrir(sqlc)
        sql = ""
        ' Style 103 formats each timestamp as dd/mm/yyyy, so DISTINCT yields one row per calendar
        ' day that has audit activity. The strings carry no explicit ordering.
        sql = "SELECT DISTINCT CONVERT(VARCHAR(10),FECHA,103) AS FECHA  FROM AUDITORIATABLAS WHERE EMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

    'recorre el detalle de los descripcion tablas E INSERTA EN UN DATATABLE
    Public Function DsRecorrerDescripcionTablas(ByVal fecha As String, ByVal codEmpresa As Long) As DataTable
        'limpiar la tabla
        dtDetalle.Rows.Clear()
        dtDetalle.Columns.Clear()

        ' Columns were cleared above because dtDetalle may still hold the movement schema from
        ' DsRecorrerDescripcionMovimientos.
        ser.Abrir(sqlc)
        sql = ""
        ' The CASE tests INSERTAR, then MODIFICAR, then ELIMINAR. A row flagged for insert and
        ' modify reports 'Registro creado', and a row with none of the flags equal to 1 gets a
        ' NULL ABM. HORAABM uses style 108 (hh:mi:ss, 24-hour), so sorting that text gives
        ' chronological order within the day.
        sql = " SELECT A.CODIGO AS NUMEROABM, E.NOMFANTASIA AS EMPRESA, CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.TABLA AS ARCHIVO, " & _
              " A.NUMCODIGO AS CODIGO, A.DESCRIPCION AS DESCRIPCION, " & _
              " A.USUARIO AS USUARIO, A.NIVEL AS NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 103) AS FECHAABM " & _
              " FROM AUDITORIATABLAS A INNER JOIN EMPRESA E ON A.EMPRESA = E.CODEMPRESA " & _
              " WHERE CODEMPRESA = " & codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY HORAABM, ARCHIVO "


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The shared cmd may still carry parameters from an earlier call, so it is cleared
            ' before @FECHA is added, or the name would be a duplicate.
            cmd.Parameters.Clear()
            ' The same @FECHA is used for both ends of the range, which covers one whole day from
            ' 00:00:00 to 23:59:59. The string must be something the server can CAST to DATETIME
            ' under its date settings, otherwise the query fails and an empty table is returned.
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle
    End Function

    Public Function DsRecorrerCodigoMovimientos(ByVal codigo As Long) As DataTable
        'limpiar la tabla
        dtCodigo.Rows.Clear()

        ser.Abrir(sqlc)
        sql = ""
        ' Fills the same dtCodigo instance that DsRecorrerCodigoTablas returns, so a result of
        ' that method held by the caller changes too.
        sql = "SELECT DISTINCT CONVERT(VARCHAR(10),FECHA,103) AS FECHA  FROM AUDITORIAMOVIMIENTOS WHERE EMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Movement counterpart of DsRecorrerDescripcionTablas. It returns the movement fields plus the
    ''' same ABM, FECHAABM and HORAABM derivations for a single day of one company.
    ''' </summary>
    Public Function DsRecorrerDescripcionMovimientos(ByVal fecha As String, ByVal codEmpresa As Long) As DataTable
        'limpiar la tabla
        dtDetalle.Rows.Clear()
        dtDetalle.Columns.Clear()

        ser.Abrir(sqlc)
        sql = ""
        sql = " SELECT A.CODIGO AS NUMEROABM, E.NOMFANTASIA AS EMPRESA, A.MOVIMIENTO AS MOVIMIENTO, " & _
              " A.SUCURSAL AS SUCURSAL, A.COMPROBANTE AS COMPROBANTE, " & _
              " A.IMPORTE, " & _
              " A.NUMERO AS NUMERO, A.MONEDA AS MONEDA, A.COTIZACION1, A.COTIZACION2, " & _
              " A.FECHAMOVIMIENTO, A.FECHAPROCESO,A.DETALLE AS LINEASDETALLE, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 103) AS FECHAABM, " & _
              " CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM " & _
              " FROM AUDITORIAMOVIMIENTOS A INNER JOIN EMPRESA E ON A.EMPRESA = E.CODEMPRESA " & _
              " WHERE CODEMPRESA =  " & _
              " " & codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY HORAABM, A.MOVIMIENTO  "


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' Cleared for the same reason as in the table version: the shared command keeps
            ' parameters between calls.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle
    End Function

    ''' <summary>
    ''' Merges one day's movement and table audit rows into a single time-ordered list. It uses a
    ''' connection supplied by the caller instead of this class's own.
    ''' </summary>
    Public Function Monitoreo(ByVal codEmpresa As Long, ByVal fecha As String, ByRef cnn As SqlConnection) As DataTable
        'limpiar la tabla
        dtMonitoreo.Rows.Clear()


        ' The connection is opened only when it is Closed, and it is never closed here, so the
        ' caller keeps ownership of cnn and must close it.
        If cnn.State = ConnectionState.Closed Then
            ser.Abrir(cnn)
        End If
        sql = ""
        ' UNION ALL keeps duplicates, and TABLA is aliased as MOVIMIENTO so both halves expose the
        ' same columns. The final ORDER BY sorts the combined rows by the full FECHA datetime and
        ' then by MOVIMIENTO.
        sql = " SELECT FECHA, CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.MOVIMIENTO AS MOVIMIENTO, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM " & _
              " FROM AUDITORIAMOVIMIENTOS A " & _
              " WHERE EMPRESA =  " & _
              " " & codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " UNION ALL " & _
              " SELECT FECHA, CONVERT(VARCHAR(10), A.FECHA, 108) AS HORAABM, A.TABLA AS MOVIMIENTO, " & _
              " A.USUARIO, A.NIVEL, " & _
              " CASE " & _
              " WHEN A.INSERTAR = 1 THEN 'Registro creado' " & _
              " WHEN A.MODIFICAR = 1 THEN 'Registro modificado' " & _
              " WHEN A.ELIMINAR = 1 THEN 'Registro eliminado' " & _
              " END AS ABM " & _
              " FROM AUDITORIATABLAS A " & _
              " WHERE EMPRESA =  " & _
              " " & codEmpresa & " " & _
              " AND FECHA >= CAST(@FECHA + ' 00:00:00 ' AS DATETIME) AND FECHA <= CAST(@FECHA + ' 23:59:59 ' AS DATETIME) " & _
              " ORDER BY FECHA, MOVIMIENTO  "


        Try
            ' After this call the shared cmd stays pointed at the caller's connection. The other
            ' methods reset Connection before they use cmd.
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtMonitoreo)

        Catch ex As Exception
        Finally
        End Try

        Return dtMonitoreo
    End Function

    ''' <summary>
    ''' Lists the SISTEMAS rows of one company, with code, trimmed number and trimmed description,
    ''' sorted by description.
    ''' </summary>
    Public Function DsSistemas(ByVal empcodigo As Long) As DataTable

        dtSistema.Rows.Clear()

        ser.Abrir(sqlc)
        sql = " SELECT CODSISTEMAS AS CODIGO, RTRIM(NUMSISTEMAS) " & _
              " AS NUMSISTEMA, " & _
              " RTRIM(DESSISTEMAS) AS DESCRIPCION FROM SISTEMAS " & _
              " WHERE CODEMPRESA = " & empcodigo & " " & _
              " ORDER BY DESCRIPCION"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtSistema)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtSistema
    End Function
    Public Function DsModulos(ByVal codSistema As Long, ByVal empcodigo As Long) As DataTable

        dtModulo.Rows.Clear()

        ser.Abrir(sqlc)
        ' The join to SISTEMAS adds no columns. It keeps only modules whose CODSISTEMAS matches an
        ' existing system row, and the result is filtered by the given system and company.
        sql = " SELECT CODMODULO AS CODIGO, RTRIM(DESMODULO) AS DESCRIPCION " & _
              " FROM MODULOS M, SISTEMAS S WHERE M.CODSISTEMAS = S.CODSISTEMAS " & _
              " AND M.CODSISTEMAS = " & codSistema & " AND M.CODEMPRESA = " & empcodigo & " " & _
              " ORDER BY DESCRIPCION "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtModulo)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtModulo
    End Function

    ''' <summary>
    ''' Returns one row per module of the given system that the user has a MODULOUSUARIO entry for
    ''' in that company. Each permission flag is rendered as 'No' or 'Si'.
    ''' </summary>
    Public Function DsRecorrerModuloUsuario(ByVal CodUsuario As Long, ByVal CodSistema As Long, ByVal codEmpresa As Long) As DataTable
        'limpiar la tabla
        dtModuloUsuario.Rows.Clear()

        ser.Abrir(sqlc)
        sql = ""
        ' SELECT, INSERT, UPDATE, DELETE, PRINT and DESC are bracketed because they are reserved
        ' words used as column names. A flag is 'No' only when it equals 0: a NULL flag fails the
        ' = 0 test and falls to ELSE 'Si'.
        sql = " SELECT MU.CODMODULO AS CODMODULO, " & _
              " CASE " & _
              " WHEN  MU.[SELECT] = 0 THEN 'No' ELSE 'Si' END AS SELECTS, " & _
              " CASE WHEN MU.[INSERT] = 0 THEN 'No' ELSE 'Si' " & _
              " END AS INSERTS, " & _
              " CASE WHEN  MU.[UPDATE] = 0 THEN 'No' ELSE 'Si'" & _
              " END AS UPDATES, " & _
              " CASE WHEN MU.[DELETE] = 0 THEN 'No' ELSE 'Si'" & _
              " END  AS DELETES, " & _
              " CASE WHEN MU.[PRINT] = 0 THEN 'No' ELSE 'Si' " & _
              " END AS PRINTS, " & _
              " CASE WHEN MU.[LIMITECREDITO] = 0 THEN 'No' ELSE 'Si'" & _
              "END AS LIMITECREDITO, " & _
              " CASE WHEN MU.[DESC] = 0 THEN 'No'" & _
              "ELSE 'Si'" & _
              " END AS DESCUENTOS, " & _
              " CASE WHEN MU.VENCIDAS = 0 THEN 'No' ELSE 'Si'" & _
              " END AS VENCIDAS, " & _
              " CASE WHEN  MU.ANULAR = 0 THEN 'No' ELSE 'Si'" & _
              " END AS ANULAR, " & _
              " M.DESMODULO AS DESMODULO " & _
              " FROM MODULOS M, MODULOUSUARIO MU " & _
              " WHERE M.CODSISTEMAS =       " & _
              " " & CodSistema & " " & _
              " AND  MU.CODMODULO = M.CODMODULO AND " & _
              " MU.CODUSUARIO =  " & _
              " " & CodUsuario & " AND " & _
              " MU.CODEMPRESA =  " & _
              " " & codEmpresa & " " & _
              " ORDER BY DESMODULO "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtModuloUsuario)

        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtModuloUsuario
    End Function

    ''' <summary>
    ''' Same as InsertarMovimiento, but it also stores the client IP and MAC strings, each
    ''' defaulting to an empty string when Nothing.
    ''' </summary>
    Public Sub InsertarMovimientoNuevo(ByVal movimiento As String, ByVal sucursal As String, ByVal comprobante As String, _
                                 ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, _
                                 ByVal cotizacion2 As String, ByVal fechaMovimiento As String, ByVal fechaProceso As String, _
                                 ByVal observacion As String, ByVal importe As String, ByVal detalle As String, _
                                 ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte, ByVal ip As String, _
                                 ByVal mac As String, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)


        usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        Dim cnivel As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        If cnivel = "1" Then
            nivel = "Administrador"
        ElseIf cnivel = "2" Then
            nivel = "Supervisor"
        Else
            nivel = "Operador"
        End If
        sql = ""
        sql = "DECLARE @CODIGO AS NUMERIC(25) SET @CODIGO = (SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIAMOVIMIENTOS)" & _
            " INSERT INTO AUDITORIAMOVIMIENTOS(CODIGO, EMPRESA, MOVIMIENTO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHAMOVIMIENTO, FECHAPROCESO, OBSERVACION, IMPORTE, DETALLE, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR,IP,MAC) VALUES(@CODIGO, " & codEmpresa & ", @MOVIMIENTO, @SUCURSAL, @COMPROBANTE, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHAMOVIMIENTO, @FECHAPROCESO, @OBSERVACION," & _
            " @IMPORTE, @DETALLE, @USUARIO, @NIVEL, " & insertar & ", " & modificar & ", " & eliminar & ", @IP,@MAC)"

        With ComandoAuditoria(sql, cmd)
            .Parameters.AddWithValue("@MOVIMIENTO", If(movimiento, ""))
            .Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
            .Parameters.AddWithValue("@COMPROBANTE", If(comprobante, ""))
            .Parameters.AddWithValue("@NUMERO", If(numero, ""))
            .Parameters.AddWithValue("@MONEDA", If(moneda, ""))
            .Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            .Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            .Parameters.AddWithValue("@FECHAMOVIMIENTO", If(fechaMovimiento, ""))
            .Parameters.AddWithValue("@FECHAPROCESO", If(fechaProceso, ""))
            .Parameters.AddWithValue("@OBSERVACION", If(observacion, ""))
            .Parameters.AddWithValue("@IMPORTE", If(importe, ""))
            .Parameters.AddWithValue("@DETALLE", If(detalle, ""))
            .Parameters.AddWithValue("@USUARIO", If(usuario, ""))
            .Parameters.AddWithValue("@NIVEL", If(nivel, ""))
            .Parameters.AddWithValue("@IP", If(ip, ""))
            .Parameters.AddWithValue("@MAC", If(mac, ""))
            .ExecuteNonQuery()
        End With

    End Sub
    ''' <summary>
    ''' Same as InsertarTabla, but it also stores the IP and MAC strings.
    ''' </summary>
    Public Sub InsertarTablaNuevo(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, _
                             ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte, ByVal ip As String, _
                             ByVal mac As String, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)

        usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        Dim cnivel As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        If cnivel = "1" Then
            nivel = "Administrador"
        ElseIf cnivel = "2" Then
            nivel = "Supervisor"
        Else
            nivel = "Operador"
        End If
        sql = ""
        sql = "DECLARE @CODIGO AS NUMERIC(25) SET @CODIGO = (SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIATABLAS)" & _
            " INSERT INTO AUDITORIATABLAS(CODIGO, EMPRESA, TABLA, NUMCODIGO, DESCRIPCION, USUARIO, NIVEL, INSERTAR, MODIFICAR, ELIMINAR,IP,MAC) VALUES(@CODIGO, " & codEmpresa & ", @TABLA, @NUMCODIGO, @DESCRIPCION," & _
            " @USUARIO, @NIVEL, " & insertar & ", " & modificar & ", " & eliminar & ", @IP,@MAC)"

        With ComandoAuditoria(sql, cmd)
            .Parameters.AddWithValue("@TABLA", If(tabla, ""))
            .Parameters.AddWithValue("@NUMCODIGO", If(codigo, ""))
            .Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
            .Parameters.AddWithValue("@USUARIO", If(usuario, ""))
            .Parameters.AddWithValue("@NIVEL", If(nivel, ""))
            .Parameters.AddWithValue("@IP", If(ip, ""))
            .Parameters.AddWithValue("@MAC", If(mac, ""))
            .ExecuteNonQuery()
        End With

    End Sub

    ''' <summary>
    ''' Writes a login record. It runs on this class's own cnn with no transaction, so the row is
    ''' committed independently of any work in the caller.
    ''' </summary>
    Public Sub InsertarLogin(ByVal codEmpresa As Long, ByVal sistemas As String, ByVal fecha As String, _
                             ByVal codUsuario As String, ByVal nivel As String, ByVal ip As String, _
                             ByVal mac As String, ByVal sistema As String)
        ser.Abrir(cnn)
        ' The nivel argument is overwritten by the level looked up here, so the value the caller
        ' passes is never stored.
        usuario = funcion.Descripcion_Tabla("DESUSUARIO", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        Dim cnivel As String = funcion.Descripcion_Tabla("NIVELCUENTA", "USUARIO", "CODUSUARIO", codUsuario, codEmpresa)
        If cnivel = "1" Then
            nivel = "Administrador"
        ElseIf cnivel = "2" Then
            nivel = "Supervisor"
        Else
            nivel = "Operador"
        End If
        sql = ""
        ' sistema is spliced into the column list and always receives the literal '1', so it must
        ' be the name of a column of AUDITORIALOGIN. The separate sistemas argument goes to the
        ' SISTEMA column through @SISTEMAS.
        sql = "DECLARE @CODIGO AS NUMERIC(25) SET @CODIGO = (SELECT ISNULL(MAX(CODIGO), 0) + 1 FROM AUDITORIALOGIN)" & _
            " INSERT INTO AUDITORIALOGIN(CODIGO, EMPRESA,SISTEMA, FECHA,USUARIO,NIVEL,IP,MAC, " & _
            sistema & " ) VALUES(@CODIGO, " & codEmpresa & ", @SISTEMAS, @FECHA, @USUARIO," & _
            " @NIVEL, @IP,@MAC, '1')"
        ' Replaces the shared cmd field with a command bound to cnn. Later read methods reassign
        ' its Connection before use.
        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@SISTEMAS", If(sistemas, ""))
        cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
        cmd.Parameters.AddWithValue("@USUARIO", If(usuario, ""))
        cmd.Parameters.AddWithValue("@NIVEL", If(nivel, ""))
        cmd.Parameters.AddWithValue("@IP", If(ip, ""))
        cmd.Parameters.AddWithValue("@MAC", If(mac, ""))
        Try
            ' An error here propagates to the caller, but the Finally still passes cnn to
            ' ser.Cerrar.
            cmd.ExecuteNonQuery()
        Finally
            ser.Cerrar(cnn)
        End Try

    End Sub

End Class
