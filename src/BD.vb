Imports System.Data.SqlClient

Namespace Global.BD

    ''' <summary>Opens and closes the library's connections to SQL Server.</summary>
    Public Class ABD

        ''' <summary>Gives cn the library's connection string when it has none and opens it.</summary>
        Public Sub Abrir(ByVal cn As SqlConnection)
            If cn.ConnectionString = "" Then cn.ConnectionString = SentBackup.My.Settings.Conexion
            cn.Open()
        End Sub

        Public Sub Cerrar(ByVal cn As SqlConnection)
            cn.Close()
        End Sub

    End Class

End Namespace
