''' <summary>Data made for the tests, written and read on the library's own connection.</summary>
Module Datos

    ''' <summary>Runs sql with valores as @p0, @p1…; gives the rows it returns.</summary>
    Function Sql(ByVal texto As String, ByVal ParamArray valores() As Object) As DataTable
        Dim ser As New BD.ABD, cn As New SqlConnection, dt As New DataTable
        ser.Abrir(cn)
        Try
            Dim cmd As New SqlCommand(texto, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        Finally
            ser.Cerrar(cn)
        End Try
        Return dt
    End Function

    ''' <summary>Each row's values joined with |.</summary>
    Function Filas(ByVal dt As DataTable) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(f) String.Join("|", f.ItemArray)).ToArray()
    End Function

    ''' <summary>The company and its users ana (level 1), bea (2) and ciro (3).</summary>
    Sub Empresa(ByVal codigo As Long)
        Sql("INSERT INTO EMPRESA (CODEMPRESA, NOMFANTASIA) VALUES (@p0, @p1) " & _
            "INSERT INTO USUARIO (CODUSUARIO, CODEMPRESA, DESUSUARIO, NIVELCUENTA) VALUES (1, @p0, @p2, 1), (2, @p0, @p3, 2), (3, @p0, @p4, 3)", _
            codigo, "Empresa " & codigo, "ana", "bea", "ciro")
    End Sub

    ''' <summary>A host's command on its own open connection.</summary>
    Function Comando() As SqlCommand
        Dim cn As New SqlConnection
        Call New BD.ABD().Abrir(cn)
        Return New SqlCommand("", cn)
    End Function

    Function Hoy() As String
        Return Now.ToString("dd'/'MM'/'yyyy")
    End Function

End Module
