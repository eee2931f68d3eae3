' Stand-in for Microsoft Word and its interop assembly, which can't run here (no Windows, no COM).
' It holds only the members DoctoText calls and does their work itself: Documents.Open reads a .docx
' with DocumentFormat.OpenXml into the body's paragraphs and tables, in document order; a file that
' is not a zip (.doc, .rtf) is first turned into .docx by LibreOffice (soffice --headless).
' SaveAs writes the text as Word's Unicode plain-text export does.

Namespace Microsoft.Office.Interop.Word

   Public Enum WdTableFieldSeparator
      wdSeparateByTabs = 1
   End Enum

   Public Enum WdSaveFormat
      wdFormatUnicodeText = 7
   End Enum

   Public Class Application
      Public Property Visible As Boolean
      Public ReadOnly Property Documents As New Documents

      Public Sub Quit()
      End Sub
   End Class

   Public Class Documents

      Public Function Open(FileName As String) As Document
         Try
            Dim ruta As String = Path.GetFullPath(FileName)
            Dim contenido As Byte() = File.ReadAllBytes(ruta)
            ' Word tells the format by the content: what is not a zip is converted first.
            If Encoding.ASCII.GetString(contenido, 0, 2) <> "PK" Then contenido = ConvertirADocx(ruta)
            Using docx = WordprocessingDocument.Open(New MemoryStream(contenido), False)
               Return New Document(docx.MainDocumentPart.Document.Body)
            End Using
         Catch ex As Exception When Not TypeOf ex Is COMException
            Throw New COMException("No se puede abrir el archivo " & FileName & ": " & ex.Message)
         End Try
      End Function

      Private Function ConvertirADocx(ruta As String) As Byte()
         Dim carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
         Directory.CreateDirectory(carpeta)
         Dim inicio As New ProcessStartInfo("soffice", "--headless --convert-to docx --outdir """ & carpeta & """ """ & ruta & """")
         inicio.UseShellExecute = False
         inicio.RedirectStandardOutput = True
         inicio.RedirectStandardError = True
         Using proceso = Process.Start(inicio)
            proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
         End Using
         Dim docx As String = Path.Combine(carpeta, Path.GetFileNameWithoutExtension(ruta) & ".docx")
         Dim contenido As Byte() = If(File.Exists(docx), File.ReadAllBytes(docx), Nothing)
         Directory.Delete(carpeta, True)
         If contenido Is Nothing Then Throw New COMException("LibreOffice no pudo convertir el archivo " & ruta)
         Return contenido
      End Function
   End Class

   Public Class Document
      ' Paragraph texts (String) and tables, in document order.
      Private ReadOnly partes As New List(Of Object)

      Friend Sub New(cuerpo As W.Body)
         For Each elemento In cuerpo.ChildElements
            If TypeOf elemento Is W.Paragraph Then
               partes.Add(elemento.InnerText)
            ElseIf TypeOf elemento Is W.Table Then
               partes.Add(New Table(elemento.Elements(Of W.TableRow)().Select(Function(fila) fila.Elements(Of W.TableCell)().Select(Function(celda) celda.InnerText).ToList()).ToList()))
            End If
         Next
      End Sub

      ' The tables not yet converted, as Word drops a converted table from the document's Tables.
      Public ReadOnly Property Tables As List(Of Table)
         Get
            Return partes.OfType(Of Table)().Where(Function(tabla) Not tabla.Convertida).ToList()
         End Get
      End Property

      Public Sub SaveAs(FileName As String, FileFormat As WdSaveFormat)
         Dim texto As New StringBuilder
         For Each parte In partes
            Dim tabla = TryCast(parte, Table)
            Dim lineas As IEnumerable(Of String) = If(tabla Is Nothing, {CStr(parte)}, tabla.Lineas())
            For Each linea In lineas
               texto.Append(linea).Append(vbCrLf)
            Next
         Next
         File.WriteAllText(FileName, texto.ToString(), Encoding.Unicode)
      End Sub

      Public Sub Close(SaveChanges As Boolean)
      End Sub
   End Class

   Public Class Table
      Private ReadOnly filas As List(Of List(Of String))
      Friend Convertida As Boolean

      Friend Sub New(filas As List(Of List(Of String)))
         Me.filas = filas
      End Sub

      Public Sub ConvertToText(Separator As WdTableFieldSeparator, NestedTables As Boolean)
         Convertida = True
      End Sub

      ' Unconverted, each cell stands on a line of its own; converted, each row is one line with
      ' its cells joined by a tab.
      Friend Function Lineas() As IEnumerable(Of String)
         If Convertida Then Return filas.Select(Function(fila) String.Join(vbTab, fila))
         Return filas.SelectMany(Function(fila) fila)
      End Function
   End Class

End Namespace
