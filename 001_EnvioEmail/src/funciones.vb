Imports FirebirdSql.Data.FirebirdClient
Imports System.Security.Cryptography

Module funciones
    Public conexion As New FbConnection
    Public ccconeccion As String


    Sub conectar_bd(ByRef cStringconexion)
        Dim [cstr] As String
        [cstr] = cStringconexion
        ' Kept so desconectar_bd reassigns the same string.
        ccconeccion = [cstr]
        Try
            conexion.ConnectionString = [cstr]

            If conexion.State = ConnectionState.Closed Then
                conexion.Open()
            End If
            Principal.Text = "CONEXIÓN OK"
        Catch err As FbException
            MsgBox("ERROR DE CONEXIÓN A LA BASE DE DATOS.")
            Principal.Text = "ERROR DE CONEXIÓN A LA BASE DE DATOS."

        Catch ex As Exception
            MsgBox("ERROR.")
        End Try
    End Sub
    Sub desconectar_bd()
        Try
            conexion.ConnectionString = ccconeccion
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
            End If
        Catch ex As Exception
            MsgBox("ERROR.")
        End Try
    End Sub

    Function CARGA_DATATABLE(ByVal csql)
        Dim ADAPTADOR As New FbDataAdapter(csql, conexion)
        ' The builder attaches to the adapter so Update can generate insert, update and delete
        ' commands. The adapter is returned, not a table.
        Dim ds As New FbCommandBuilder(ADAPTADOR)
        Return ADAPTADOR
    End Function
    Function CONVIERTE_COLOR(ByVal Cadena As String)

        Dim Rojo As String
        Dim Verde As String
        Dim Azul As String
        Dim cadenahex As String


        ' Drops the first two characters and reverses the three byte pairs, so "0x0000FF" gives
        ' "#FF0000". Fewer than six characters after the first two throws.
        cadenahex = Cadena.Substring(2)
        Rojo = Microsoft.VisualBasic.Left(cadenahex, 2)
        Verde = Microsoft.VisualBasic.Left(cadenahex.Substring(2), 2)
        Azul = cadenahex.Substring(4)
        cadenahex = "#" & Azul & "" & Verde & "" & Rojo

        Return cadenahex

    End Function

    Function FORMATEA_TEXT_HTML(ByVal CTEXTO As String)
        Dim tamano As Integer
        Dim i As Integer
        Dim Cadena As String
        Dim caracter As String

        tamano = CTEXTO.Length
        Cadena = ""
        i = 1
        caracter = ""

        For i = 0 To tamano - 1
            caracter = CTEXTO.Substring(i, 1)
            ' Only carriage returns (13) become <BR/>. Line feeds are copied, so "a" CR LF "b"
            ' gives "a<BR/>" LF "b". Empty text returns "".
            If Microsoft.VisualBasic.Asc(caracter) = 13 Then
                Cadena = Cadena + "<BR/>"
            Else
                Cadena = Cadena + caracter
            End If
        Next

        Return Cadena
    End Function

End Module
