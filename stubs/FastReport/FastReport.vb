' A plain stand-in for the FastReport reporting library, which no registry serves: only the members
' that ImpresionFastReport calls. It runs the data sources' queries on the real database and lays the
' report out as plain text; the preview and the designer are plain windows
' (Escape or Cerrar closes them), the printer is standard output. The designer shows the .frx with
' the connections and data sources that the report holds in memory.
Imports System.Xml.Linq
Imports FirebirdSql.Data.FirebirdClient

Namespace FastReport

    Public Enum Language
        CSharp
        Vb
    End Enum

    Public Enum PrintMode
        [Default]
        Split
        Scale
    End Enum

    Public Class ReportInfo
        Public Version As String = ""
        Public Author As String = ""
        Public Name As String = ""
    End Class

    Public Class PrintSettings
        Public ShowDialog As Boolean = True
        Public Copies As Integer = 1
        Public Collate As Boolean = True
        Public PrintMode As PrintMode = PrintMode.Default
        Public Printer As String = ""
    End Class

    Public Class Dictionary
        Public Connections As New List(Of Data.FirebirdDataConnection)
    End Class

    Public Class SolidFill
        Public Color As Color
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Class Style
        Public Name As String = ""
        Public Font As Font
        Public Fill As SolidFill
        Public TextFill As SolidFill
        Public ApplyFont, ApplyBorder, ApplyTextFill, ApplyFill As Boolean

        Public Overrides Function ToString() As String
            Dim text = "Estilo " & Name
            If ApplyFont Then text &= ": fuente " & Font.OriginalFontName & " " & Font.Size & If(Font.Bold, " negrita", "")
            If ApplyTextFill Then text &= ", texto " & ColorTranslator.ToHtml(TextFill.Color)
            If ApplyFill Then text &= ", fondo " & ColorTranslator.ToHtml(Fill.Color)
            Return text
        End Function
    End Class

    Public Class DesignerRestrictions
        Public DontCreateData, DontLoadReport As Boolean
    End Class

    Public Class DesignerSettings
        Public Restrictions As New DesignerRestrictions
        Public ShowInTaskbar As Boolean
        Public DefaultFont As Font
    End Class

    Public Class PreviewSettings
        Public ShowInTaskbar As Boolean
    End Class

    Public Class EmailSettings
        Public UseMAPI As Boolean
    End Class

    Public Class EnvironmentSettings
        Public DesignerSettings As New DesignerSettings
        Public PreviewSettings As New PreviewSettings
        Public EmailSettings As New EmailSettings
        Public UseRibbonUI As Boolean = True
    End Class

    Public Class Report
        Implements IDisposable

        Public ScriptLanguage As Language = Language.CSharp
        Public ReportInfo As New ReportInfo
        Public Dictionary As New Dictionary
        Public PrintSettings As New PrintSettings
        Public Styles As New List(Of Style)
        Public Parameters As New Dictionary(Of String, Object)
        Public IsDesigning As Boolean
        Public FileName As String
        Private prepared As String

        ' Reads the .frx (XML) and the Firebird connections and table data sources it declares.
        Public Sub Load(fileName As String)
            ' Only the Firebird connections and their table data sources are read here.
            ' FastReport's Load restores the whole report, including pages, bands and objects.
            Dim frx = XDocument.Load(fileName)
            Me.FileName = fileName
            For Each c In frx.Descendants("FirebirdDataConnection")
                Dim connection As New Data.FirebirdDataConnection With {.Name = CStr(c.Attribute("Name")), .ConnectionString = CStr(c.Attribute("ConnectionString"))}
                For Each t In c.Elements("TableDataSource")
                    connection.Tables.Add(New Data.TableDataSource With {.Name = CStr(t.Attribute("Name")), .SelectCommand = CStr(t.Attribute("SelectCommand")), .Enabled = CStr(t.Attribute("Enabled")) <> "false"})
                Next
                Dictionary.Connections.Add(connection)
            Next
        End Sub

        Public Sub SetParameterValue(name As String, value As Object)
            Parameters(name) = value
        End Sub

        Public Function GetDataSource(name As String) As Data.TableDataSource
            Return Dictionary.Connections.SelectMany(Function(c) c.Tables).FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ' Runs each enabled data source's query and lays the report out as text, one line a row.
        Public Sub Prepare()
            ' Prepare is a Sub here and builds plain text. FastReport's Prepare builds report
            ' pages from the report's bands and returns a Boolean.
            Dim text As New StringBuilder
            text.AppendLine("Informe: " & ReportInfo.Name)
            For Each p In Parameters
                text.AppendLine("Parámetro " & p.Key & " = " & Convert.ToString(p.Value))
            Next
            For Each s In Styles
                text.AppendLine(s.ToString())
            Next
            For Each c In Dictionary.Connections
                For Each t In c.Tables.Where(Function(x) x.Enabled)
                    text.AppendLine("[" & t.Name & "]")
                    Using db As New FbConnection(c.ConnectionString)
                        db.Open()
                        Using rows = New FbCommand(t.SelectCommand, db).ExecuteReader()
                            While rows.Read()
                                text.AppendLine(String.Join(" | ", Enumerable.Range(0, rows.FieldCount).Select(Function(i) Convert.ToString(rows.GetValue(i)).Trim())))
                            End While
                        End Using
                    End Using
                Next
            Next
            prepared = text.ToString()
        End Sub

        Public Sub ShowPrepared()
            TextWindow.Show("Vista previa: " & ReportInfo.Name, prepared, True)
        End Sub

        ' The printer: the prepared text on standard output under a line naming the printer and the copies.
        Public Sub PrintPrepared()
            Print(PrintSettings.Printer, PrintSettings.Copies, prepared)
        End Sub

        Friend Shared Sub Print(printer As String, copies As Integer, text As String)
            ' The text goes out once, whatever the copies count. A printer driven by FastReport
            ' prints that many copies.
            Console.WriteLine("=== Impresora: " & If(printer = "", "(predeterminada)", printer) & ", copias: " & copies)
            Console.Write(text)
            Console.Out.Flush()
        End Sub

        Public Sub Export(export As Export.ExportBase, fileName As String)
            Using file As New FileStream(fileName, FileMode.Create)
                Me.Export(export, file)
            End Using
        End Sub

        Public Sub Export(export As Export.ExportBase, stream As Stream)
            ' Every export writes the prepared text in its Encoding, whatever its type. A
            ' PDFExport file holds plain text here, whereas FastReport's PDFExport writes a PDF
            ' document, and Excel2007Export, CSVExport and ODSExport write their own formats.
            Dim bytes = export.Encoding.GetBytes(prepared)
            stream.Write(bytes, 0, bytes.Length)
            Dim text = TryCast(export, FastReport.Export.Text.TextExport)
            If text IsNot Nothing AndAlso text.PrintAfterExport Then Print(text.PrinterName, PrintSettings.Copies, prepared)
        End Sub

        ' The designer: the .frx text, with the connections and data sources as they are in memory, in a
        ' window; closing it writes the text back to the file.
        Public Sub Design()
            IsDesigning = True
            Dim frx = XDocument.Load(FileName)
            frx.Descendants("FirebirdDataConnection").Remove()
            If frx.Root.Element("Dictionary") Is Nothing Then frx.Root.Add(New XElement("Dictionary"))
            frx.Root.Element("Dictionary").Add(Dictionary.Connections.Select(Function(c) New XElement("FirebirdDataConnection", New XAttribute("Name", If(c.Name, "")), New XAttribute("ConnectionString", c.ConnectionString),
                c.Tables.Select(Function(t) New XElement("TableDataSource", New XAttribute("Name", t.Name), New XAttribute("SelectCommand", t.SelectCommand), If(t.Enabled, Nothing, New XAttribute("Enabled", "false")))))))
            File.WriteAllText(FileName, TextWindow.Show("Diseño: " & ReportInfo.Name, frx.ToString(), False))
            IsDesigning = False
        End Sub

        ''' <summary>
        ''' Disposing does nothing here. FastReport's Report releases its pages and objects on
        ''' Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Module TextWindow
        Public Function Show(title As String, text As String, [readOnly] As Boolean) As String
            Using window As New Form With {.Text = title, .Width = 800, .Height = 600}
                Dim box As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = text, .ReadOnly = [readOnly], .Font = New Font(FontFamily.GenericMonospace, 9)}
                Dim close As New Button With {.Text = "Cerrar", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
                window.Controls.Add(box)
                window.Controls.Add(close)
                window.CancelButton = close
                window.ShowDialog()
                Return box.Text
            End Using
        End Function
    End Module
End Namespace

Namespace FastReport.Utils
    Public Class RegisteredObjects
        Public Shared ReadOnly Connections As New List(Of Type)
        Public Shared Sub AddConnection(connectionType As Type)
            If Not Connections.Contains(connectionType) Then Connections.Add(connectionType)
        End Sub
    End Class
End Namespace

Namespace FastReport.Data
    Public Class TableDataSource
        Public Name As String
        Public SelectCommand As String
        Public Enabled As Boolean
    End Class

    Public Class FirebirdDataConnection
        Public Name As String
        Public ConnectionString As String
        Public Tables As New List(Of TableDataSource)

        ' Adds a disabled data source for each user table of the database that has none yet.
        Public Sub CreateAllTables()
            Using db As New FbConnection(ConnectionString)
                db.Open()
                Using rows = New FbCommand("select trim(rdb$relation_name) from rdb$relations where coalesce(rdb$system_flag, 0) = 0 order by 1", db).ExecuteReader()
                    While rows.Read()
                        Dim name = rows.GetString(0)
                        If Not Tables.Any(Function(t) t.Name = name) Then
                            Tables.Add(New TableDataSource With {.Name = name, .SelectCommand = "select * from " & name})
                        End If
                    End While
                End Using
            End Using
        End Sub
    End Class
End Namespace

Namespace FastReport.Export
    Public MustInherit Class ExportBase
        Public Name As String = ""
        Public ShowProgress, OpenAfterExport, AllowOpenAfter As Boolean
        Public Encoding As Encoding = New UTF8Encoding(False)

        ' The export's options dialog: a plain OK/Cancel box.
        Public Function ShowDialog() As Boolean
            Return MessageBox.Show("Exportar " & Name, Me.GetType().Name, MessageBoxButtons.OKCancel) = DialogResult.OK
        End Function
    End Class
End Namespace

Namespace FastReport.Export.Pdf
    Public Class PDFExport
        Inherits ExportBase
        Public Compressed, DisplayDocTitle, EmbeddingFonts, Background As Boolean
    End Class
End Namespace

Namespace FastReport.Export.Text
    Public Class TextExportPrinterCommand
        Public Name As String
        Public SequenceOn As New List(Of Byte)
        Public SequenceOff As New List(Of Byte)
    End Class

    Public Class TextExportPrinterType
        Public Name As String
        Public Commands As New List(Of TextExportPrinterCommand)
    End Class

    Public Class TextExport
        Inherits ExportBase
        Public TextFrames, PrintAfterExport As Boolean
        Public ScaleX, ScaleY As Single
        Public PrinterName As String = ""
        Public PrinterTypes As New List(Of TextExportPrinterType)
        Public PrinterType As Integer
    End Class
End Namespace

Namespace FastReport.Export.OoXML
    Public Class Excel2007Export
        Inherits ExportBase
    End Class
End Namespace

Namespace FastReport.Export.Csv
    Public Class CSVExport
        Inherits ExportBase
    End Class
End Namespace

Namespace FastReport.Export.Odf
    Public Class ODSExport
        Inherits ExportBase
    End Class
End Namespace
