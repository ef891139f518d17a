Imports System.IO
Imports System.IO.Compression

Public Class ZipUtil

    ''' <summary>Writes the zip destino holding archivos; conRuta keeps each file's full path as its
    ''' entry name, else only the file's name.</summary>
    Public Sub Comprimir(ByVal archivos() As String, ByVal destino As String, ByVal conRuta As Boolean)
        Using zip As New ZipArchive(New FileStream(destino, FileMode.Create), ZipArchiveMode.Create)
            For Each archivo As String In archivos
                Dim entrada As ZipArchiveEntry = zip.CreateEntry(If(conRuta, archivo, Path.GetFileName(archivo)))
                Using origen As Stream = File.OpenRead(archivo), copia As Stream = entrada.Open()
                    origen.CopyTo(copia)
                End Using
            Next
        End Using
    End Sub

End Class
