' A stand-in for Microsoft.VisualBasic's Shell where it fails here: Mono's Shell finds no program named
' by a relative path such as .\Save_blockFB.exe. This one turns that path into a full one, from the
' current folder, and hands the call on to the real Shell.
Imports System.IO

Friend Module MonoShell
    Function Shell(PathName As String, Optional Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional Wait As Boolean = False, Optional Timeout As Integer = -1) As Integer
        Dim linea = PathName.TrimStart()
        Dim fin = If(linea.StartsWith(""""), linea.IndexOf(""""c, 1) + 1, linea.IndexOf(" "c))
        If fin <= 0 Then fin = linea.Length
        Dim programa = Path.GetFullPath(linea.Substring(0, fin).Trim(""""c).Replace("\"c, Path.DirectorySeparatorChar))
        Return Interaction.Shell("""" & programa & """" & linea.Substring(fin), Style, Wait, Timeout)
    End Function
End Module
