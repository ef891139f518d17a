Imports System.Data.SqlClient

' Uses the library as a host would: records a table change, prints that day's audit detail and makes a
' zipped backup into the folder named on the command line.
Module Program

    Sub Main(ByVal args() As String)
        Dim ser As New BD.ABD
        Dim cn As New SqlConnection
        ser.Abrir(cn)
        Dim cmd As New SqlCommand("INSERT INTO EMPRESA (CODEMPRESA, NOMFANTASIA) VALUES (@EMPRESA, @NOMBRE) " & _
                                  "INSERT INTO USUARIO (CODUSUARIO, CODEMPRESA, DESUSUARIO, NIVELCUENTA) VALUES (@USUARIO, @EMPRESA, @DESUSUARIO, 1)", cn)
        cmd.Parameters.AddWithValue("@EMPRESA", 1)
        cmd.Parameters.AddWithValue("@NOMBRE", "Empresa de ejemplo")
        cmd.Parameters.AddWithValue("@USUARIO", 1)
        cmd.Parameters.AddWithValue("@DESUSUARIO", "admin")
        cmd.ExecuteNonQuery()

        Dim auditoria As New SentBackup.Auditoria
        auditoria.InsertarTabla("CLIENTE", "15", "Cliente de ejemplo", 1, 0, 0, 1, 1, New SqlCommand("", cn))
        ser.Cerrar(cn)

        For Each fila As DataRow In auditoria.DsRecorrerDescripcionTablas(Now.ToString("dd'/'MM'/'yyyy"), 1).Rows
            Console.WriteLine(String.Join(" | ", fila.ItemArray))
        Next

        Dim backup As New SentBackup.Backup
        IO.Directory.CreateDirectory(args(0))
        If backup.Respaldar(args(0), True, True) Then
            Console.WriteLine("Backup: " & IO.Path.Combine(args(0), "Ondanet_" & backup.FechaBackup() & ".ONDABCK.zip"))
        End If
    End Sub

End Module
