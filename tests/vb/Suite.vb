Imports System.Diagnostics
Imports System.Text
Imports FirebirdSql.Data.FirebirdClient

' Runs the suite's programs as their users start them, on databases the tests make.
Public Module Suite
    ''' <summary>
    ''' Found by walking up from the build output folder until a folder holds Suite.slnx; NewDb and
    ''' Exe build their paths on it.
    ''' </summary>
    Public ReadOnly Root As String = FindRoot()
    Public ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("MAILDIR"), "/var/lib/suite-mail")

    Private Function FindRoot() As String
        Dim d = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(d, "Suite.slnx"))
            ' The trailing slash is trimmed first so that GetDirectoryName goes up one level:
            ' "/r/x/bin/" becomes "/r/x/bin" and then "/r/x".
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    Public Function Conn(db As String) As String
        Return "User=SYSDBA;Password=<SYSDBA_PASSWORD>;Database=" & db & ";DataSource=127.0.0.1;Port=3050;Charset=UTF8"
    End Function

    ' A new database from a script of db/, then the test's own SQL; returns its connection string.
    Public Function NewDb(script As String, ParamArray sqls() As String) As String
        ' The GUID in "N" format is 32 hex digits with no dashes, so each call gets its own
        ' database file and tests never share one.
        Dim db = "/tmp/suitetest-" & Guid.NewGuid().ToString("N") & ".fdb"
        Dim p = Process.Start(New ProcessStartInfo("bash", Root & "/scripts/newdb " & db & " " & Root & "/db/" & script) With {.UseShellExecute = False})
        p.WaitForExit()
        ' A nonzero exit from scripts/newdb fails the test before any of the test's SQL runs.
        Assert.Equal(0, p.ExitCode)
        Exec(Conn(db), sqls)
        Return Conn(db)
    End Function

    ''' <summary>
    ''' Opens one connection per call and runs the statements in the given order, each with
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Sub Exec(cs As String, ParamArray sqls() As String)
        Using c As New FbConnection(cs)
            c.Open()
            For Each s In sqls
                Using cmd As New FbCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Holds the whole result in memory, with one object array per row sized by FieldCount;
    ''' database nulls arrive as DBNull.Value from GetValues.
    ''' </summary>
    Public Function Rows(cs As String, sql As String) As List(Of Object())
        Dim r As New List(Of Object())
        Using c As New FbConnection(cs)
            c.Open()
            Using rd = New FbCommand(sql, c).ExecuteReader()
                While rd.Read()
                    Dim v(rd.FieldCount - 1) As Object
                    rd.GetValues(v)
                    r.Add(v)
                End While
            End Using
        End Using
        Return r
    End Function

    Public Function Scalar(cs As String, sql As String) As Object
        ' First column of the first row; an empty result throws on the index.
        Return Rows(cs, sql)(0)(0)
    End Function

    Public Class Run
        Public Output As String
        Public Dialogs As New List(Of String)
        Public ExitCode As Integer
    End Class

    ' Starts a built program with mono. Each window whose title matches a pattern of answer is read
    ' (Ctrl+C, then the clipboard) into Dialogs as "title: text", then answered with Return and Escape,
    ' or with the xdotool commands after a ">" in the pattern ("key End;type x;key Escape"). The program is
    ' ended when a window titled leftOpen shows, as its user would close it. lang is the system's language.
    Public Function Start(exe As String, args As IEnumerable(Of String), Optional answer As String() = Nothing, Optional workDir As String = Nothing, Optional seconds As Integer = 90, Optional leftOpen As String = Nothing,
                          Optional lang As String = "es_ES.UTF-8") As Run
        ' Each argument is wrapped in quotes with backslashes and quotes escaped, so mono gets it
        ' as one argument: a"b is passed as "a\"b".
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "\\").Replace("""", "\""") & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = If(workDir, Path.GetDirectoryName(exe))}
        info.EnvironmentVariables("LANG") = lang
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("DISPLAY") = Display
        Dim run As New Run
        Dim out As New StringBuilder
        Dim p As New Process With {.StartInfo = info}
        ' Both streams feed one builder and their handlers run on other threads, hence the lock;
        ' Output keeps stdout and stderr lines in arrival order.
        AddHandler p.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock out : out.AppendLine(e.Data) : End SyncLock
        AddHandler p.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock out : out.AppendLine(e.Data) : End SyncLock
        ' Window ids already answered, so a dialog that is still open on a later poll is not
        ' captured twice.
        Dim seen As New HashSet(Of String)
        ' One Start at a time owns the display and the clipboard, so windows and copied text from
        ' two programs cannot mix.
        SyncLock Screen
            p.Start()
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            Dim limit = DateTime.Now.AddSeconds(seconds)
            ' Polls every 300 ms; past the time limit, or once the leftOpen window is visible, the
            ' program is killed.
            While Not p.WaitForExit(300)
                ' xdotool takes the name as a regular expression, anchored here to the whole
                ' title.
                If DateTime.Now > limit OrElse (leftOpen IsNot Nothing AndAlso Tool("xdotool", "search --onlyvisible --name ""^" & leftOpen & "$""") <> "") Then p.Kill() : Exit While
                For Each pattern In If(answer, {})
                    Dim title = pattern.Split(">"c)(0)
                    ' "Error>key End;type x" gives the title "Error" and the actions "key End;type
                    ' x"; a pattern without ">" gets "key Return Escape".
                    Dim actions = If(pattern.Contains(">"), pattern.Substring(title.Length + 1), "key Return Escape")
                    For Each id In Tool("xdotool", "search --name ""^" & title & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If Not seen.Add(id) Then Continue For
                        ' Gives the window time to draw and take keys before it is asked to copy.
                        Threading.Thread.Sleep(300)
                        ' Empties the clipboard so that a dialog which copies nothing reads as
                        ' empty text, not as the previous dialog's text.
                        Tool("sh", "-c ""xclip -i -selection clipboard /dev/null >/dev/null 2>&1""")
                        Tool("xdotool", "key --window " & id & " ctrl+c")
                        Threading.Thread.Sleep(300)
                        run.Dialogs.Add(Tool("xdotool", "getwindowname " & id).Trim() & ": " & Tool("xclip", "-o -selection clipboard"))
                        For Each action In actions.Split(";"c)
                            Dim verb = action.Split(" "c)(0)
                            ' Puts "--window id" after the verb: "type x" becomes "type --window
                            ' 123 x".
                            Tool("xdotool", verb & " --window " & id & action.Substring(verb.Length))
                        Next
                    Next
                Next
            End While
        End SyncLock
        ' Waiting without a timeout also lets the asynchronous output handlers finish, so Output
        ' is complete.
        p.WaitForExit()
        run.ExitCode = p.ExitCode
        run.Output = out.ToString()
        Return run
    End Function

    ''' <summary>
    ''' Shared by the program under test and every helper tool, so all of them use the same X
    ''' display.
    ''' </summary>
    Private ReadOnly Display As String = If(Environment.GetEnvironmentVariable("DISPLAY"), ":99")
    Private ReadOnly Screen As New Object

    ''' <summary>
    ''' Runs a helper and returns its stdout. Output is read asynchronously before the wait so a
    ''' full pipe cannot stall the tool; after 5 seconds it is killed and what it wrote is returned.
    ''' </summary>
    Private Function Tool(name As String, args As String) As String
        Dim info As New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Encoding.UTF8}
        info.EnvironmentVariables("DISPLAY") = Display
        Using p = Process.Start(info)
            Dim o = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(5000) Then p.Kill()
            Return o.Result
        End Using
    End Function

    Public Function Exe(part As String, name As String) As String
        ' Exe("a", "b") gives Root/a/src/bin/Debug/net48/b.exe.
        Return Path.Combine(Root, part, "src", "bin", "Debug", "net48", name & ".exe")
    End Function

    ' The message of the SMTP server's maildir whose subject is the given one, with base64 parts decoded.
    Public Function Mail(subject As String) As String
        ' Only the new/ folder is searched, and the first matching file in GetFiles order wins;
        ' Nothing means no match.
        For Each f In Directory.GetFiles(Path.Combine(MailDir, "new"))
            Dim text = File.ReadAllText(f)
            ' The whole Subject line must match, with either line ending, so a subject that only
            ' begins with the given one is not taken.
            If text.Contains(vbLf & "Subject: " & subject & vbLf) OrElse text.Contains(vbLf & "Subject: " & subject & vbCrLf) Then
                ' The decoded parts follow the raw text, so tests can search for a string in
                ' either form.
                Return text & Decoded(text)
            End If
        Next
        Return Nothing
    End Function

    Private Function Decoded(text As String) As String
        Dim sb As New StringBuilder
        ' Splits at blank lines; each block that parses as base64 is decoded, and the others, such
        ' as headers, throw FormatException and are skipped.
        For Each block In text.Split({vbLf & vbLf, vbCrLf & vbCrLf}, StringSplitOptions.None)
            Try
                sb.AppendLine(Encoding.UTF8.GetString(Convert.FromBase64String(block.Trim())))
            Catch ex As FormatException
            End Try
        Next
        Return sb.ToString()
    End Function
End Module

' An SMTP server on a free port of this machine that asks for a login: it keeps the "user:password"
' it is given and accepts one message.
Public Class SmtpConLogin
    ''' <summary>
    ''' Port 0 lets the system choose a free port; the chosen one is read back after Start.
    ''' </summary>
    Public ReadOnly Port As Integer
    Public Login As String
    Private ReadOnly listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)

    Public Sub New()
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        ' Accepts a single connection; Serve runs on a pool thread, and Login is set there.
        listener.BeginAcceptTcpClient(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(ar As IAsyncResult)
        ' CRLF line endings and AutoFlush send each reply to the client at once.
        Using client = listener.EndAcceptTcpClient(ar), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim base64 = Function(s As String) Text.Encoding.UTF8.GetString(Convert.FromBase64String(s))
            writer.WriteLine("220 prueba")
            Dim line = reader.ReadLine()
            ' Serves commands until QUIT or until the client closes the stream.
            While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                If line.StartsWith("EHLO") Then
                    ' A "250-" continuation line, then the final "250 " line that offers AUTH
                    ' LOGIN.
                    writer.WriteLine("250-prueba" & vbCrLf & "250 AUTH LOGIN")
                ElseIf line.StartsWith("AUTH LOGIN") Then
                    ' Two 334 prompts, each answered by one base64 line from the client; the
                    ' decoded user and password are joined with a colon.
                    writer.WriteLine("334 VXNlcm5hbWU6")
                    Dim user = base64(reader.ReadLine())
                    writer.WriteLine("334 UGFzc3dvcmQ6")
                    Login = user & ":" & base64(reader.ReadLine())
                    writer.WriteLine("235 ok")
                ElseIf line.StartsWith("DATA") Then
                    writer.WriteLine("354 go")
                    ' The message body is read and thrown away up to the lone "." line.
                    While reader.ReadLine() <> "."
                    End While
                    writer.WriteLine("250 ok")
                Else
                    writer.WriteLine("250 ok")
                End If
                line = reader.ReadLine()
            End While
            writer.WriteLine("221 bye")
        End Using
        ' Stopping after one session means the server takes no further connections.
        listener.Stop()
    End Sub
End Class
