' A small working replacement for the suite's Save_blockFB program, which is not in this repository:
'   Save_blockFB "<connection string>" "<table>" "<blob column>" "<file>" "<condition>"
' stores the file's bytes into the blob column of the rows of the table that the condition selects.
Imports FirebirdSql.Data.FirebirdClient

Module Save_blockFB
    Function Main(args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("Uso: Save_blockFB ""<conexión>"" ""<tabla>"" ""<campo>"" ""<fichero>"" ""<condición>""")
            Return 2
        End If
        Using conexion As New FbConnection(args(0))
            conexion.Open()
            Using orden As New FbCommand("UPDATE " & args(1) & " SET " & args(2) & " = @FICHERO WHERE " & args(4), conexion)
                orden.Parameters.AddWithValue("@FICHERO", IO.File.ReadAllBytes(args(3)))
                Console.WriteLine(orden.ExecuteNonQuery() & " registro(s) guardado(s).")
            End Using
        End Using
        Return 0
    End Function
End Module
