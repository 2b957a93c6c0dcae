Imports FirebirdSql.Data.FirebirdClient
Public Class Principal

    ''' <summary>
    ''' Sends queued emails in one pass: it reads the company id and an optional filter from the
    ''' command line, connects, counts the matching EMAILS rows to size the progress bar, and then
    ''' handles each row in turn. For each row it collects recipients from EMAILS_CUENTAS, the
    ''' sending account from EMAILS_CONFIGURACION and files from EMAILS_ADJUNTOS, sends through
    ''' SmtpClient and marks the row as sent. Problems from all rows build up in alertaCorreo, which
    ''' is shown in one message box at the end, and then the form closes itself.
    ''' </summary>
    Private Sub Principal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Makes the form visible before the long loop so the progress bar and the title counter
        ' are on screen while the mail goes out.
        Me.Visible = True
        'llega el ID_EMPRESA y el filtro
        '---------------------------------------------------

        Dim datos() As String = Environment.GetCommandLineArgs
        Dim instruccion As FbCommand
        Dim instrucc_cuentas_todos As FbCommand
        ' This company id is used only when no argument is passed, and it goes to conectar_bd as
        ' it stands.
        Dim ID_EMPRESA As String = "HP2012:EMPRE001"
        Dim str_ValoresRecuperados As String = ""

        Dim str_sel As String
        Dim str_count As String
        Dim str_leer_configuracion As String

        Dim reader_empleado As FbDataReader
        Dim reader_emailManual As FbDataReader
        Dim reader_cuantos As FbDataReader
        Dim str_email_manual As String

        Dim str_leer_email_empleado As String
        Dim instruccion_emailDefecto As FbCommand

        Dim str_asunto As String
        Dim str_HTML As String
        Dim str_sCC As String
        Dim str_sCCO As String
        Dim str_para As String
        Dim str_adjunto As String
        Dim str_adjuntos As String
        Dim def_asunto As String
        Dim def_texto As String
        Dim id_plantilla As Integer
        Dim id_email_configuracion As Integer
        Dim id_emailcon As Integer
        Dim id_email As Integer
        Dim order_by As String
        Dim reader_enviar As FbDataReader
        Dim instruccion_enviar As FbCommand

        Dim str_nombre_cuenta As String
        Dim str_smtp As String
        Dim str_smtpuser As String
        Dim str_contrasenia As String
        Dim str_firma As String

        Dim str_smtpautentificacion As String
        Dim bol_usarssl As Boolean
        Dim bol_activarAcuse As Boolean
        Dim int_puertosmtp As Integer
        Dim int_puertosmtpssl As Integer

        '-- envio de email
        Dim MailServer As Net.Mail.SmtpClient
        Dim Send As Net.Mail.MailMessage

        Dim str_SqlAdjuntos As String
        Dim readerAdjunto As FbDataReader
        Dim instrucAdjunto As FbCommand
        Dim str_adjuntoemail As String

        Dim e_smtp As Net.Mail.SmtpException

        Dim fecha As String
        Dim hora As String
        Dim minuto As String
        Dim str_fecha As String
        Dim str_hora As String
        Dim alertaCorreo As String
        Dim update_enviados As String
        Dim actual_enviado As FbCommand

        Dim enviado As Boolean
        Dim e_genera As Exception
        Dim e_cc As Exception
        Dim e_copiaOculta As Exception
        Dim e_adjunt_firma As Exception
        Dim e_adjunto As Exception
        Dim e_envio As Exception

        Dim err_estado As Net.Mail.SmtpStatusCode
        Dim str_errorConocido As String

        '---------------------------------------------------

        If datos.Count > 1 Then
            ID_EMPRESA = datos(1)
            If datos.Count > 2 Then
                str_ValoresRecuperados = datos(2)
            End If
        Else
        End If

        '--------- conectamos con la bd
        conectar_bd(ID_EMPRESA)
        ' Every FbCommand below runs on conexion after conectar_bd has been called with the
        ' company id. These resets give each accumulator a known starting value before the loop.
        id_plantilla = 0
        id_email_configuracion = 0
        id_emailcon = 0
        id_email = 0
        str_email_manual = ""
        str_asunto = ""
        order_by = ""
        str_para = ""
        def_asunto = ""
        str_sCC = ""
        str_sCCO = ""
        def_texto = ""
        str_adjuntos = ""
        alertaCorreo = ""
        str_HTML = ""

        '----------------------------------------------
        '------ DEFINIMOS TODOS LA SELECT  ------------
        'Leemos los mail que tenga asignado el empleado
        str_sel = "SELECT * FROM EMAILS "
        ' The count query takes the same optional filter as the SELECT, so NUM is the number of
        ' rows the main loop will read and can serve as the progress bar maximum.
        str_count = "select COUNT(ID_EMAILS) AS NUM from emails"

        ' The filter text is appended verbatim after WHERE, so the caller must pass a complete SQL
        ' condition on EMAILS columns. With no third argument, every row of EMAILS is processed.
        If str_ValoresRecuperados.Length > 0 Then
            str_sel += " WHERE " + str_ValoresRecuperados
            str_count = str_count & " WHERE " & str_ValoresRecuperados
        Else
        End If

        '--- ponemos el proce bar
        Dim cuantos As Integer = 0
        ' contador counts the rows read so far and drives both the progress bar value and the "n /
        ' total" title.
        Dim contador As Integer = 0
        Dim todo As Boolean = True


        instruccion = New FbCommand(str_sel, conexion)
        ' The main reader stays open for the whole loop while the recipient, configuration,
        ' attachment and update commands run on the same connection.
        reader_emailManual = instruccion.ExecuteReader()


        instrucc_cuentas_todos = New FbCommand(str_count, conexion)
        reader_cuantos = instrucc_cuentas_todos.ExecuteReader()
        ' If the count query returns no row, cuantos stays 0 and the progress bar maximum is 0.
        If reader_cuantos.Read Then
            cuantos = reader_cuantos.Item("NUM")
        End If

        Me.Text = "Enviando correos " + "0" + " / " & cuantos.ToString
        PRGBAR.Minimum = 0
        PRGBAR.Maximum = cuantos


        While reader_emailManual.Read()
            contador = contador + 1

            PRGBAR.Value = contador
            Me.Text = "Enviando correos " + contador.ToString + " / " & cuantos.ToString

            todo = True
            '---- Leemos los datos necesarios para emaiailes del empleado
            '---------------------------------------------------------------------------
            id_email = reader_emailManual.Item("ID_EMAILS")
            ' TEXTO goes through ToString, unlike the other columns here. HTML holds the flag that
            ' is compared with "a" further down to decide whether TEXTO is already a full HTML
            ' body.
            id_plantilla = reader_emailManual.Item("ID_EMAILS_PLANTILLAS")
            id_email_configuracion = reader_emailManual.Item("ID_EMAILS_CONFIGURACION")
            def_asunto = reader_emailManual.Item("ASUNTO")
            def_texto = reader_emailManual.Item("TEXTO").ToString
            str_HTML = reader_emailManual.Item("HTML")


            'reseteamos los sCC sCCO parar
            str_sCC = ""
            str_sCCO = ""
            str_para = ""


            '******* averiguamos los destinatarios *************
            If id_email_configuracion = 0 Then

                ' An unassigned account (id 0) is recorded and blocks sending, but the code still
                ' goes on to look up recipients and configuration for this row.
                alertaCorreo = alertaCorreo & vbLf & "No ha seleccionado una cuenta de envio" & vbLf & "Compruebe la cuenta asignada al empleado actual"
                todo = False
            End If

            ' Each EMAILS_CUENTAS row for this email is one address tagged PARA, COPIA or COPIA
            ' OCULTA.
            str_leer_email_empleado = "SELECT TIPO, CORREO FROM EMAILS_CUENTAS WHERE ID_EMAILS = " & id_email.ToString

            instruccion_emailDefecto = New FbCommand(str_leer_email_empleado, conexion)
            reader_empleado = instruccion_emailDefecto.ExecuteReader()

            Dim tipo As String = ""
            Dim correo As String = ""
            ' Addresses are joined with ", " per type. For example, two PARA rows a and b give "a,
            ' b", a form that MailAddressCollection.Add accepts as several addresses. TIPO is
            ' compared upper-cased, and rows with another type or an empty CORREO add nothing.
            While reader_empleado.Read
                correo = reader_empleado.Item("CORREO")

                If correo.Length > 0 Then
                    tipo = reader_empleado.Item("TIPO")

                    If tipo.ToUpper = "PARA" Then
                        If str_para.Length > 0 Then
                            str_para = str_para & ", "
                        End If

                        str_para = str_para & "" & correo
                    End If

                    If tipo.ToUpper = "COPIA" Then
                        If str_sCC.Length > 0 Then
                            str_sCC = str_sCC & ", "
                        End If

                        str_sCC = str_sCC & "" & correo
                    End If

                    If tipo.ToUpper = "COPIA OCULTA" Then
                        If str_sCCO.Length > 0 Then
                            str_sCCO = str_sCCO & ", "
                        End If

                        str_sCCO = str_sCCO & "" & correo
                    End If
                End If
            End While
            reader_empleado.Close()

            '--- terminamos de leer los emails de defecto para el empleado *--

            '--- leemos la configuracion e info para mandar el mail ***
            str_leer_configuracion = "SELECT EMAIL.* FROM EMAILS_CONFIGURACION EMAIL " & _
                                            " WHERE EMAIL.ID_EMAILS_CONFIGURACION=" & id_email_configuracion.ToString

            ' If no configuration row exists for the id, the whole block below is skipped: the
            ' email is neither sent nor reported.
            instruccion_enviar = New FbCommand(str_leer_configuracion, conexion)
            reader_enviar = instruccion_enviar.ExecuteReader()

            If reader_enviar.Read() Then
                str_nombre_cuenta = reader_enviar.Item("NOMBRECUENTA")
                str_smtp = reader_enviar.Item("SMTP")
                str_smtpuser = reader_enviar.Item("SMTPUSER")
                str_contrasenia = reader_enviar.Item("CONTRASENIA")
                int_puertosmtp = reader_enviar.Item("PUERTOSMTP")
                int_puertosmtpssl = reader_enviar.Item("PUERTOSSL")
                str_adjunto = reader_enviar.Item("ADJUNTOFIRMA")
                str_smtpautentificacion = reader_enviar.Item("SMTPAUTENTICACION")

                ' Flags in EMAILS_CONFIGURACION count as on only when the column equals "a"; any
                ' other value means off.
                bol_usarssl = IIf(reader_enviar.Item("USARSSL") = "a", True, False)
                bol_activarAcuse = IIf(reader_enviar.Item("ACUSE") = "a", True, False)

                '---------------------------------------------------------------------

                str_firma = reader_enviar.Item("FIRMA").ToString


                If str_para.Length = 0 Then
                    alertaCorreo = alertaCorreo & vbLf & "Debe especificar una cuenta destino de tipo PARA."
                    todo = False
                End If

                '' con la cuenta con la que se envia
                If str_nombre_cuenta.Length = 0 Then
                    alertaCorreo = alertaCorreo & vbLf & "Debe especificar la cuenta desde la que enviar."
                    todo = False
                End If

                '' con el smtp 
                If str_smtp.Length = 0 Then
                    alertaCorreo = alertaCorreo & vbLf & "No se ha especificado el SMTP de la cuenta."
                    todo = False
                End If

                '' con el puerto
                If int_puertosmtp = 0 And Not (bol_usarssl And int_puertosmtpssl > 0) Then
                    alertaCorreo = alertaCorreo & vbLf & "No se ha especificado el puerto de la cuenta."
                    todo = False

                End If


                '' Si no ha saltado ningun error
                If todo = True Then

                    Send = New Net.Mail.MailMessage
                    MailServer = New Net.Mail.SmtpClient

                    ' When SSL is on and PUERTOSSL is positive, it overrides PUERTOSMTP. With SSL
                    ' on and PUERTOSSL 0, the plain port is kept.
                    If reader_enviar("USARSSL") = "a" Then
                        If int_puertosmtpssl > 0 Then
                            int_puertosmtp = int_puertosmtpssl
                        End If

                    End If

                    If reader_enviar("ACUSE") = "a" Then
                        ' The read-receipt header points at the sending account, which also serves
                        ' below as both the From address and its display name.
                        Send.Headers.Add("Disposition-Notification-To", str_nombre_cuenta)
                    End If
                    ' Asks the server to report only failed deliveries.
                    Send.DeliveryNotificationOptions = Net.Mail.DeliveryNotificationOptions.OnFailure

                    Send.From = New Net.Mail.MailAddress(str_nombre_cuenta, str_nombre_cuenta, System.Text.Encoding.UTF8)
                    Send.SubjectEncoding = System.Text.Encoding.UTF8
                    Send.BodyEncoding = System.Text.Encoding.UTF8
                    Send.Priority = Net.Mail.MailPriority.Normal

                    Send.Subject = def_asunto

                    Dim cadena_http As String = ""
                    Dim cadena_signature As String = ""
                    ' cadena_http holds the first four characters of ADJUNTOFIRMA, upper-cased.
                    ' "HTTP" means the value is a link embedded as an image in the signature; any
                    ' other value is treated as a file path and attached later.
                    If str_adjunto.Length > 0 Then
                        cadena_http = str_adjunto.Substring(0, 4).ToUpper
                    End If

                    ' The signature block is built only when FIRMA has text. It consists of outer
                    ' HTML tags when the template is already HTML, then a rule plus image for a
                    ' link logo if there is one, then the FIRMA paragraph.
                    If str_firma.Length > 0 Then
                        Send.IsBodyHtml = True

                        '--- abrimos el body con las etiquetas de html
                        ' comprobamos si esta marcada en la plantilla
                        If str_HTML = "a" Then
                            ' When HTML is "a", the signature carries its own HTML and BODY tags,
                            ' because it is appended after TEXTO instead of being wrapped together
                            ' with it.
                            cadena_signature = "<HTML> <HEADER></HEADER><BODY>  "
                        End If

                        'Comprobamos si hay logo o no para añadir
                        If str_adjunto.Length > 0 And cadena_http = "HTTP" Then
                            cadena_signature = cadena_signature & "<hr style=""color: #0056b2;"" /> " & _
                                   "<p> " & _
                                   "<img src =""" & str_adjunto & " ""> " & _
                                   "</p> "

                        End If

                        'Comprobamos si hay firma o no para añadir
                        cadena_signature = cadena_signature & "<p> " & str_firma & "</p>"

                        'comprobamos si hay que cerraar el body y la web
                        If str_HTML = "a" Then
                            cadena_signature = cadena_signature & "</BODY></HTML> "
                        End If

                    Else
                        Send.IsBodyHtml = False
                    End If

                    'comporbamos caracteres raros para enviarlo codificados
                    If str_HTML <> "a" Then
                        'creamos los parametros y se lo pasamos para comprobar caracteres raros
                        Send.IsBodyHtml = True
                        ' Plain text is passed through FORMATEA_TEXT_HTML and then wrapped in a
                        ' paragraph inside a full HTML page, with the signature placed after it.
                        def_texto = FORMATEA_TEXT_HTML(def_texto)

                        Send.Body = "<HTML> <HEADER></HEADER> <BODY> <p>" & def_texto & "</p> " & cadena_signature & "</BODY></HTML> "
                    Else
                        ' Both branches set IsBodyHtml to True, replacing what the signature step
                        ' chose. Stored HTML text is sent as it is, with the signature appended.
                        Send.IsBodyHtml = True
                        Send.Body = def_texto & cadena_signature

                    End If

                    'nos quedamos con la dirección principal y con la copia
                    Try
                        Send.To.Add(str_para)
                    Catch e_genera
                        alertaCorreo = alertaCorreo & vbLf & "No se puedo añadir correo : " & str_para
                    End Try

                    ''CC
                    If str_sCC.Length > 0 Then
                        Try
                            Send.CC.Add(str_sCC)
                        Catch e_cc
                            alertaCorreo = alertaCorreo & vbLf & "No se puedo añadir copia : " & str_sCC
                        End Try
                    End If

                    ''CCO
                    If str_sCCO.Length > 0 Then
                        Try
                            Send.Bcc.Add(str_sCCO)
                        Catch e_copiaOculta
                            alertaCorreo = alertaCorreo & vbLf & "No se puedo añadir copia oculta : " & str_sCCO
                        End Try
                    End If

                    '[---------- adjuntos------ ]
                    'leer y adjuntar Archivo

                    str_SqlAdjuntos = "SELECT * FROM EMAILS_ADJUNTOS WHERE ID_EMAILS = " & id_email.ToString


                    ' Attachment rows hold file paths in FICHERO, and each non-empty one is
                    ' attached from disk.
                    instrucAdjunto = New FbCommand(str_SqlAdjuntos, conexion)
                    readerAdjunto = instrucAdjunto.ExecuteReader


                    str_adjuntoemail = ""

                    While readerAdjunto.Read
                        str_adjuntoemail = readerAdjunto.Item("FICHERO")

                        If str_adjuntoemail.Length > 0 Then
                            Try
                                Send.Attachments.Add(New Net.Mail.Attachment(str_adjuntoemail))
                            Catch e_adjunto
                                alertaCorreo = alertaCorreo & vbLf & "No se puedo adjuntar el fichero " & str_adjuntoemail
                                todo = False
                            End Try
                        End If
                    End While
                    readerAdjunto.Close()

                    '-------------


                    If str_adjunto.Length > 0 And Not cadena_http = "HTTP" Then
                        Try

                            Send.Attachments.Add(New Net.Mail.Attachment(str_adjunto))

                        Catch e_adjunt_firma
                            alertaCorreo = alertaCorreo & vbLf & "No se puedo adjuntor el fichero de firma " & str_adjunto
                        End Try
                    End If

                    'envio con las configuraciones de la cuenta actual
                    MailServer.Host = str_smtp
                    ' The port is either the plain port or the SSL port that replaced it above.
                    MailServer.Port = int_puertosmtp
                    MailServer.EnableSsl = bol_usarssl

                    If str_smtpautentificacion = "a" Then
                        ' With the authentication flag set to "a", the stored user and password
                        ' are sent. Otherwise no credentials are set, and only the default ones
                        ' are switched off.
                        MailServer.Credentials = New System.Net.NetworkCredential(str_smtpuser, str_contrasenia)
                    Else
                        MailServer.UseDefaultCredentials = False
                    End If

                    Try

                        enviado = False
                        ' The inner handler swallows any exception that is not an SmtpException,
                        ' leaving enviado False with no alert. An SmtpException passes through to
                        ' the outer Catch e_smtp, which records the reason.
                        Try
                            If todo = True Then
                                MailServer.Send(Send)
                                enviado = True
                            End If
                        Catch e_envio When Not TypeOf e_envio Is Net.Mail.SmtpException

                        End Try


                        If enviado = True Then
                            ' The date is formatted with the invariant culture as dd/MM/yyyy so
                            ' the positions used below are fixed.
                            fecha = DateTime.Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                            hora = DateTime.Now.Hour
                            minuto = DateTime.Now.Minute

                            ' Hour and Minute are integers turned into strings, so single digits
                            ' get a leading zero: 9 and 5 become "09" and "05", giving "09:05".
                            If hora.Length = 1 Then
                                hora = "0" & hora
                            End If

                            If minuto.Length = 1 Then
                                minuto = "0" & minuto
                            End If

                            ' Characters 3-4 are the month, 0-1 the day and 8-9 the last two
                            ' digits of the year, so dd/MM/yyyy becomes MM/dd/yy.
                            str_fecha = fecha.Substring(3, 2) & "/" & fecha.Substring(0, 2) & "/" & fecha.Substring(8, 2)
                            str_hora = hora & ":" & minuto

                            ' Marks the row, found by its ID_EMAILS, as sent with "a", and stores
                            ' FECHA_ENVIO and HORA_ENVIO as the strings just built.
                            update_enviados = "UPDATE EMAILS SET  ENVIADO ='a', FECHA_ENVIO ='" & str_fecha & "', " & _
                           "HORA_ENVIO ='" & str_hora & "'  where ID_EMAILS = " & id_email.ToString
                            actual_enviado = New FbCommand(update_enviados, conexion)
                            actual_enviado.ExecuteNonQuery()
                            actual_enviado = Nothing
                            update_enviados = Nothing

                        End If

                    Catch e_smtp
                        ' Each SMTP failure adds the recipient list and, for the status codes
                        ' checked below, a Spanish explanation. str_errorConocido records whether
                        ' any of them matched.
                        alertaCorreo = alertaCorreo & vbLf & "Enviando email para: " & Trim(str_para) & vbLf
                        err_estado = e_smtp.StatusCode
                        str_errorConocido = ""


                        If err_estado = Net.Mail.SmtpStatusCode.MailboxBusy Then
                            alertaCorreo = alertaCorreo & vbLf & "El buzón de destino se está utilizando en estos momentos."
                            str_errorConocido = "a"
                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.MailboxUnavailable Then
                            alertaCorreo = alertaCorreo & vbLf & _
                            "No se ha encontrado el buzón de destino o no se ha podido obtener acceso al mismo."
                            str_errorConocido = "a"
                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.MailboxNameNotAllowed Then
                            alertaCorreo = alertaCorreo & vbLf & "La sintaxis utilizada para especificar el buzón de destino es incorrecta."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.SyntaxError Then
                            alertaCorreo = alertaCorreo & vbLf & "La sintaxis utilizada para especificar un comando o parámetro es incorrecta."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.LocalErrorInProcessing Then
                            alertaCorreo = alertaCorreo & vbLf & "El servicio SMTP no puede completar la solicitud." & _
                            "Este error puede producirse si la dirección IP del cliente no puede resolverse (es decir, si una búsqueda inversa produjo un error)." & _
                            "También puede recibir este error si el dominio del cliente se ha identificado como una retransmisión " & _
                            "abierta u origen para el correo electrónico no solicitado (spam)." & _
                            "Para obtener información detallada, vea el documento RFC 2505, que está disponible en http://www.ietf.org."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.GeneralFailure Then
                            alertaCorreo = alertaCorreo & _
                            vbLf & "No se ha podido llevar a cabo la transacción. Se recibe este error cuando no se puede encontrar el host SMTP especificado."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.ClientNotPermitted Then
                            alertaCorreo = alertaCorreo & vbLf & _
                            "No se ha autenticado el cliente o no tiene permiso para enviar correo utilizando el host SMTP especificado."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.MustIssueStartTlsFirst Then
                            alertaCorreo = alertaCorreo & vbLf & _
                            "El servidor SMTP está configurado para aceptar únicamente conexiones TLS y el cliente SMTP está intentando conectarse utilizando una conexión que no es TLS." & _
                            "Para solucionarlo, el usuario deberá establecer EnableSsl=true en el cliente SMTP."
                            str_errorConocido = "a"

                        End If

                        If err_estado = Net.Mail.SmtpStatusCode.TransactionFailed Then
                            alertaCorreo = alertaCorreo & vbLf & "La configuración de la cuenta de envio no es correcta." & vbLf & _
                            "Los posibles fallos son:" & vbLf & "- El puerto es erroneo" & vbLf & "- Necesita autenticación" & _
                            vbLf & "- El servidor utiliza conexión SSL" & vbLf & "- La contraseña es incorrecta"
                            str_errorConocido = "a"

                        End If

                        ' For a status code not handled above, only its enum name is added.
                        If Not str_errorConocido = "a" Then
                            alertaCorreo = alertaCorreo & vbLf & "Tipo de error: " & e_smtp.StatusCode.ToString
                        End If
                    End Try
                    ' The message and client are disposed once per sent attempt, which also
                    ' releases the attachment files that MailMessage holds.
                    Send.Dispose()
                    MailServer.Dispose()

                End If

            End If
            ' Closed for every row, whether or not a configuration row was found.
            reader_enviar.Close()
        End While
        reader_emailManual.Close()
        reader_cuantos.Close()
        ' Reached once every row has been processed. An empty alertaCorreo means no problems were
        ' recorded and no box is shown.
        If alertaCorreo.Length > 0 Then
            MsgBox("Se han encontrado los siguientes errores: " & vbLf & alertaCorreo, MsgBoxStyle.Information)
        End If


        ' Closing the form from inside Load ends the run once the batch is done.
        Me.Close()
        '--- finalizamos el programa necesario -------
    End Sub

End Class
