Imports System.IO.Compression

Public Class BackupTests

    Private Function Carpeta() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    <Fact>
    Public Sub RespaldarDejaElZipSinElArchivoOElArchivoSolo()
        Dim backup As New Backup, comprimido As String = Carpeta(), plano As String = Carpeta()
        Dim nombre As String = "Ondanet_" & backup.FechaBackup() & ".ONDABCK"

        Assert.True(backup.Respaldar(comprimido, True, True))
        Assert.Equal({nombre & ".zip"}, Directory.GetFiles(comprimido).Select(Function(f) Path.GetFileName(f)))
        Using zip As New ZipArchive(File.OpenRead(Path.Combine(comprimido, nombre & ".zip")))
            Assert.Equal(nombre, zip.Entries.Single().Name)
            Assert.True(zip.Entries.Single().Length > 0)
        End Using

        Assert.True(backup.Respaldar(plano, False, False))
        Assert.Equal({nombre}, Directory.GetFiles(plano).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub RestaurarVuelveAlEstadoDelBackup()
        Dim backup As New Backup, carpetaBackup As String = Carpeta()
        Sql("INSERT INTO CARGO (CODCARGO) VALUES (@p0)", 81)
        Assert.True(backup.Respaldar(carpetaBackup, False, False))
        Sql("INSERT INTO CARGO (CODCARGO) VALUES (@p0)", 82)

        Assert.True(backup.Restaurar(Path.Combine(carpetaBackup, "Ondanet_" & backup.FechaBackup() & ".ONDABCK")))

        Assert.Equal({"81"}, Filas(Sql("SELECT CODCARGO FROM CARGO WHERE CODCARGO IN (@p0, @p1)", 81, 82)))
    End Sub

End Class
