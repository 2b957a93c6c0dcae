' EnvioEmail (001) started as its users do: mono EnvioEmail.exe "<connection>" ["<filter>"].
Public Class EnvioEmailTests
    ''' <summary>
    ''' Eight hex characters from a new GUID go into every subject, so each subject is unique to
    ''' this test instance, and a mail looked up by subject is this test's own.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private Const Cuenta As String = "insert into EMAILS_CONFIGURACION (NOMBRECUENTA, SMTP, PUERTOSMTP, FIRMA, ADJUNTOFIRMA, ACUSE, SMTPAUTENTICACION, CONTRASENIA) values ('ventas@empresa.test', '127.0.0.1', 2525, "

    ''' <summary>
    ''' texto and html are spliced between the quotes as they stand, so a test can insert an SQL
    ''' expression, as the ascii_char line break below does. For example, Email(2, 1, "Dos") gives
    ''' the subject "Asunto &lt;Tag&gt; 2".
    ''' </summary>
    Private Function Email(id As Integer, cuenta As Integer, texto As String, Optional html As String = "") As String
        Return "insert into EMAILS (ID_EMAILS, ID_EMAILS_CONFIGURACION, ASUNTO, TEXTO, HTML) values (" & id & ", " & cuenta & ", 'Asunto " & Tag & " " & id & "', '" & texto & "', '" & html & "')"
    End Function

    Private Function Para(id As Integer, correo As String, Optional tipo As String = "PARA") As String
        Return "insert into EMAILS_CUENTAS (ID_EMAILS, TIPO, CORREO) values (" & id & ", '" & tipo & "', '" & correo & "')"
    End Function

    Private Function Envio(cs As String, ParamArray filtro() As String) As Run
        Return Start(Exe("001_EnvioEmail", "EnvioEmail"), {cs}.Concat(filtro), {"EnvioEmail"})
    End Function

    ''' <summary>
    ''' Returns the ids of rows marked sent ('a') with today's send date and a send time,
    ''' comma-joined in order, such as "1,2". A send date stored as some other day drops the row
    ''' from the list.
    ''' </summary>
    Private Function Enviados(cs As String) As String
        Return String.Join(",", Rows(cs, "select ID_EMAILS from EMAILS where ENVIADO = 'a' and FECHA_ENVIO = current_date and HORA_ENVIO is not null order by 1").Select(Function(r) r(0).ToString()))
    End Function

    <Fact>
    Public Sub SendsEveryQueuedEmailAndMarksItSent()
        Dim cs = NewDb("empresa.sql", Cuenta & "'', '', '', '', '')", Email(1, 1, "Uno"), Para(1, "a@dest.test"), Email(2, 1, "Dos"), Para(2, "b@dest.test"))
        Dim run = Envio(cs)
        Assert.Empty(run.Dialogs)
        Assert.Contains("To: a@dest.test", Mail("Asunto " & Tag & " 1"))
        Assert.Contains("To: b@dest.test", Mail("Asunto " & Tag & " 2"))
        Assert.Equal("1,2", Enviados(cs))
        ' On a system whose short date reads month first the send date is stored the same.
        Exec(cs, Email(3, 1, "Tres"), Para(3, "c@dest.test"))
        ' This runs the program directly rather than through Envio, so the process gets the
        ' en_US.UTF-8 locale.
        Start(Exe("001_EnvioEmail", "EnvioEmail"), {cs, "ID_EMAILS = 3"}, {"EnvioEmail"}, lang:="en_US.UTF-8")
        Assert.Equal("1,2,3", Enviados(cs))
    End Sub

    <Fact>
    Public Sub WithAFilterSendsOnlyTheRowsItSelects()
        Dim cs = NewDb("empresa.sql", Cuenta & "'', '', '', '', '')", Email(1, 1, "Uno"), Para(1, "a@dest.test"), Email(2, 1, "Dos"), Para(2, "b@dest.test"))
        Envio(cs, "ID_EMAILS = 2")
        Assert.Null(Mail("Asunto " & Tag & " 1"))
        Assert.NotNull(Mail("Asunto " & Tag & " 2"))
        Assert.Equal("2", Enviados(cs))
    End Sub

    <Fact>
    Public Sub ReportsRowsWithoutAccountRecipientValidAddressServerOrAttachmentAndLeavesThemUnsent()
        ' There are six queued rows, one per case. Row 1 names account 0, which no row has. Row 2
        ' has only a COPIA recipient. Row 3 has an address that is not one. Row 4 uses the second
        ' account, whose SMTP port is 1. Row 5 has an attachment file that does not exist. Row 6
        ' is complete.
        Dim cs = NewDb("empresa.sql", Cuenta & "'', '', '', '', '')",
                       "insert into EMAILS_CONFIGURACION (NOMBRECUENTA, SMTP, PUERTOSMTP) values ('ventas@empresa.test', '127.0.0.1', 1)",
                       Email(1, 0, "Sin cuenta"), Para(1, "a@dest.test"),
                       Email(2, 1, "Sin PARA"), Para(2, "c@dest.test", "COPIA"),
                       Email(3, 1, "Mal correo"), Para(3, "no es correo"),
                       Email(4, 2, "Sin servidor"), Para(4, "e@dest.test"),
                       Email(5, 1, "Sin adjunto"), Para(5, "f@dest.test"), "insert into EMAILS_ADJUNTOS (ID_EMAILS, FICHERO) values (5, '/tmp/no-existe-" & Tag & ".pdf')",
                       Email(6, 1, "Bien"), Para(6, "d@dest.test"))
        ' Every failure is gathered into one dialog, and only row 6 ends up marked sent.
        Dim dialog = Assert.Single(Envio(cs).Dialogs)
        Assert.Contains("Se han encontrado los siguientes errores", dialog)
        Assert.Contains("No ha seleccionado una cuenta de envio", dialog)
        Assert.Contains("Debe especificar una cuenta destino de tipo PARA.", dialog)
        Assert.Contains("No se puedo añadir correo : no es correo", dialog)
        Assert.Contains("Enviando email para: e@dest.test", dialog)
        Assert.Contains("No se puedo adjuntar el fichero /tmp/no-existe-" & Tag & ".pdf", dialog)
        Assert.Null(Mail("Asunto " & Tag & " 5"))
        Assert.Equal("6", Enviados(cs))
    End Sub

    <Fact>
    Public Sub AccountWithAuthenticationSendsWithItsCredentials()
        ' The last two values set SMTPAUTENTICACION to 'a' and the password to secreto.
        Dim cs = NewDb("empresa.sql", Cuenta & "'', '', '', 'a', 'secreto')", Email(1, 1, "Uno"), Para(1, "a@dest.test"))
        Envio(cs)
        Assert.NotNull(Mail("Asunto " & Tag & " 1"))
        Assert.Equal("1", Enviados(cs))
        ' A server that asks for a login gets the account's SMTP user, not its name.
        Dim servidor As New SmtpConLogin()
        ' This points the account at a server that demands a login, and gives the account an SMTP
        ' user that differs from NOMBRECUENTA.
        Exec(cs, "update EMAILS_CONFIGURACION set PUERTOSMTP = " & servidor.Port & ", SMTPUSER = 'usuario.smtp'", Email(2, 1, "Dos"), Para(2, "b@dest.test"))
        Envio(cs, "ID_EMAILS = 2")
        ' The expected value pairs the SMTPUSER value with the account's password.
        Assert.Equal("usuario.smtp:secreto", servidor.Login)
        Assert.Equal("1,2", Enviados(cs))
    End Sub

    <Fact>
    Public Sub PlainTextIsWrappedInHtmlWithBreaksAndTheSignatureWithItsWebLogo()
        ' ACUSE 'a' asks for a notification to the account address. The signature contributes an
        ' hr rule, its logo URL as an img source, and its text.
        Dim cs = NewDb("empresa.sql", Cuenta & "'Un saludo', 'http://logo.test/l.png', 'a', '', '')",
                       Email(1, 1, "Hola' || ascii_char(13) || ascii_char(10) || 'mundo"), Para(1, "a@dest.test"))
        Envio(cs)
        Dim m = Mail("Asunto " & Tag & " 1")
        Assert.Contains("Disposition-Notification-To: ventas@empresa.test", m)
        ' The CR LF inside the text comes out as <BR/> in front of the line break.
        Assert.Contains("<HTML> <HEADER></HEADER> <BODY> <p>Hola<BR/>" & vbLf & "mundo</p> <hr style=""color: #0056b2;"" /> <p> <img src =""http://logo.test/l.png ""> </p> <p> Un saludo</p></BODY></HTML>", m)
    End Sub

    <Fact>
    Public Sub HtmlBodyIsSentAsItIsWithTheSignatureLogoAndAttachmentsAsFiles()
        Dim logo = Path.GetTempFileName()
        Dim adjunto = Path.Combine(Path.GetTempPath(), "factura-" & Tag & ".txt")
        File.WriteAllText(logo, "logo")
        File.WriteAllText(adjunto, "factura")
        ' The first account's ADJUNTOFIRMA is a local file, which is attached under its own name
        ' instead of being shown as an img. The second Cuenta row is account 2, with no signature.
        Dim cs = NewDb("empresa.sql", Cuenta & "'Firma', '" & logo & "', '', '', '')",
                       Email(1, 1, "<b>Hola</b>", "a"), Para(1, "a@dest.test"),
                       "insert into EMAILS_ADJUNTOS (ID_EMAILS, FICHERO) values (1, '" & adjunto & "')",
                       Cuenta & "'', '', '', '', '')", Email(2, 2, "<b>Adios</b>", "a"), Para(2, "b@dest.test"))
        Envio(cs)
        Dim m = Mail("Asunto " & Tag & " 1")
        ' With HTML set, the body is sent as written, and the signature's HTML follows it
        ' directly.
        Assert.Contains("<b>Hola</b><HTML> <HEADER></HEADER><BODY>  <p> Firma</p></BODY></HTML>", m)
        Assert.Contains("name=factura-" & Tag & ".txt", m)
        Assert.Contains("name=" & Path.GetFileName(logo), m)
        ' Without a signature the HTML body is still sent as HTML.
        Assert.Contains("Content-Type: text/html", Mail("Asunto " & Tag & " 2"))
    End Sub

    <Fact>
    Public Sub RecipientsAreGroupedIntoToCcAndBcc()
        ' The recipients are two PARA rows, one COPIA, one 'copia oculta', and one PARA with an
        ' empty address.
        Dim cs = NewDb("empresa.sql", Cuenta & "'', '', '', '', '')", Email(1, 1, "Uno"),
                       Para(1, "a@dest.test"), Para(1, "b@dest.test"), Para(1, "c@dest.test", "COPIA"),
                       Para(1, "d@dest.test", "copia oculta"), Para(1, "", "PARA"))
        Envio(cs)
        Dim m = Mail("Asunto " & Tag & " 1")
        ' Both PARA addresses share one To header, and the empty PARA address is left out.
        Assert.Contains("To: a@dest.test, b@dest.test", m)
        Assert.Contains("Cc: c@dest.test", m)
        ' The text before X-RcptTo holds the headers the recipients see. The hidden copy must not
        ' end a line there, yet it still appears among the addresses after X-RcptTo.
        Assert.DoesNotContain("d@dest.test" & vbLf, m.Split({"X-RcptTo"}, StringSplitOptions.None)(0))
        Assert.Contains("X-RcptTo: a@dest.test, b@dest.test, c@dest.test, d@dest.test", m)
    End Sub
End Class
