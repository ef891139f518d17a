Imports System.Data.SqlClient

Namespace Global.Funcion

    Public Class Funcion

        ''' <summary>The value of column campo of the tabla row whose campoCodigo is codigo and whose
        ''' CODEMPRESA is codEmpresa, or "" when there is none.</summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, _
                                          ByVal codigo As String, ByVal codEmpresa As Long) As String
            Dim ser As New BD.ABD
            Dim cn As New SqlConnection
            ser.Abrir(cn)
            Try
                Dim cmd As New SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @EMPRESA", cn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@EMPRESA", codEmpresa)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
                Return CStr(valor)
            Finally
                ser.Cerrar(cn)
            End Try
        End Function

    End Class

End Namespace
