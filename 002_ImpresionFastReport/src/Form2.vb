Imports System.IO
Imports FastReport
Imports FastReport.Utils
Imports FastReport.Export.Pdf
Imports FastReport.Export.Text
Imports FirebirdSql.Data.FirebirdClient

''' <summary>
''' Form that runs one print job when it loads. It is driven by command-line arguments, loads a
''' FastReport layout stored in the database, and sends it to screen, designer, printer, text
''' printer, PDF, email or file export through IMPRESION.
''' </summary>
Public Class Form2
    ''' <summary>
    ''' Created in Form2_Load before any other member touches it. IMPRESION and CARGA_STYLES both
    ''' work on this same instance, so it must be loaded before either of them is called.
    ''' </summary>
    Public Report As FastReport.Report
    ''' <summary>
    ''' Counts successful EMAIL outputs made by IMPRESION. Form2_Load reads it after all records are
    ''' processed to decide whether EMAILS_GENERADOS must be updated.
    ''' </summary>
    Public nEmailsgenerados As Integer = 0
    ''' <summary>
    ''' Holds the scalar returned by the last EMAILS_GENERAR call. Form2_Load overwrites it with 0
    ''' when more than one email was generated in the run.
    ''' </summary>
    Public nIDEmails As Double
    ''' <summary>
    ''' Set by EXTRAE_FICHERO to the temp path of the extracted layout. If no config row is found it
    ''' keeps its previous value, which is Nothing on the first call.
    ''' </summary>
    Public cficheroFRX As String
    ''' <summary>
    ''' This field and the three below copy TIPO, GRUPO, SUBGRUPO and TABLAPRINC from the config
    ''' row. IMPRESION forwards them to EMAILS_GENERAR.
    ''' </summary>
    Public cTipoDis As String
    Public cGrupodis As String
    Public cSubgrupodis As String
    Public cTablaPrincdis As String

    Public Property ScriptRestrictions As System.Security.PermissionSet

    ''' <summary>
    ''' Does the whole job in one pass: parse arguments, connect, read the layout config, extract
    ''' and load the .frx, apply styles and parameters, bind the data connection, produce the
    ''' output, record email results, disconnect, save the design if editing, then close.
    ''' </summary>
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Keeps the form itself hidden, so only the report preview, designer, dialogs and message
        ' boxes appear.
        Me.Visible = False

        Dim vcconfig As String
        Dim vecbatch() As String
        Dim cNombreFrx As String
        Dim cCuentaconex As String
        Dim sql As String

        Dim connection As FastReport.Data.FirebirdDataConnection
        Dim Encontrado As Boolean
        Dim config As FastReport.EnvironmentSettings
        Dim ccoconexion As String
        Dim cIDImpreso As String
        Dim cCriterios As String
        Dim cFiltroAdicional As String
        Dim cNombreEmpresa As String
        Dim cDesignTrue As String
        Dim cAbrirTodasTablas As String
        Dim nIDEmpleado As String
        Dim cDIRECCION_EMAIL As String
        Dim cIDDESTINO As String
        Dim cTABLADESTINO As String
        Dim cIDREGISTROEMAIL As String
        Dim copias As String
        Dim ncopias As Integer
        Dim cTitulo As String
        Dim cIncluirfuente As String
        Dim cAbririmpresorpdf As String
        Dim cFICHERO_FRX As String

        Dim ntipoejecucion As String
        Dim cCodigodeImpresion As String

        Dim version As String

        ' The value from funciones.getVersion is compared below with "6" and "7" to add fixed
        ' 3-second pauses at the start and end of the run.
        version = funciones.getVersion
        vecbatch = Environment.GetCommandLineArgs()
        vcconfig = ""
        ccoconexion = ""
        cNombreFrx = "vacio.frx"
        cIDImpreso = "6"
        ntipoejecucion = ""
        cDesignTrue = "TRUE"
        cNombreEmpresa = ""
        cCriterios = ""
        cFiltroAdicional = ""
        cAbrirTodasTablas = "TRUE"

        nIDEmpleado = "0"
        cDIRECCION_EMAIL = "0"
        cIDDESTINO = "0"
        cTABLADESTINO = "0"
        cIDREGISTROEMAIL = "0"
        copias = "1"
        ncopias = 1
        cTitulo = ""
        cIncluirfuente = ""
        cAbririmpresorpdf = ""
        cCodigodeImpresion = ""
        ' Argument index 0 is the executable path and indices 1 to 18 are fixed positions. Later
        ' "name:value" arguments become report parameters in the loop below.
        Dim nArgumentosFijos As Integer = 18

        If version = "6" Or version = "7" Then
            Threading.Thread.Sleep(3000)
        End If

        ' Once any argument is given, all indices 1 to 18 are read without a count check. A caller
        ' passing extra arguments must therefore always supply the full fixed set first, or an
        ' index error is raised.
        If vecbatch.Count > 1 Then
            vcconfig = vecbatch(1)
            ccoconexion = vecbatch(2)
            cIDImpreso = vecbatch(3)
            cCriterios = vecbatch(4)
            cFiltroAdicional = vecbatch(5)
            ntipoejecucion = vecbatch(6)
            cNombreEmpresa = vecbatch(7)
            cDesignTrue = vecbatch(8)
            cAbrirTodasTablas = vecbatch(9)
            nIDEmpleado = vecbatch(10)
            cDIRECCION_EMAIL = vecbatch(11)
            cIDDESTINO = vecbatch(12)
            cTABLADESTINO = vecbatch(13)
            cIDREGISTROEMAIL = vecbatch(14)
            copias = vecbatch(15)
            cIncluirfuente = vecbatch(16)
            cAbririmpresorpdf = vecbatch(17)
            ' An empty printer code means no fixed printer. This both allows the print dialog
            ' below and leaves PrintSettings.Printer untouched in IMPRESION.
            cCodigodeImpresion = Trim(vecbatch(18))
        End If

        ' Val then CInt: "2" gives 2, "abc" gives 0, and "2.6" gives 3. The result becomes
        ' PrintSettings.Copies for printer output.
        ncopias = CInt(Val(copias))

        ' Val of a non-numeric or missing impreso id is 0, so the run stops here before any
        ' connection is opened.
        If Val(cIDImpreso) = 0 Then
            MsgBox("No se ha seleccionado impreso.", vbInformation)
            Exit Sub
        End If

        ' The criteria string becomes the main SQL query, so an empty value would leave nothing to
        ' run.
        If cCriterios.Length = 0 Then
            MsgBox("No se ha especificado consulta para la tabla principal.", vbInformation)
            Exit Sub
        End If

        ' Two connections are opened. The layout config queries use funciones.oFBALTALIN, while
        ' record data, stored procedures and updates use funciones.conexion.
        funciones.conectar_bd(vcconfig)
        funciones.CONECTAR_FBALTALIN(ccoconexion)

        Dim cproc As String

        ' Registers the Firebird connection type with FastReport so that reports and the designer
        ' can create and load connections of this type.
        RegisteredObjects.AddConnection(GetType(FastReport.Data.FirebirdDataConnection))

        Report = New FastReport.Report()

        ' Parameterised lookup of the layout's config row. TABLAPRINC names the main table, and
        ' TIPO chooses both the processing branch and the style columns.
        cproc = "SELECT ID_CONFIG_IMPRESOS, FICHEROFRX, TABLAPRINC, TIPO,GRUPO,SUBGRUPO, DESGLOSE_IMPUESTOS FROM CONFIG_IMPRESOS WHERE ID_CONFIG_IMPRESOS=@ID_CONFIG_IMPRESOS"
        Dim fb_command_config As New FbCommand(cproc, funciones.oFBALTALIN)
        fb_command_config.Parameters.AddWithValue("@ID_CONFIG_IMPRESOS", cIDImpreso)
        Dim fb_data_reader_config As FbDataReader = fb_command_config.ExecuteReader()

        Dim cTabla00 As String
        Dim cTipo As String
        Dim cGrupo As String
        Dim cSubgrupo As String
        Dim cdesgloseimpuestos As String

        cTabla00 = ""
        cTipo = ""
        cGrupo = ""
        cSubgrupo = ""
        cdesgloseimpuestos = ""

        ' The loop is written for a single row. With no row, cTabla00 and cTipo stay empty, and
        ' cNombreFrx keeps "vacio.frx".
        While fb_data_reader_config.Read
            cNombreFrx = fb_data_reader_config.GetString(1)
            cTabla00 = fb_data_reader_config.GetString(2)
            cTipo = fb_data_reader_config.GetString(3)
            cGrupo = fb_data_reader_config.GetString(4)
            cSubgrupo = fb_data_reader_config.GetString(5)
            cdesgloseimpuestos = fb_data_reader_config.GetString(6)
            'ESTO ES PARA DISEÑO DE IMPRESOS.
            cTipoDis = cTipo
            cGrupodis = cGrupo
            cSubgrupodis = cSubgrupo
            cTablaPrincdis = cTabla00

        End While
        fb_data_reader_config.Close()
        fb_command_config = Nothing
        cproc = Nothing

        ' The file actually loaded is the blob extracted by EXTRAE_FICHERO into the temp folder,
        ' not FICHEROFRX read above.
        cFICHERO_FRX = EXTRAE_FICHERO(cIDImpreso)

        ' A missing file only shows a message. Processing then continues with an empty Report, so
        ' later data-source lookups fail in their own handlers.
        If System.IO.File.Exists(cFICHERO_FRX) = True Then
            Try
                Report.Load(cFICHERO_FRX)

            Catch ex As Exception
                ' On load failure, both database links are released through the DESCONECTAR_ calls
                ' and the form closes before anything else runs.
                MsgBox("Ha ocurrido algún error al abrir el report. Consulte a TELVALIA INFORMATICA SL." & vbLf & ex.Message, vbInformation)
                Report.Dispose()
                funciones.DESCONECTAR_DBEMP()
                funciones.DESCONECTAR_DBCOMUN()
                Me.Close()
                Exit Sub
            End Try
        Else
            MsgBox("No se ha encontrado el fichero " & cFICHERO_FRX & ".", vbInformation)
        End If

        Report.ScriptLanguage = FastReport.Language.Vb

        Report.ReportInfo.Version = "2015.3.7"
        Report.ReportInfo.Author = "TELVALIA INFOMATICA S.L."
        ' Initial report name is the name passed as argument 7. In IMPRESO mode it is replaced per
        ' record by MONTAJE_NOMBREIMPRESOS, and IMPRESION uses it as the export file name.
        Report.ReportInfo.Name = cNombreEmpresa

        ' These settings block creating data sources and loading other reports in the designer.
        ' They are also passed to CARGA_STYLES, which sets the designer default font on them.
        config = New FastReport.EnvironmentSettings()

        config.DesignerSettings.Restrictions.DontCreateData = True
        config.DesignerSettings.Restrictions.DontLoadReport = True
        config.EmailSettings.UseMAPI = True
        config.UseRibbonUI = False
        config.DesignerSettings.ShowInTaskbar = True
        config.PreviewSettings.ShowInTaskbar = True

        ' Must run after Report.Load, because CARGA_STYLES rewrites Report.Styles by index and a
        ' later Load would replace those styles.
        CARGA_STYLES(cTipo, config)

        Report.SetParameterValue("ID_empleados", nIDEmpleado)

        ' paso los criterios adicionales.
        Dim nArgumento As Integer

        nArgumento = 1

        ' The counter starts at 1 for index 0, so every argument from index 18 on is inspected,
        ' including the printer code at index 18.
        For Each arg As String In vecbatch
            If nArgumento > nArgumentosFijos Then
                ' The name must be at least one character. "CLIENTE:42" sets CLIENTE to "42",
                ' ":42" is ignored, and "A:B:C" sets A to "B:C".
                Dim nposicion As Integer = arg.IndexOf(":")
                If nposicion > 0 Then
                    Dim cvariable As String = arg.Substring(0, nposicion)
                    Dim cvalor As String = arg.Substring(nposicion + 1)
                    Report.SetParameterValue(cvariable, cvalor)
                End If
            End If
            nArgumento += 1
        Next

        ' Count is stored in a String and compared numerically below: 0 becomes "0", and "0" < 1
        ' is True.
        cCuentaconex = Report.Dictionary.Connections.Count
        connection = New FastReport.Data.FirebirdDataConnection

        connection.ConnectionString = funciones.ccconeccion
        connection.Name = "Conexion"

        ' A report without connections gets the new one, and all tables are created so
        ' GetDataSource(cTabla00) can find the main table. Otherwise the first existing connection
        ' is repointed, and tables are only regenerated when designing with the open-all-tables
        ' flag set.
        If cCuentaconex < 1 Then
            Report.Dictionary.Connections.Add(connection)
            connection.CreateAllTables()
        Else
            Report.Dictionary.Connections(0).ConnectionString = funciones.ccconeccion
            If cDesignTrue = "TRUE" And cAbrirTodasTablas = "TRUE" Then
                Report.Dictionary.Connections(0).CreateAllTables()
            End If
        End If

        ' The additional filter is appended after a space, so it must be valid SQL text that can
        ' follow the criteria, for example an extra condition or an ORDER BY.
        sql = cCriterios
        If cFiltroAdicional.Length > 0 Then
            sql = sql & " " & cFiltroAdicional
        End If

        ' IMPRESO layouts produce one output per row of the main query. Every other type falls to
        ' the Else branch and produces one output for the whole query.
        If cTipo.ToUpper = "IMPRESO" Then
            Dim lIncluirPDF As Boolean

            lIncluirPDF = False

            ' The query is run once just to count rows. With more than one row, the address from
            ' argument 11 is cleared and each record looks up its own address through
            ' EMAIL_BUSCAR. With one row, the argument address is kept.
            If ntipoejecucion = "EMAIL" Then

                Dim sqlEmail As String

                sqlEmail = sql

                Dim FB_COMMAND_EM As New FbCommand(sqlEmail, funciones.conexion)
                Dim fb_dataReader_EM As FbDataReader = FB_COMMAND_EM.ExecuteReader()
                Dim nNumeDatosEmail As Integer

                nNumeDatosEmail = 0

                While fb_dataReader_EM.Read
                    nNumeDatosEmail = nNumeDatosEmail + 1
                End While

                If nNumeDatosEmail > 1 Then
                    cDIRECCION_EMAIL = ""
                    lIncluirPDF = True
                End If

                fb_dataReader_EM.Close()
                nNumeDatosEmail = 0

                sqlEmail = Nothing
                FB_COMMAND_EM = Nothing
                fb_dataReader_EM = Nothing
            End If

            ' Main record loop. This reader stays open while the nested procedure calls and the
            ' IMPRESION output run on the same connection.
            Dim FB_COMMAND As New FbCommand(sql, funciones.conexion)
            Dim fb_dataReader As FbDataReader = FB_COMMAND.ExecuteReader()

            Dim nidtabla_derecha As Integer
            Dim nImpresiones As Integer

            nidtabla_derecha = 0
            nImpresiones = 0


            While fb_dataReader.Read


                ' The key column is "ID_" plus the main table name, for example ID_FACTURAS for
                ' FACTURAS. Rows whose key is 0 or negative are skipped without any output.
                nidtabla_derecha = fb_dataReader("ID_" & cTabla00)

                If nidtabla_derecha > 0 Then

                    Dim cSQLNombreEmpresa As String

                    ' Procedure arguments are embedded directly in CommandText with the
                    ' StoredProcedure type. The returned O_CNOMBRE becomes the report name and the
                    ' base of any PDF or export file name.
                    cSQLNombreEmpresa = "MONTAJE_NOMBREIMPRESOS('" & cTabla00 & "'," & nidtabla_derecha.ToString & ")"

                    Dim fb_comman_Emp As New FbCommand
                    fb_comman_Emp.CommandType = CommandType.StoredProcedure
                    fb_comman_Emp.CommandText = cSQLNombreEmpresa
                    fb_comman_Emp.Connection = funciones.conexion

                    Dim fb_data_Reader_Emp As FbDataReader = fb_comman_Emp.ExecuteReader()

                    fb_data_Reader_Emp.Read()
                    cNombreEmpresa = fb_data_Reader_Emp("O_CNOMBRE")

                    fb_comman_Emp = Nothing
                    fb_data_Reader_Emp.Close()
                    fb_data_Reader_Emp = Nothing

                    Report.ReportInfo.Name = cNombreEmpresa


                    ' The print dialog appears only for the first printed record, and only when no
                    ' printer code was given. Later records print without asking.
                    If ntipoejecucion = "IMPRESORA" And nImpresiones = 0 And cCodigodeImpresion.Length = 0 Then
                        Report.PrintSettings.ShowDialog = True
                    Else
                        Report.PrintSettings.ShowDialog = False
                    End If

                    Dim cWherecampo As String

                    ' For table FACTURAS and key 57 this gives " WHERE T00.ID_FACTURAS = 57". It
                    ' filters the main data source and is also passed to IMPRESION as the filter
                    ' stored with generated emails.
                    cWherecampo = " WHERE T00.ID_" & cTabla00 & " = " & nidtabla_derecha.ToString

                    Dim cSQL_iban As String
                    Dim fb_command_iban As FbCommand
                    Dim fb_data_reader_iban As FbDataReader

                    Dim ciban As String
                    Dim cibanFormat As String

                    ' If BUSCA_IBAN_REPORT returns no row, both IBAN parameters are set to empty
                    ' strings rather than left at a previous record's values.
                    cSQL_iban = "BUSCA_IBAN_REPORT('" & cTabla00 & "'," & nidtabla_derecha.ToString & ")"
                    fb_command_iban = New FbCommand
                    fb_command_iban.CommandType = CommandType.StoredProcedure
                    fb_command_iban.CommandText = cSQL_iban

                    fb_command_iban.Connection = funciones.conexion
                    fb_data_reader_iban = fb_command_iban.ExecuteReader()

                    ciban = ""
                    cibanFormat = ""

                    If fb_data_reader_iban.Read() = True Then
                        ciban = fb_data_reader_iban.Item("O_CIBAN")
                        cibanFormat = fb_data_reader_iban.Item("O_CIBANFORMAT")
                    End If

                    fb_command_iban = Nothing
                    fb_data_reader_iban.Close()
                    fb_data_reader_iban = Nothing

                    Report.SetParameterValue("cIBAN", ciban)
                    Report.SetParameterValue("cIBANFormat", cibanFormat)

                    Dim c_sqltablaPrinc As String

                    Try
                        ' Rewrites the main table's SelectCommand so the prepared report contains
                        ' only this record. If the table is not in the report dictionary,
                        ' GetDataSource yields nothing, the next line throws, and the run is
                        ' aborted with advice to open all tables.
                        c_sqltablaPrinc = "select T00.* FROM " & cTabla00 & " T00 " & cWherecampo
                        Dim Tabla As FastReport.Data.TableDataSource
                        Tabla = Report.GetDataSource(cTabla00)
                        Tabla.Enabled = True
                        Tabla.SelectCommand = c_sqltablaPrinc
                    Catch ex As Exception
                        Dim consulta As String
                        consulta = "select T00.* FROM " & cTabla00 & " T00 " & cWherecampo
                        MsgBox("Error al activar tabla: " & cTabla00 & vbLf & "Marque la opcion de abrir todas las tablas, e intentelo de nuevo." & vbLf & "  " & vbLf & "Sql: " & consulta & vbLf & "mensaje: " & ex.Message, vbInformation)
                        fb_dataReader.Close()
                        Report.Dispose()
                        funciones.DESCONECTAR_DBEMP()
                        funciones.DESCONECTAR_DBCOMUN()
                        Me.Close()
                        Exit Sub
                    End Try

                    ' Only set when several records go by email. If EMAIL_BUSCAR returns no row,
                    ' the address, destination table and destination id keep the previous record's
                    ' values.
                    If lIncluirPDF = True Then
                        Dim cEmail As String
                        cEmail = "EMAIL_BUSCAR('" & Trim(cTabla00) & "'," & nidtabla_derecha.ToString & ")"
                        Dim fb_comman_MAIL As New FbCommand
                        fb_comman_MAIL.CommandType = CommandType.StoredProcedure
                        fb_comman_MAIL.CommandText = cEmail
                        fb_comman_MAIL.Connection = funciones.conexion

                        Dim fb_data_Reader_MAIL As FbDataReader = fb_comman_MAIL.ExecuteReader()

                        If fb_data_Reader_MAIL.Read() = True Then
                            cDIRECCION_EMAIL = fb_data_Reader_MAIL("O_CEMAIL")
                            cTABLADESTINO = fb_data_Reader_MAIL("O_CTABLADESTINO")
                            cIDDESTINO = fb_data_Reader_MAIL("O_NIDDESTINO")
                        End If


                        fb_comman_MAIL = Nothing
                        fb_data_Reader_MAIL.Close()
                        fb_data_Reader_MAIL = Nothing
                    End If

                    ' Returns False when output fails, and also when design mode finds the
                    ' designer already open.
                    Encontrado = IMPRESION(cDesignTrue, ntipoejecucion, cNombreEmpresa, cIDImpreso, nIDEmpleado, cWherecampo, cDIRECCION_EMAIL, cIDDESTINO, cTABLADESTINO, ncopias, cTipo, cIncluirfuente, cAbririmpresorpdf, cCodigodeImpresion)

                    nImpresiones = nImpresiones + 1

                    ' In design mode only the first record is opened in the designer, and the loop
                    ' stops after any failure, so later records are neither output nor marked.
                    If Encontrado = False Or cDesignTrue = "TRUE" Then
                        Exit While
                    End If

                    ' Marca el documento como impreso.
                    If (Strings.Left(cTabla00, 12) = "PRESUPUESTOS" Or Strings.Left(cTabla00, 7) = "PEDIDOS" Or Strings.Left(cTabla00, 9) = "ALBARANES" Or Strings.Left(cTabla00, 8) = "FACTURAS" Or cTabla00 = "CONTRATOS" Or cTabla00 = "SAT_ORDEN_TRABAJO" Or cTabla00 = "SAT_AVISOS") AndAlso (ntipoejecucion = "IMPRESORA" Or ntipoejecucion = "MATRIX") Then
                        Dim cSQLImpreso As String
                        Dim FB_COMMAND_IMPRESO As FbCommand

                        cSQLImpreso = "UPDATE " & cTabla00 & " SET "
                        If cTabla00 = "SAT_ORDEN_TRABAJO" Or cTabla00 = "SAT_AVISOS" Then
                            cSQLImpreso = cSQLImpreso & " IMPRESA ='a' "
                        Else
                            cSQLImpreso = cSQLImpreso & " IMPRESO ='a' "
                        End If
                        cSQLImpreso = cSQLImpreso & " WHERE ID_" & cTabla00 & " = " & nidtabla_derecha.ToString

                        FB_COMMAND_IMPRESO = New FbCommand(cSQLImpreso, funciones.conexion)
                        FB_COMMAND_IMPRESO.ExecuteNonQuery()

                        FB_COMMAND_IMPRESO = Nothing
                        cSQLImpreso = Nothing
                    End If

                End If

            End While

            fb_dataReader.Close()
            fb_dataReader = Nothing

            FB_COMMAND = Nothing

            ' With no usable rows, design mode still opens the designer with an empty filter so
            ' the layout can be edited, while any other run only reports that nothing was found.
            If nImpresiones = 0 Then
                If cDesignTrue = "TRUE" Then
                    Encontrado = IMPRESION(cDesignTrue, ntipoejecucion, cNombreEmpresa, cIDImpreso, nIDEmpleado, "", cDIRECCION_EMAIL, cIDDESTINO, cTABLADESTINO, ncopias, cTipo, cIncluirfuente, cAbririmpresorpdf, cCodigodeImpresion)
                Else
                    MsgBox("No se han encontrado registros a imprimir.", vbInformation)
                End If
            End If


        Else
            ' no hay que hacer ningun filtro adicional.
            If cCriterios.Length > 0 Then

                ' Non-IMPRESO layouts bind the full query, criteria plus filter, to the main data
                ' source once and produce a single output.
                Dim TablaPrinc As FastReport.Data.TableDataSource

                Try
                    TablaPrinc = Report.GetDataSource(cTabla00)
                    TablaPrinc.Enabled = True
                    TablaPrinc.SelectCommand = sql
                Catch ex As Exception
                    MsgBox("Error al activar tabla: " & cTabla00 & vbLf & ex.Message, vbInformation)
                    Report.Dispose()
                    funciones.DESCONECTAR_DBEMP()
                    funciones.DESCONECTAR_DBCOMUN()
                    Me.Close()
                    Exit Sub
                End Try

                ' The filter is already part of sql, so IMPRESION receives an empty filter for
                ' this branch.
                cFiltroAdicional = ""

                ' With tax breakdown enabled, up to four tax ids and names are computed from the
                ' same record set and passed as report parameters.
                If cdesgloseimpuestos = "a" Then

                    Dim sqlAgrupaBases_command As String
                    Dim CONCAMPOSAGRUPABASES As String
                    Dim nposicion_agrupabase As Integer
                    Dim FB_COMMAND_AGRUPABASES As FbCommand
                    Dim FB_DATAREADER_AGRUPABASES As FbDataReader

                    CONCAMPOSAGRUPABASES = ""
                    ' IndexOf is case-sensitive and takes the first "FROM", so the criteria must
                    ' contain it in upper case. "SELECT T00.* FROM FACTURAS T00 WHERE X" becomes
                    ' "SELECT T00.ID_IMPUESTOS_SUB1, ... FROM FACTURAS T00 WHERE X". The
                    ' additional filter is not included.
                    nposicion_agrupabase = cCriterios.IndexOf("FROM")

                    CONCAMPOSAGRUPABASES = "SELECT T00.ID_IMPUESTOS_SUB1, T00.ID_IMPUESTOS_SUB2, T00.ID_IMPUESTOS_SUB3, T00.ID_IMPUESTOS_SUB4 " & cCriterios.Substring(nposicion_agrupabase)

                    ' Single quotes are doubled so the whole query fits inside one quoted
                    ' procedure argument: a literal 'A' becomes ''A''.
                    sqlAgrupaBases_command = "AGRUPA_BASES_IMPONIBLES('" & Replace(CONCAMPOSAGRUPABASES, "'", "''") & "')"
                    FB_COMMAND_AGRUPABASES = New FbCommand
                    FB_COMMAND_AGRUPABASES.CommandType = CommandType.StoredProcedure
                    FB_COMMAND_AGRUPABASES.CommandText = sqlAgrupaBases_command
                    FB_COMMAND_AGRUPABASES.Connection = funciones.conexion
                    FB_DATAREADER_AGRUPABASES = FB_COMMAND_AGRUPABASES.ExecuteReader()

                    Dim nID1 As Integer
                    Dim nID2 As Integer
                    Dim nID3 As Integer
                    Dim nID4 As Integer
                    Dim CIMPUESTO1 As String
                    Dim CIMPUESTO2 As String
                    Dim CIMPUESTO3 As String
                    Dim CIMPUESTO4 As String

                    nID1 = 0
                    nID2 = 0
                    nID3 = 0
                    nID4 = 0
                    CIMPUESTO1 = ""
                    CIMPUESTO2 = ""
                    CIMPUESTO3 = ""
                    CIMPUESTO4 = ""

                    ' Only the first returned row is used. Without a row the four ids stay 0 and
                    ' the names stay empty.
                    If FB_DATAREADER_AGRUPABASES.Read = True Then
                        nID1 = FB_DATAREADER_AGRUPABASES("O_NIDIMP1")
                        nID2 = FB_DATAREADER_AGRUPABASES("O_NIDIMP2")
                        nID3 = FB_DATAREADER_AGRUPABASES("O_NIDIMP3")
                        nID4 = FB_DATAREADER_AGRUPABASES("O_NIDIMP4")
                        CIMPUESTO1 = FB_DATAREADER_AGRUPABASES("O_CIMP1")
                        CIMPUESTO2 = FB_DATAREADER_AGRUPABASES("O_CIMP2")
                        CIMPUESTO3 = FB_DATAREADER_AGRUPABASES("O_CIMP3")
                        CIMPUESTO4 = FB_DATAREADER_AGRUPABASES("O_CIMP4")
                    End If

                    FB_COMMAND_AGRUPABASES = Nothing
                    FB_DATAREADER_AGRUPABASES.Close()
                    FB_DATAREADER_AGRUPABASES = Nothing

                    Report.SetParameterValue("nIDIMP1", nID1)
                    Report.SetParameterValue("nIDIMP2", nID2)
                    Report.SetParameterValue("nIDIMP3", nID3)
                    Report.SetParameterValue("nIDIMP4", nID4)
                    Report.SetParameterValue("IMPUESTO1", CIMPUESTO1)
                    Report.SetParameterValue("IMPUESTO2", CIMPUESTO2)
                    Report.SetParameterValue("IMPUESTO3", CIMPUESTO3)
                    Report.SetParameterValue("IMPUESTO4", CIMPUESTO4)

                End If

                If cTipo.ToUpper = "ETIQUETA" Then
                    ' Label layouts get FIRSTLABEL set to 5 for every run, whatever the arguments.
                    Report.SetParameterValue("FIRSTLABEL", 5)
                End If

                Encontrado = IMPRESION(cDesignTrue, ntipoejecucion, cNombreEmpresa, cIDImpreso, nIDEmpleado, cFiltroAdicional, cDIRECCION_EMAIL, cIDDESTINO, cTABLADESTINO, ncopias, cTipo, cIncluirfuente, cAbririmpresorpdf, cCodigodeImpresion)

                If Encontrado = False Then
                    Me.Close()
                End If
            End If
        End If

        Try
            ' Errors from disposing are ignored so that the email update, disconnects and design
            ' save below still run.
            Report.Dispose()
        Catch ex As Exception
        End Try

        ' Marks the EMAILS_GENERADOS row given by argument 14 as generated. It stores the id from
        ' the single EMAILS_GENERAR call, or 0 when several emails were generated.
        If ntipoejecucion = "EMAIL" And nEmailsgenerados > 0 Then

            If nEmailsgenerados > 1 Then
                nIDEmails = 0
            End If


            Dim csql_email As String

            csql_email = "UPDATE EMAILS_GENERADOS" & " SET " & " GENERADO ='a', " & " ID_EMAILS = @ID_EMAILS" & " WHERE ID_EMAILS_GENERADOS = @ID_EMAILS_GENERADOS"

            Dim FB_COMMAND__emails As New FbCommand(csql_email, funciones.conexion)
            FB_COMMAND__emails.Parameters.AddWithValue("@ID_EMAILS", nIDEmails)
            FB_COMMAND__emails.Parameters.AddWithValue("@ID_EMAILS_GENERADOS", cIDREGISTROEMAIL)
            FB_COMMAND__emails.ExecuteNonQuery()

            FB_COMMAND__emails = Nothing
            csql_email = Nothing

            ' The 3-second pause comes after the update and before disconnecting.
            Threading.Thread.Sleep(3000)
        End If

        funciones.DESCONECTAR_DBEMP()
        funciones.DESCONECTAR_DBCOMUN()

        ' Same pause as at start-up, applied only for versions "6" and "7".
        If version = "6" Or version = "7" Then
            Threading.Thread.Sleep(3000)
        End If


        ' Runs after the designer has closed. It passes the temp .frx path, which the designer may
        ' have changed, to the external saver so the layout is written back to
        ' CONFIG_IMPRESOS.FICHERO. It works after disconnecting because it uses its own connection
        ' string in a separate process.
        If cDesignTrue = "TRUE" Then
            GUARDA_FICHERO_BINARIO(cIDImpreso, cFICHERO_FRX)
        End If

        Me.Close()

    End Sub
    ''' <summary>
    ''' Parameters are untyped, so they are late-bound Objects. It returns False on a reported error
    ''' or design conflict, and True otherwise, including when csalida matches no case. Design mode
    ''' overrides the requested output with PANTALLA.
    ''' </summary>
    Public Function IMPRESION(cdisenio, csalida, cnombreExport, cIDImpreso, nIDEmpleadoActivo, cfiltros, CCORREO, NIDDESTINO, CTABLADESTINO, ncopias, cTipo, lIncluirFuente, cAbrirPDF, cimpresora)

        If cdisenio = "TRUE" Then
            csalida = "PANTALLA"
        End If

        Dim cCarpeta As String
        cCarpeta = ""
        ' PDF and EMAIL write to RUTA_ADJUNTOS plus "\" plus RUTAFICHEROSPDF. For example,
        ' "D:\Adj" and "PDF" give "D:\Adj\PDF". When both are blank, the result "\" trims to
        ' nothing and the call fails with a message.
        If csalida = "PDF" Or csalida = "EMAIL" Then

            Dim sqlpdf As String
            Dim fb_command_pdf As FbCommand
            Dim fb_data_reader As FbDataReader

            sqlpdf = "SELECT CONF.RUTAFICHEROSPDF, CONF.RUTA_ADJUNTOS FROM CONFIGURACION CONF "
            fb_command_pdf = New FbCommand(sqlpdf, funciones.conexion)
            fb_data_reader = fb_command_pdf.ExecuteReader()
            If fb_data_reader.Read() = True Then
                cCarpeta = Trim(fb_data_reader.Item("RUTA_ADJUNTOS")) & "\" & Trim(fb_data_reader.Item("RUTAFICHEROSPDF"))
                If cCarpeta.Trim("\"c).Length = 0 Then
                    MsgBox("No ha especificado en configuración para guardar los PDF:", vbInformation)
                    fb_data_reader.Close()
                    Return False
                End If

                Dim bExisteCarpeta As Boolean
                bExisteCarpeta = System.IO.Directory.Exists(cCarpeta)
                If bExisteCarpeta = False Then
                    MsgBox("La ruta especificada en configuración para guardar los PDF no existe:" & vbLf & Trim(cCarpeta), vbInformation)
                    fb_data_reader.Close()
                    Return False
                End If
            End If
            fb_data_reader.Close()
            fb_command_pdf = Nothing
            fb_data_reader = Nothing
            sqlpdf = Nothing
        End If

        Select Case csalida
            Case "PANTALLA"

                ' Refuses a second designer on the same Report instance and returns False, which
                ' also stops the record loop in Form2_Load.
                If cdisenio = "TRUE" Then
                    If Report.IsDesigning Then
                        MsgBox("El report ya está en diseño.", vbInformation)
                        Return False
                    Else
                        Report.Design()
                    End If
                Else
                    Try
                        ' Prepare builds the pages from the current data-source SelectCommand, so
                        ' it must run after the caller has set the record filter.
                        Report.Prepare()
                        Report.ShowPrepared()
                    Catch ex As Exception
                        MsgBox("Error al abrir el report: " & ex.Message, vbInformation)
                        Return False
                    End Try
                End If

            Case "IMPRESORA"

                ' Collate is off and the copy count comes from argument 15. The printer is only
                ' overridden when a printer code was passed.
                Report.PrintSettings.Copies = ncopias
                Report.PrintSettings.Collate = False
                Report.PrintSettings.PrintMode = FastReport.PrintMode.Default

                If cimpresora.ToString.Length > 0 Then
                    Report.PrintSettings.Printer = cimpresora.ToString
                End If

                Try
                    Report.Prepare()
                    Report.PrintPrepared()
                Catch ex As Exception
                    MsgBox("Ha ocurrido el siguiente error al imprimir" & vbLf & ex.Message, vbInformation)
                    Return False
                End Try

            ' Text export for the matrix printer, printed straight after export. The output stream
            ' is an in-memory buffer, so no file is written.
            Case "MATRIX"
                Dim exporta As TextExport
                Dim tipo As TextExportPrinterType
                Dim modo As TextExportPrinterCommand
                Dim Stream As MemoryStream

                exporta = New FastReport.Export.Text.TextExport
                exporta.TextFrames = True
                exporta.PrintAfterExport = True
                exporta.Encoding = System.Text.Encoding.Unicode
                exporta.ScaleX = 1.5F
                exporta.ScaleY = 4.0F

                tipo = New FastReport.Export.Text.TextExportPrinterType
                If cimpresora.ToString.Length > 0 Then
                    tipo.Name = cimpresora
                    exporta.PrinterName = cimpresora
                    Report.PrintSettings.Printer = cimpresora
                End If

                modo = New FastReport.Export.Text.TextExportPrinterCommand
                ' Each TextExportPrinterCommand pairs a name with byte sequences sent to the
                ' printer when that formatting starts and ends. All four go into one printer type,
                ' so the bytes must suit the target printer.
                modo.Name = "10cpi"
                modo.SequenceOn.Add(27)
                modo.SequenceOn.Add(77)
                modo.SequenceOff.Add(27)
                modo.SequenceOff.Add(80)
                tipo.Commands.Add(modo)

                modo = New FastReport.Export.Text.TextExportPrinterCommand
                modo.Name = "Normal"
                modo.SequenceOn.Add(27)
                modo.SequenceOn.Add(120)
                modo.SequenceOn.Add(0)
                tipo.Commands.Add(modo)

                modo = New FastReport.Export.Text.TextExportPrinterCommand
                modo.Name = "Condenced"
                modo.SequenceOn.Add(15)
                modo.SequenceOff.Add(18)
                tipo.Commands.Add(modo)

                modo = New FastReport.Export.Text.TextExportPrinterCommand
                modo.Name = "Bold"
                modo.SequenceOn.Add(27)
                modo.SequenceOn.Add(71)
                modo.SequenceOff.Add(27)
                modo.SequenceOff.Add(72)
                tipo.Commands.Add(modo)

                exporta.PrinterTypes.Add(tipo)

                ' Index 0 selects the only printer type added above.
                exporta.PrinterType = 0
                Report.PrintSettings.ShowDialog = False

                Stream = New MemoryStream
                Report.Prepare()
                Report.Export(exporta, Stream)

            ' PDF file name is the report name from MONTAJE_NOMBREIMPRESOS or argument 7 plus
            ' ".pdf", so records with the same name overwrite each other's file.
            Case "PDF"

                Dim exporpdf As PDFExport

                exporpdf = New FastReport.Export.Pdf.PDFExport
                exporpdf.Compressed = True
                exporpdf.ShowProgress = True
                exporpdf.DisplayDocTitle = False
                exporpdf.Name = cnombreExport
                exporpdf.AllowOpenAfter = True
                Report.ReportInfo.Name = cnombreExport
                ' The two flags use "a" for yes: embedded fonts and opening the file after export.
                If lIncluirFuente = "a" Then
                    exporpdf.EmbeddingFonts = True
                Else
                    exporpdf.EmbeddingFonts = False
                End If
                If cAbrirPDF = "a" Then
                    exporpdf.OpenAfterExport = True
                Else
                    exporpdf.OpenAfterExport = False
                End If

                Try

                    Report.Prepare()
                    Report.Export(exporpdf, cCarpeta + "\" + cnombreExport + ".pdf")

                Catch ex As Exception
                    MsgBox("Ha ocurrido el siguiente error al crear el fichero PDF" & vbLf & ex.Message, vbInformation)
                    Return False
                End Try
            ' Writes the PDF silently in the background, then registers the email through
            ' EMAILS_GENERAR. Each successful call increments nEmailsgenerados.
            Case "EMAIL"

                Dim cFicheroPdf_email As String

                cFicheroPdf_email = cCarpeta + "\" + cnombreExport + ".pdf"

                Dim exporpdf_email As PDFExport

                exporpdf_email = New FastReport.Export.Pdf.PDFExport
                exporpdf_email.Compressed = True
                exporpdf_email.ShowProgress = False
                exporpdf_email.DisplayDocTitle = False
                If lIncluirFuente = "a" Then
                    exporpdf_email.EmbeddingFonts = True
                Else
                    exporpdf_email.EmbeddingFonts = False
                End If
                exporpdf_email.Background = True
                exporpdf_email.Name = cnombreExport
                exporpdf_email.AllowOpenAfter = True
                Report.ReportInfo.Name = cnombreExport

                exporpdf_email.OpenAfterExport = False

                Try

                    Report.Prepare()
                    Report.Export(exporpdf_email, cFicheroPdf_email)

                Catch ex As Exception
                    MsgBox("Ha ocurrido el siguiente error al crear el fichero PDF" & vbLf & ex.Message, vbInformation)
                    Return False
                End Try

                Dim HPDFGenerado As String
                Dim MPDFGenerado As String
                ' FechaPDF is only used in the error message below.
                Dim FechaPDF As String = DateTime.Now.ToShortDateString()
                HPDFGenerado = DateTime.Now.Hour.ToString
                MPDFGenerado = DateTime.Now.Minute.ToString

                Dim nlongH As Integer = HPDFGenerado.Length
                Dim nlongM As Integer = MPDFGenerado.Length

                ' Hour and minute are zero-padded to two digits, so hour 9 and minute 5 give
                ' "09:05".
                If nlongH = 1 Then
                    HPDFGenerado = "0" & HPDFGenerado
                End If
                If nlongM = 1 Then
                    MPDFGenerado = "0" & MPDFGenerado
                End If

                        Dim FechaEmail As String
                FechaEmail = ""
                Try
                    Dim DayPDFEnvio As String = CStr(DateTime.Now.Day)
                    Dim MonthPDFEnvio As String = CStr(DateTime.Now.Month)
                    Dim YearPDFEnvio As String = CStr(DateTime.Now.Year)

                    ' Date text is month/day/year without zero padding, so month 3 and day 7 start
                    ' as "3/7/".
                    FechaEmail = MonthPDFEnvio & "/" & DayPDFEnvio & "/" & YearPDFEnvio
                Catch ex As Exception
                    MsgBox("No es posible convertir el tipo de fecha " & FechaPDF & "Consulte a TELVALIA INFORMÁTICA. error envio email.", vbInformation)
                End Try

                Dim hEmailAct As String
                hEmailAct = HPDFGenerado & ":" & MPDFGenerado

                Dim csql_email As String

                ' String values have their quotes doubled, but the impreso id, employee id and
                ' destination id are inserted unquoted, so they must be numeric text. cfiltros is
                ' the per-record WHERE clause, or empty outside IMPRESO mode.
                csql_email = "EMAILS_GENERAR(" & cIDImpreso & ",'" & Replace(CStr(cfiltros), "'", "''") & "'," & nIDEmpleadoActivo & ",'" & Replace(CStr(cnombreExport), "'", "''") & ".pdf','" & Replace(CStr(CCORREO), "'", "''") & "', " & NIDDESTINO & ",'" & Replace(CStr(CTABLADESTINO), "'", "''") & "','" + FechaEmail + "','" + hEmailAct + "','" + Replace(cCarpeta, "'", "''") + "','" + Replace(cTipoDis, "'", "''") + "','" + Replace(cGrupodis, "'", "''") + "','" + Replace(cSubgrupodis, "'", "''") + "','" + Replace(cTablaPrincdis, "'", "''") + "')"

                Dim fb_comman_email_gen As New FbCommand
                fb_comman_email_gen.CommandType = CommandType.StoredProcedure
                fb_comman_email_gen.CommandText = csql_email
                fb_comman_email_gen.Connection = funciones.conexion
                ' ExecuteScalar returns the first column of the procedure's first row. Form2_Load
                ' later writes this value into EMAILS_GENERADOS.
                nIDEmails = fb_comman_email_gen.ExecuteScalar()

                fb_comman_email_gen = Nothing
                nEmailsgenerados = nEmailsgenerados + 1

            Case "XLS"

                Dim exportXLS As FastReport.Export.OoXML.Excel2007Export

                exportXLS = New FastReport.Export.OoXML.Excel2007Export()
                exportXLS.OpenAfterExport = True
                exportXLS.Name = cnombreExport
                exportXLS.ShowProgress = True


                ' The export's own options dialog comes first. Only when it is confirmed is a
                ' folder chosen through SELECTOR_CARPERTA and the file written as name.xls.
                If exportXLS.ShowDialog() Then
                    cCarpeta = funciones.SELECTOR_CARPERTA()

                    Try
                        Report.Prepare()
                        Report.Export(exportXLS, cCarpeta & "\" & Trim(cnombreExport) & ".xls")
                    Catch ex As Exception
                        MsgBox("Ha ocurrido el siguiente error al exportar a XLS" & vbLf & ex.Message, vbInformation)
                        Return False
                    End Try

                End If

            Case "CSV"
                Dim exportCSV As FastReport.Export.Csv.CSVExport

                exportCSV = New FastReport.Export.Csv.CSVExport()
                exportCSV.OpenAfterExport = True
                exportCSV.Name = cnombreExport
                exportCSV.ShowProgress = True


                ' Same flow as XLS: options dialog, folder choice, then name.csv in that folder.
                If exportCSV.ShowDialog() Then
                    cCarpeta = funciones.SELECTOR_CARPERTA()

                    Try
                        Report.Prepare()
                        Report.Export(exportCSV, cCarpeta & "\" & Trim(cnombreExport) & ".csv")
                    Catch ex As Exception
                        MsgBox("Ha ocurrido el siguiente error al exportar a CSV" & vbLf & ex.Message, vbInformation)
                        Return False
                    End Try

                End If

            ' Output code "ODT" produces a spreadsheet through ODSExport, saved as name.ods.
            Case "ODT"
                Dim exporODS As FastReport.Export.Odf.ODSExport

                exporODS = New FastReport.Export.Odf.ODSExport
                exporODS.OpenAfterExport = True

                If exporODS.ShowDialog() Then
                    cCarpeta = funciones.SELECTOR_CARPERTA()

                    Try
                        Report.Prepare()
                        Report.Export(exporODS, cCarpeta & "\" & Trim(cnombreExport) & ".ods")
                    Catch ex As Exception
                        MsgBox("Ha ocurrido el siguiente error al exportar a ODT" & vbLf & ex.Message, vbInformation)
                        Return False
                    End Try

                End If
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Copies the layout blob for the given impreso into the system temp folder as Nombre plus
    ''' ".FRX", overwriting any earlier file, and returns that path. GetTempPath already ends with a
    ''' separator, so the name is appended directly.
    ''' </summary>
    Public Function EXTRAE_FICHERO(cIDImpreso) As String

        Dim cRutaTemp As String
        Dim sqlpdf As String
        Dim fb_command_pdf As FbCommand
        Dim fb_data_reader As FbDataReader

        cRutaTemp = System.IO.Path.GetTempPath()
        sqlpdf = "SELECT Fichero,Nombre FROM CONFIG_IMPRESOS WHERE ID_CONFIG_IMPRESOS = @ID_CONFIG_IMPRESOS"
        fb_command_pdf = New FbCommand(sqlpdf, funciones.oFBALTALIN)
        fb_command_pdf.Parameters.AddWithValue("@ID_CONFIG_IMPRESOS", cIDImpreso)
        fb_data_reader = fb_command_pdf.ExecuteReader()
        ' Without a row nothing is written, and the shared cficheroFRX field is returned
        ' unchanged. On a first run it is Nothing, which the File.Exists check in Form2_Load
        ' treats as not found.
        If fb_data_reader.Read() Then
            Dim extraerfrx As Byte() = fb_data_reader.Item("Fichero")
            Dim NOMBRE_FICHERO As String = fb_data_reader.Item("Nombre")
            cficheroFRX = Trim(cRutaTemp) & "" & Trim(NOMBRE_FICHERO) & ".FRX"
            Dim fs As FileStream = New FileStream(cficheroFRX, FileMode.Create, FileAccess.Write)
            fs.Write(extraerfrx, 0, extraerfrx.Length)
            fs.Close()
        End If
        fb_data_reader.Close()
        fb_data_reader = Nothing
        fb_command_pdf = Nothing
        sqlpdf = Nothing
        Return cficheroFRX
    End Function
    ''' <summary>
    ''' Starts Save_blockFB.exe from the current working directory to store the file into a database
    ''' blob. It returns "a" once the process is launched; because Shell does not wait, "a" does not
    ''' confirm the save.
    ''' </summary>
    Public Function GUARDA_FICHERO_BINARIO(cIDImpreso, cfichero) As String

        Dim cRutaTemp As String
        Dim ejecutable As String
        Dim cadena As String
        Dim comillas As String
        Dim Resultado As String

        cRutaTemp = System.IO.Path.GetTempPath()
        cadena = ""

        ejecutable = ".\Save_blockFB.exe"
        comillas = Chr(34)

        Resultado = ""

        ' Each argument is wrapped in double quotes: connection string, table, column, file path
        ' and key condition, for example "ID_CONFIG_IMPRESOS = 6". This lets paths with spaces
        ' pass as one argument.
        cadena = comillas & funciones.cConexionComun & comillas & " "

        cadena = cadena & comillas & "CONFIG_IMPRESOS" & comillas & " "
        cadena = cadena & comillas & "FICHERO" & comillas & " "
        cadena = cadena + comillas & cfichero & comillas & " "

        cadena = cadena & comillas & "ID_CONFIG_IMPRESOS = " & cIDImpreso & comillas & " "
        ejecutable = ejecutable + " " + cadena

        Try
            Shell(ejecutable, AppWinStyle.MinimizedFocus)
            Resultado = "a"
        Catch ex As Exception
            MsgBox("Error grabando diseño: " & ex.Message, vbInformation)
        End Try

        Return Resultado

    End Function
    ''' <summary>
    ''' Applies the CONFIG_DISENIOS look to the report: a designer default font, styles at indices 0
    ''' to 4, and for IMPRESO the footer text parameters. The column set depends on the layout type.
    ''' </summary>
    Private Sub CARGA_STYLES(cTipo, config)

        Dim cFuente As String
        Dim nTAmanofuente As Integer

        cFuente = ""
        nTAmanofuente = 0

        Dim cFuente1 As String
        Dim nTAmanofuente1 As Integer
        Dim cFondoColor1 As String
        Dim cFuenteColor1 As String
        Dim lBold1 As String

        cFuente1 = ""
        nTAmanofuente1 = 0
        cFondoColor1 = ""
        cFuenteColor1 = ""
        lBold1 = ""

        Dim cFuente2 As String
        Dim nTAmanofuente2 As Integer
        Dim cFondoColor2 As String
        Dim cFuenteColor2 As String
        Dim lBold2 As String

        cFuente2 = ""
        nTAmanofuente2 = 0
        cFondoColor2 = ""
        cFuenteColor2 = ""
        lBold2 = ""

        Dim cFuente3 As String
        Dim nTAmanofuente3 As Integer
        Dim cFondoColor3 As String
        Dim cFuenteColor3 As String
        Dim lBold3 As String

        cFuente3 = ""
        nTAmanofuente3 = 0
        cFondoColor3 = ""
        cFuenteColor3 = ""
        lBold3 = ""

        Dim cCebradoColor As String
        cCebradoColor = ""

        Dim cregistro_mercantil As String = ""
        Dim cpie_pagina As String = ""
        Dim cLOPD As String = ""

        Dim cSQLCONFIGDISENIO As String
        Dim fb_command_DISENIO As FbCommand
        Dim fb_dataReader_DISENIO As FbDataReader

        ' FIRST 1 means the loop below runs at most once.
        cSQLCONFIGDISENIO = "SELECT FIRST 1 * FROM CONFIG_DISENIOS"
        fb_command_DISENIO = New FbCommand(cSQLCONFIGDISENIO, funciones.conexion)
        fb_dataReader_DISENIO = fb_command_DISENIO.ExecuteReader()

        While fb_dataReader_DISENIO.Read
            ' IMPRESO, FICHA and TICKET use the STYLE columns plus the footer texts. LISTADO and
            ' ETIQUETA use the LIST_STYLE columns. Any other type reads nothing, so the font size
            ' stays 0.
            If cTipo.ToUpper = "IMPRESO" Or cTipo.ToUpper = "FICHA" Or cTipo.ToUpper = "TICKET" Then
                cFuente = fb_dataReader_DISENIO("STYLE0_FONTNAME")
                nTAmanofuente = fb_dataReader_DISENIO("STYLE0_FONTSIZE")

                cFuente1 = fb_dataReader_DISENIO("STYLE1_FONTNAME")
                nTAmanofuente1 = fb_dataReader_DISENIO("STYLE1_FONTSIZE")
                cFuenteColor1 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE1_FONTCOLOR"))
                cFondoColor1 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE1_FONDOCOLOR"))
                lBold1 = fb_dataReader_DISENIO("STYLE1_FONTBOLD")

                cFuente2 = fb_dataReader_DISENIO("STYLE2_FONTNAME")
                nTAmanofuente2 = fb_dataReader_DISENIO("STYLE2_FONTSIZE")
                cFuenteColor2 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE2_FONTCOLOR"))
                cFondoColor2 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE2_FONDOCOLOR"))
                lBold2 = fb_dataReader_DISENIO("STYLE2_FONTBOLD")

                cFuente3 = fb_dataReader_DISENIO("STYLE3_FONTNAME")
                nTAmanofuente3 = fb_dataReader_DISENIO("STYLE3_FONTSIZE")
                cFuenteColor3 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE3_FONTCOLOR"))
                cFondoColor3 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("STYLE3_FONDOCOLOR"))
                lBold3 = fb_dataReader_DISENIO("STYLE3_FONTBOLD")

                cCebradoColor = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("CEBRADO_COLOR"))
                cregistro_mercantil = fb_dataReader_DISENIO("registro_mercantil")
                cpie_pagina = fb_dataReader_DISENIO("nota")
                cLOPD = fb_dataReader_DISENIO("LOPD")
            End If

            If cTipo.ToUpper = "LISTADO" Or cTipo.ToUpper = "ETIQUETA" Then
                cFuente = fb_dataReader_DISENIO("LIST_STYLE0_FONTNAME")
                nTAmanofuente = fb_dataReader_DISENIO("LIST_STYLE0_FONTSIZE")

                cFuente1 = fb_dataReader_DISENIO("LIST_STYLE1_FONTNAME")
                nTAmanofuente1 = fb_dataReader_DISENIO("LIST_STYLE1_FONTSIZE")
                cFuenteColor1 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE1_FONTCOLOR"))
                cFondoColor1 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE1_FONDOCOLOR"))
                lBold1 = fb_dataReader_DISENIO("LIST_STYLE1_FONTBOLD")

                cFuente2 = fb_dataReader_DISENIO("LIST_STYLE2_FONTNAME")
                nTAmanofuente2 = fb_dataReader_DISENIO("LIST_STYLE2_FONTSIZE")
                cFuenteColor2 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE2_FONTCOLOR"))
                cFondoColor2 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE2_FONDOCOLOR"))
                lBold2 = fb_dataReader_DISENIO("LIST_STYLE2_FONTBOLD")

                cFuente3 = fb_dataReader_DISENIO("LIST_STYLE3_FONTNAME")
                nTAmanofuente3 = fb_dataReader_DISENIO("LIST_STYLE3_FONTSIZE")
                cFuenteColor3 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE3_FONTCOLOR"))
                cFondoColor3 = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_STYLE3_FONDOCOLOR"))
                lBold3 = fb_dataReader_DISENIO("LIST_STYLE3_FONTBOLD")

                cCebradoColor = funciones.CONVIERTE_COLOR(fb_dataReader_DISENIO("LIST_CEBRADO_COLOR"))
            End If
        End While

        fb_dataReader_DISENIO.Close()
        fb_dataReader_DISENIO = Nothing

        cSQLCONFIGDISENIO = Nothing
        fb_command_DISENIO = Nothing

        ' Without a design for this type of report the report keeps its own styles.
        If nTAmanofuente = 0 Then
            Exit Sub
        End If

        ' Sets the designer's default font for new objects, separate from style 0 below.
        config.DesignerSettings.DefaultFont = New Font(cFuente, nTAmanofuente)

        Dim style0 As FastReport.Style

        ' Item throws when the index is past the end of the collection, and the handler appends
        ' one style. Because indices are filled in order 0 to 4, a report with two styles keeps 0
        ' and 1, then gains 2, 3 and 4. Existing styles at these indices are renamed and
        ' overwritten.
        Try
            style0 = Report.Styles.Item(0)
        Catch ex As Exception
            Report.Styles.Add(New FastReport.Style)
            style0 = Report.Styles.Item(0)
        End Try

        style0.Name = "Fuente"
        style0.Font = New Font(cFuente, nTAmanofuente)
        style0.ApplyFont = True
        style0.ApplyBorder = False
        style0.ApplyTextFill = False
        style0.ApplyFill = False

        '******* Estilo 1 - estilo para los dos colores

        Dim style1 As FastReport.Style

        Try
            style1 = Report.Styles.Item(1)
        Catch ex As Exception
            Report.Styles.Add(New FastReport.Style)
            style1 = Report.Styles.Item(1)
        End Try

        style1.Name = "Estilo 1"
        ' FromHtml expects the text returned by CONVIERTE_COLOR to be an HTML-style colour such as
        ' "#RRGGBB" or a named colour. Other text throws and aborts the load.
        style1.Fill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFondoColor1)))
        ' "a" in the FONTBOLD columns selects bold, and any other value gives regular.
        If lBold1 = "a" Then
            style1.Font = New Font(cFuente1, nTAmanofuente1, FontStyle.Bold)
        Else
            style1.Font = New Font(cFuente1, nTAmanofuente1, FontStyle.Regular)
        End If

        style1.TextFill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFuenteColor1)))
        style1.ApplyBorder = False
        style1.ApplyTextFill = True
        style1.ApplyFont = True
        style1.ApplyFill = True

        Dim style2 As FastReport.Style

        Try
            style2 = Report.Styles.Item(2)
        Catch ex As Exception
            Report.Styles.Add(New FastReport.Style)
            style2 = Report.Styles.Item(2)
        End Try

        style2.Name = "Estilo 2"
        style2.Fill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFondoColor2)))

        If lBold2 = "a" Then
            style2.Font = New Font(cFuente2, nTAmanofuente2, FontStyle.Bold)
        Else
            style2.Font = New Font(cFuente2, nTAmanofuente2, FontStyle.Regular)
        End If

        style2.TextFill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFuenteColor2)))
        style2.ApplyBorder = False
        style2.ApplyTextFill = True
        style2.ApplyFont = True
        style2.ApplyFill = True

        Dim style3 As FastReport.Style

        Try
            style3 = Report.Styles.Item(3)
        Catch ex As Exception
            Report.Styles.Add(New FastReport.Style)
            style3 = Report.Styles.Item(3)
        End Try

        style3.Name = "Estilo 3"
        style3.Fill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFondoColor3)))
        If lBold3 = "a" Then
            style3.Font = New Font(cFuente3, nTAmanofuente3, FontStyle.Bold)
        Else
            style3.Font = New Font(cFuente3, nTAmanofuente3, FontStyle.Regular)
        End If

        style3.TextFill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cFuenteColor3)))
        style3.ApplyBorder = False
        style3.ApplyTextFill = True
        style3.ApplyFont = True
        style3.ApplyFill = True

        '************* ESTILO CEBRADO ********
        Dim style4 As FastReport.Style

        Try
            style4 = Report.Styles.Item(4)
        Catch ex As Exception
            Report.Styles.Add(New FastReport.Style)
            style4 = Report.Styles.Item(4)
        End Try

        ' Style 4 only sets a background fill. Font, text colour and border are left to the
        ' objects it is applied to.
        style4.Name = "Cebrado"
        style4.Fill = New SolidFill(System.Drawing.ColorTranslator.FromHtml(Trim(cCebradoColor)))
        style4.ApplyBorder = False
        style4.ApplyTextFill = False
        style4.ApplyFont = False
        style4.ApplyFill = True

        ' Footer texts are read for FICHA and TICKET too, but only IMPRESO layouts receive them as
        ' parameters.
        If cTipo.ToUpper = "IMPRESO" Then
            Report.SetParameterValue("Registro mercantil", cregistro_mercantil)
            Report.SetParameterValue("Nota", cpie_pagina)
            Report.SetParameterValue("LOPD", cLOPD)
        End If

    End Sub

End Class
