' ImpresionFastReport (002) started as the ERP does, with its 18 arguments, on databases the tests make.
Public Class ImpresionTests
    ''' <summary>
    ''' This folder is unique to each test instance. The constructor creates its pdf subfolder and
    ''' stores the folder as RUTA_ADJUNTOS with RUTAFICHEROSPDF 'pdf', so PDFs land in Carpeta/pdf.
    ''' </summary>
    Private ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "adjuntos-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Empresa, Comun As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Carpeta, "pdf"))
        ' The invoices are: 1 (customer 1, total 121, tax 1), 2 (customer 1, total 110, taxes 2
        ' and 1) and 3 (customer 2, total 50, no tax). Only customer 1 has an IBAN. Employee 7
        ' sends through account 1, and EMAILS_GENERADOS row 3 waits for an emailed document.
        Empresa = NewDb("empresa.sql",
            "insert into IMPUESTOS (ID_IMPUESTOS, IMPUESTO) values (1, 'IVA 21')",
            "insert into IMPUESTOS (ID_IMPUESTOS, IMPUESTO) values (2, 'IVA 10')",
            "insert into CLIENTES (ID_CLIENTES, NOMBRECOMERCIAL, E_MAIL, IBAN) values (1, 'Uno', 'uno@dest.test', 'ES9121000418450200051332')",
            "insert into FACTURAS (ID_FACTURAS, ID_CLIENTES, NUMERO, TOTAL, ID_IMPUESTOS_SUB1) values (1, 1, 'F-001', 121, 1)",
            "insert into FACTURAS (ID_FACTURAS, ID_CLIENTES, NUMERO, TOTAL, ID_IMPUESTOS_SUB1, ID_IMPUESTOS_SUB2) values (2, 1, 'F-002', 110, 2, 1)",
            "insert into CLIENTES (ID_CLIENTES, NOMBRECOMERCIAL, E_MAIL) values (2, 'Dos', 'dos@dest.test')",
            "insert into FACTURAS (ID_FACTURAS, ID_CLIENTES, NUMERO, TOTAL) values (3, 2, 'F-003', 50)",
            "insert into EMAILS_CONFIGURACION (ID_EMAILS_CONFIGURACION, NOMBRECUENTA, SMTP, PUERTOSMTP) values (1, 'ventas@empresa.test', '127.0.0.1', 2525)",
            "insert into EMPLEADOS (ID_EMPLEADOS, ID_EMAILS_CONFIGURACION) values (7, 1)",
            "insert into EMAILS_GENERADOS (ID_EMAILS_GENERADOS) values (3)",
            "update CONFIGURACION set RUTA_ADJUNTOS = '" & Carpeta & "', RUTAFICHEROSPDF = 'pdf'",
            "update CONFIG_DISENIOS set LIST_STYLE1_FONTBOLD = 'a', LIST_STYLE1_FONTCOLOR = '0x0000FF', STYLE1_FONTNAME = 'Courier', REGISTRO_MERCANTIL = 'Tomo 1'")
        ' Printouts 3 (a listing with tax breakdown) and 4 (a label) hold an empty report.
        ' Printout 5 holds a report whose only data source is CLIENTES, so the main table FACTURAS
        ' has no source to activate.
        Comun = NewDb("comun.sql",
            Impreso(3, "LISTADO", "a"), Impreso(4, "ETIQUETA", ""),
            "insert into CONFIG_IMPRESOS (ID_CONFIG_IMPRESOS, NOMBRE, TABLAPRINC, TIPO, FICHERO) values (5, 'otra', 'FACTURAS', 'LISTADO', '<Report><Dictionary><FirebirdDataConnection Name=""C"" ConnectionString=""x""><TableDataSource Name=""CLIENTES"" SelectCommand=""select * from CLIENTES""/></FirebirdDataConnection></Dictionary></Report>')")
    End Sub

    Private Function Impreso(id As Integer, tipo As String, desglose As String) As String
        Return "insert into CONFIG_IMPRESOS (ID_CONFIG_IMPRESOS, NOMBRE, TABLAPRINC, TIPO, DESGLOSE_IMPUESTOS, FICHERO) values (" & id & ", 'impreso" & id & "', 'FACTURAS', '" & tipo & "', '" & desglose & "', '<Report/>')"
    End Function

    Private Function Imprime(impreso As String, criterios As String, salida As String, Optional filtro As String = "", Optional copias As String = "1", Optional impresora As String = "", Optional extra As String() = Nothing,
                             Optional disenio As String = "FALSE", Optional todas As String = "FALSE", Optional empleado As String = "7", Optional correo As String = "", Optional generado As String = "0",
                             Optional answer As String() = Nothing, Optional workDir As String = Nothing) As Run
        ' These are the eighteen positional arguments in the ERP's order. Extra name:value
        ' parameters are appended after them, as cliente:Uno is below.
        Dim args = {Empresa, Comun, impreso, criterios, filtro, salida, "Mi empresa", disenio, todas, empleado, correo, "0", "", generado, copias, "", "", impresora}
        Return Start(Exe("002_ImpresionFastReport", "ImpresionFastReport"), args.Concat(If(extra, {})), If(answer, {"ImpresionFastReport", "Vista previa.*"}), workDir, leftOpen:="Form2")
    End Function

    Private Function Impresos() As String
        Return String.Join(",", Rows(Empresa, "select ID_FACTURAS from FACTURAS where IMPRESO = 'a' order by 1").Select(Function(r) r(0).ToString()))
    End Function

    <Fact>
    Public Sub ListingPreviewShowsTheSelectedRowsWithTheListStylesAndParameters()
        ' The filter keeps totals over 100: invoices 1 (121) and 2 (110), but not 3 (50). The
        ' seventh argument, Mi empresa, names the listing, and the extra argument becomes the
        ' parameter cliente.
        Dim preview = Assert.Single(Imprime("1", "SELECT T00.* FROM FACTURAS T00", "PANTALLA", "WHERE T00.TOTAL > 100", extra:={"cliente:Uno"}).Dialogs)
        Assert.StartsWith("Vista previa: Mi empresa: ", preview)
        Assert.Contains("Parámetro ID_empleados = 7", preview)
        Assert.Contains("Parámetro cliente = Uno", preview)
        ' The list style comes from the LIST_STYLE1 columns: bold is set, and the colour stored as
        ' 0x0000FF reads back as Red.
        Assert.Contains("Estilo Estilo 1: fuente Arial 10 negrita, texto Red, fondo White", preview)
        ' Each row is its columns, trimmed and joined by " | ", starting with ID_FACTURAS,
        ' ID_CLIENTES and NUMERO.
        Assert.Contains("[FACTURAS]" & vbLf & "1 | 1 | F-001 |", preview)
        Assert.Contains(vbLf & "2 | 1 | F-002 |", preview)
        Assert.DoesNotContain("F-003", preview)
    End Sub

    <Fact>
    Public Sub ListingWithTaxBreakdownGetsItsTaxesAndALabelItsFirstLabel()
        Dim listado = Imprime("3", "SELECT T00.* FROM FACTURAS T00", "IMPRESORA").Output
        ' The taxes of the selected invoices fill the first two slots: 1 from invoice 1, and 2
        ' from invoice 2. The third slot stays 0 with an empty name.
        Assert.Contains("Parámetro nIDIMP1 = 1" & vbLf & "Parámetro nIDIMP2 = 2" & vbLf & "Parámetro nIDIMP3 = 0", listado)
        Assert.Contains("Parámetro IMPUESTO1 = IVA 21" & vbLf & "Parámetro IMPUESTO2 = IVA 10" & vbLf & "Parámetro IMPUESTO3 = " & vbLf, listado)
        Assert.DoesNotContain("FIRSTLABEL", listado)
        Dim etiqueta = Imprime("4", "SELECT T00.* FROM FACTURAS T00", "IMPRESORA").Output
        ' The label gets FIRSTLABEL and none of the tax parameters.
        Assert.Contains("Parámetro FIRSTLABEL = 5", etiqueta)
        Assert.DoesNotContain("nIDIMP1", etiqueta)
    End Sub

    <Fact>
    Public Sub DocumentsArePrintedOneByOneWithTheirNameIbanCopiesAndPrinterAndMarkedPrinted()
        ' Copies and printer come from arguments 15 and 18. Each document is prepared and printed
        ' on its own, under the stub's printer header.
        Dim salida = Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS IN (1, 2)", "IMPRESORA", copias:="2", impresora:="HP").Output
        ' Splitting on that header leaves one chunk per document, two here.
        Dim impresiones = salida.Split({"=== Impresora: HP, copias: 2" & vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, impresiones.Length)
        Assert.StartsWith("Informe: FACTURAS_1", impresiones(0))
        ' The IBAN ES9121000418450200051332 comes out in groups of four characters.
        Assert.Contains("Parámetro cIBANFormat = ES91 2100 0418 4502 0005 1332", impresiones(0))
        Assert.Contains("Parámetro Registro mercantil = Tomo 1", impresiones(0))
        ' Single documents use the STYLE1 columns instead: Courier, not bold, black text.
        Assert.Contains("Estilo Estilo 1: fuente Courier 10, texto Black", impresiones(0))
        Assert.Contains("[FACTURAS]" & vbLf & "1 | 1 | F-001 |", impresiones(0))
        Assert.StartsWith("Informe: FACTURAS_2", impresiones(1))
        Assert.Contains("[FACTURAS]" & vbLf & "2 | 1 | F-002 |", impresiones(1))
        Assert.Equal("1,2", Impresos())
    End Sub

    <Fact>
    Public Sub DocumentsPrintedOnTheDotMatrixPrinterAreMarkedPrinted()
        ' MATRIX goes through the text export with print-after-export on. The stub therefore
        ' prints to EPSON with the default single copy, and invoice 3 is marked printed as well.
        Dim salida = Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS = 3", "MATRIX", impresora:="EPSON").Output
        Assert.Contains("=== Impresora: EPSON, copias: 1" & vbLf & "Informe: FACTURAS_3", salida)
        Assert.Equal("3", Impresos())
    End Sub

    <Fact>
    Public Sub DocumentsExportedToPdfGetAFileEachInTheConfiguredFolder()
        Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS IN (1, 2)", "PDF")
        ' The stub's exports write text, so the .pdf files can be read as text. Each file is named
        ' after its report, FACTURAS_<id>.
        Assert.Contains("1 | 1 | F-001 |", File.ReadAllText(Path.Combine(Carpeta, "pdf", "FACTURAS_1.pdf")))
        Assert.Contains("2 | 1 | F-002 |", File.ReadAllText(Path.Combine(Carpeta, "pdf", "FACTURAS_2.pdf")))
        ' Exporting to PDF marks no invoice printed.
        Assert.Equal("", Impresos())
    End Sub

    <Fact>
    Public Sub ADocumentIsPreviewed()
        Dim preview = Assert.Single(Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS = 2", "PANTALLA").Dialogs)
        ' A single document's report is named after its table and id, here FACTURAS_2, and
        ' previewing it does not mark it printed.
        Assert.StartsWith("Vista previa: FACTURAS_2: Informe: FACTURAS_2", preview)
        Assert.Contains("[FACTURAS]" & vbLf & "2 | 1 | F-002 |", preview)
        Assert.Equal("", Impresos())
    End Sub

    <Fact>
    Public Sub ItsOwnChecksAreReported()
        ' Printout 0 means none was chosen, and an empty criterios means there is no main query.
        Assert.Contains("No se ha seleccionado impreso.", Assert.Single(Imprime("0", "SELECT T00.* FROM FACTURAS T00", "PANTALLA").Dialogs))
        Assert.Contains("No se ha especificado consulta para la tabla principal.", Assert.Single(Imprime("1", "", "PANTALLA").Dialogs))
        ' Printout 9 does not exist. Other dialogs may follow the first, so only the first is
        ' checked.
        Assert.Contains("No se ha encontrado el fichero", Imprime("9", "SELECT T00.* FROM FACTURAS T00", "PANTALLA").Dialogs.First())
        ' Printout 5's report has no FACTURAS data source.
        Assert.Contains("Error al activar tabla: FACTURAS", Assert.Single(Imprime("5", "SELECT T00.* FROM FACTURAS T00", "PANTALLA").Dialogs))
        ' Id 0 matches no invoice.
        Assert.Contains("No se han encontrado registros a imprimir.", Assert.Single(Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS = 0", "IMPRESORA").Dialogs))
        ' 'falta' names a subfolder that does not exist under Carpeta.
        Exec(Empresa, "update CONFIGURACION set RUTAFICHEROSPDF = 'falta'")
        Assert.Contains("La ruta especificada en configuración para guardar los PDF no existe:", Assert.Single(Imprime("1", "SELECT T00.* FROM FACTURAS T00", "PDF").Dialogs))
        ' With both paths empty, no PDF folder is configured at all.
        Exec(Empresa, "update CONFIGURACION set RUTA_ADJUNTOS = '', RUTAFICHEROSPDF = ''")
        Assert.Contains("No ha especificado en configuración para guardar los PDF:", Assert.Single(Imprime("1", "SELECT T00.* FROM FACTURAS T00", "PDF").Dialogs))
    End Sub

    <Fact>
    Public Sub AnEmailedDocumentIsQueuedAndEnvioEmailSendsItWithThePdf()
        ' correo sets the recipient for the single document. generado 3 is the EMAILS_GENERADOS
        ' row that gets marked with the new email's id.
        Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS = 1", "EMAIL", correo:="otro@dest.test", generado:="3")
        Dim id = Scalar(Empresa, "select ID_EMAILS from EMAILS_GENERADOS where ID_EMAILS_GENERADOS = 3 and GENERADO = 'a'")
        Assert.Equal(1, Rows(Empresa, "select 1 from EMAILS where ID_EMAILS_CONFIGURACION = 1 and ID_EMAILS = " & id).Count)
        Dim asunto = "Documento FACTURAS_1.pdf"
        ' Appending Carpeta, which is unique per test, to the subject keeps Mail from finding
        ' another test's message about the same document name.
        Exec(Empresa, "update EMAILS set ASUNTO = ASUNTO || ' " & Carpeta & "'")
        Start(Exe("001_EnvioEmail", "EnvioEmail"), {Empresa, "ID_EMAILS = " & id.ToString()}, {"EnvioEmail"})
        Dim m = Mail(asunto & " " & Carpeta)
        Assert.Contains("To: otro@dest.test", m)
        Assert.Contains("filename=FACTURAS_1.pdf", m)
        ' The attachment holds the stub's text, so the invoice's row shows in the message.
        Assert.Contains("1 | 1 | F-001 |", m)
    End Sub

    <Fact>
    Public Sub SeveralEmailedDocumentsGoEachToItsCustomerAndAnEmployeeWithoutAccountGetsNone()
        ' Employee 8 has no EMPLEADOS row, so the emails get account 0. With two documents, each
        ' goes to its customer's E_MAIL rather than to correo, and the generated row is marked
        ' with ID_EMAILS 0.
        Imprime("2", "SELECT T00.* FROM FACTURAS T00 WHERE T00.ID_FACTURAS IN (1, 3)", "EMAIL", correo:="otro@dest.test", generado:="3", empleado:="8")
        Assert.Equal("0", Scalar(Empresa, "select ID_EMAILS from EMAILS_GENERADOS where GENERADO = 'a'").ToString())
        Dim emails = Rows(Empresa, "select E.ID_EMAILS_CONFIGURACION, C.CORREO, A.FICHERO from EMAILS E join EMAILS_CUENTAS C on C.ID_EMAILS = E.ID_EMAILS and C.TIPO = 'PARA' join EMAILS_ADJUNTOS A on A.ID_EMAILS = E.ID_EMAILS order by E.ID_EMAILS")
        ' Attachment paths are stored with backslashes after the folder.
        Assert.Equal({"0 uno@dest.test " & Carpeta & "\pdf\FACTURAS_1.pdf", "0 dos@dest.test " & Carpeta & "\pdf\FACTURAS_3.pdf"}, emails.Select(Function(r) String.Join(" ", r)))
    End Sub

    <Fact>
    Public Sub TheCsvExportIsWrittenAsCsvIntoTheChosenFolder()
        ' Two dialogs are expected: the CSV options box and the folder browser. The file lands in
        ' the working folder, named after the report.
        Dim run = Imprime("1", "SELECT T00.* FROM FACTURAS T00", "CSV", workDir:=Carpeta, answer:={"CSVExport", "Browse For Folder"})
        Assert.Equal(2, run.Dialogs.Count)
        Assert.Contains("[FACTURAS]" & vbLf & "1 | 1 | F-001 |", File.ReadAllText(Path.Combine(Carpeta, "Mi empresa.csv")))
    End Sub

    <Fact>
    Public Sub TheDesignerShowsEveryTableAndSaveBlockFbStoresTheChangedReportBack()
        ' The answer waits for the designer window, moves to the end, types nuevo and presses
        ' Escape. This closes the window, and the stub writes the text back to the .frx.
        Dim run = Imprime("1", "SELECT T00.* FROM FACTURAS T00", "PANTALLA", disenio:="TRUE", todas:="TRUE", answer:={"Dise.*>key ctrl+End;type nuevo;key Escape"})
        Assert.StartsWith("Dise", Assert.Single(run.Dialogs))
        Dim guardado = ""
        ' The changed report reaches CONFIG_IMPRESOS through Save_blockFB, so the loop polls up to
        ' 50 times at 200 ms, about 10 seconds, before checking it.
        For i = 1 To 50
            guardado = Text.Encoding.UTF8.GetString(Scalar(Comun, "select FICHERO from CONFIG_IMPRESOS where ID_CONFIG_IMPRESOS = 1"))
            If guardado.EndsWith("nuevo") Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.EndsWith("</Report>nuevo", guardado)
        ' FACTURAS comes from the main query. Because todas is TRUE, CLIENTES is added from the
        ' database's tables, disabled.
        Assert.Contains("<TableDataSource Name=""FACTURAS"" SelectCommand=""SELECT T00.* FROM FACTURAS T00"" />", guardado)
        Assert.Contains("<TableDataSource Name=""CLIENTES"" SelectCommand=""select * from CLIENTES"" Enabled=""false"" />", guardado)
    End Sub
End Class
