' Backs up and restores the SQL Server database behind the connection that ser opens, by sending
' T-SQL BACKUP and RESTORE commands through one shared SqlConnection and SqlCommand. Respaldar
' writes a backup file named with the date from FechaBackup, then can zip it and delete the raw
' file. Restaurar restores the same database from a given file. Each call opens the connection
' through ser and closes it in Finally, while the fields sql, cmd and dr are reused from call to
' call.
Imports Microsoft.VisualBasic
Imports System.Data.Sql
Imports System.Data.SqlClient
Public Class Backup

    Private funcion As New Funcion.Funcion
    Private ser As New BD.ABD
    Private sqlc As SqlConnection
    Private cmd As New SqlCommand
    Private sql As String
    Private dr As SqlDataReader
    Private da As New SqlDataAdapter

    Public Sub New()
        sqlc = New SqlConnection
    End Sub

    Public Function Respaldar(ByVal Direccion As String, ByVal Comprimir As Boolean, ByVal Eliminar As Boolean) As Boolean

        ser.Abrir(sqlc)
        Dim DataBase As String
        DataBase = sqlc.Database
        Dim Files(0) As String

        ' The database name is bracket-escaped for USE, while the name and path go in as
        ' parameters. The final SELECT returns the path so the reader can pick it up.
        sql = "DECLARE @DATABASE VARCHAR(50) " & _
        "DECLARE @DIRECCION VARCHAR(250) " & _
        "SET @DATABASE = @BASE " & _
        "SET @DIRECCION = @RUTA " & _
        "USE [" & sqlc.Database.Replace("]", "]]") & "] " & _
         "BACKUP DATABASE @DATABASE TO DISK = @DIRECCION " & _
         "SET ROWCOUNT 1 " & _
         "SELECT @DIRECCION AS DIRECCION "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@BASE", DataBase)
            ' For Direccion "C:\Bk" and date "05032024", the server writes
            ' C:\Bk\Ondanet_05032024.ONDABCK.
            cmd.Parameters.AddWithValue("@RUTA", Direccion & "\Ondanet_" & FechaBackup() & ".ONDABCK")
            ' CommandTimeout is in seconds, so long backups are not cut off.
            cmd.CommandTimeout = 3000000
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                Files(0) = dr("DIRECCION")
                ' The zip gets the backup path plus ".zip". With both flags set, only the zip is
                ' left.
                If Comprimir Then
                    Dim Zip As New ZipUtil
                    Zip.Comprimir(Files, dr("DIRECCION") & ".zip", False)
                End If
                If Eliminar Then
                    IO.File.Delete(Files(0))
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            ' The reader is closed before its connection.
            If dr IsNot Nothing Then dr.Close()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    Public Function Restaurar(ByVal Direccion As String) As Boolean

        ser.Abrir(sqlc)
        Dim DataBase As String
        DataBase = sqlc.Database


        sql = ""


        ' Switching to master first keeps this connection out of the database being restored.
        sql = "USE master " & _
        "RESTORE DATABASE @BASE " & _
       "FROM DISK = @RUTA " & _
       "WITH RESTART "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@BASE", DataBase)
            cmd.Parameters.AddWithValue("@RUTA", Direccion)
            cmd.CommandTimeout = 3000000
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If dr IsNot Nothing Then dr.Close()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    Public Function FechaBackup()
        ' Takes characters 1–2, 4–5 and 7 onward of the short date, so "05/03/2024" gives
        ' "05032024".
        Dim Dia As String = Mid(Now.ToShortDateString, 1, 2)
        Dim Mes As String = Mid(Now.ToShortDateString, 4, 2)
        Dim Anio As String = Mid(Now.ToShortDateString, 7)
        Dim Fecha As String = Dia & Mes & Anio
        Return Fecha
    End Function

End Class
