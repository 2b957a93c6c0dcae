' Keeps two shared Firebird connections for the whole program, the company one in conexion and the
' common one in oFBALTALIN, with small helpers for dialogs, colours and HTML text. The connect
' routines store the connection string first and open only a closed connection, so a repeated call
' leaves an open one alone. Failures show a message box and are not rethrown, so callers go on
' with whatever state the connection has. CARGA_DATATABLE uses conexion, so conectar_bd must
' succeed before it.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Security.Cryptography

Module funciones
    Public conexion As New FbConnection
    Public ccconeccion As String
    ' The common database's connection and its string.
    Public oFBALTALIN As New FbConnection
    Public cConexionComun As String


    ''' <summary>
    ''' A Firebird error also sets the main form's title, so the failure stays visible after the
    ''' message box closes; any other error shows only a generic message.
    ''' </summary>
    Sub conectar_bd(ByRef cStringconexion)
        ' Kept so DESCONECTAR_DBEMP reassigns the same string.
        ccconeccion = cStringconexion
        Try
            conexion.ConnectionString = cStringconexion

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
    ''' <summary>
    ''' Unlike conectar_bd, every error here gives the same message and leaves the form title
    ''' unchanged.
    ''' </summary>
    Sub CONECTAR_FBALTALIN(ByVal cStringconexion As String)
        cConexionComun = cStringconexion
        Try
            oFBALTALIN.ConnectionString = cConexionComun
            If oFBALTALIN.State = ConnectionState.Closed Then
                oFBALTALIN.Open()
            End If
        Catch ex As Exception
            MsgBox("ERROR DE CONEXIÓN A LA BASE DE DATOS COMÚN.")
        End Try
    End Sub
    Sub DESCONECTAR_DBCOMUN()
        If oFBALTALIN.State = ConnectionState.Open Then
            oFBALTALIN.Close()
        End If
    End Sub
    Sub DESCONECTAR_DBEMP()
        Try
            conexion.ConnectionString = ccconeccion
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
            End If
        Catch ex As Exception
            MsgBox("ERROR.")
        End Try
    End Sub

    ' The Windows major version as text; empty on another system.
    Function getVersion() As String
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            Return ""
        End If
        Return Environment.OSVersion.Version.Major.ToString
    End Function

    ' Asks for a folder, from the current one, and returns its path; empty when the user cancels.
    Function SELECTOR_CARPERTA() As String
        Using selector As New FolderBrowserDialog With {.SelectedPath = Environment.CurrentDirectory}
            If selector.ShowDialog() = DialogResult.OK Then
                Return selector.SelectedPath
            End If
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Returns the adapter itself, not a filled table; the command builder attached to it lets the
    ''' adapter generate the update commands for a table it later fills.
    ''' </summary>
    Function CARGA_DATATABLE(ByVal csql)
        Dim ADAPTADOR As New FbDataAdapter(csql, conexion)
        Dim ds As New FbCommandBuilder(ADAPTADOR)
        Return ADAPTADOR
    End Function
    Function CONVIERTE_COLOR(ByVal Cadena As String)

        Dim Rojo As String
        Dim Verde As String
        Dim Azul As String
        Dim cadenahex As String


        ' Drops the first two characters and swaps the first and third pairs, so "0x112233"
        ' becomes "#332211"; the input needs at least two characters.
        cadenahex = Cadena.Substring(2)
        Rojo = Microsoft.VisualBasic.Left(cadenahex, 2)
        Verde = Microsoft.VisualBasic.Left(cadenahex.Substring(2), 2)
        Azul = cadenahex.Substring(4)
        cadenahex = "#" & Azul & "" & Verde & "" & Rojo

        Return cadenahex

    End Function

    ''' <summary>
    ''' Only carriage returns become "&lt;BR/&gt;", and line feeds stay, so "a" &amp; vbCrLf &amp;
    ''' "b" becomes "a&lt;BR/&gt;" &amp; vbLf &amp; "b".
    ''' </summary>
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
            If Microsoft.VisualBasic.Asc(caracter) = 13 Then
                Cadena = Cadena + "<BR/>"
            Else
                Cadena = Cadena + caracter
            End If
        Next

        Return Cadena
    End Function

End Module
