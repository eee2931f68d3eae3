' Runs the built DoctoText.exe under mono as a user would. One class: LibreOffice converts one file at a time.
Public Class DoctoTextTests
   Implements IDisposable

   ' A fresh folder for each test.
   Private ReadOnly carpeta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "doctotext" & Guid.NewGuid().ToString("N"))).FullName

   ''' <summary>
   ''' Two paragraphs around a two-row, two-cell RTF table; each test expects the table back as one
   ''' tab-separated line per row.
   ''' </summary>
   Private Const Documento As String = "{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}" & vbCrLf &
      "\pard Antes\par" & vbCrLf &
      "\trowd\cellx2000\cellx4000\pard\intbl A1\cell B1\cell\row" & vbCrLf &
      "\trowd\cellx2000\cellx4000\pard\intbl A2\cell B2\cell\row" & vbCrLf &
      "\pard Fin\par}"

   ''' <summary>
   ''' Runs DoctoText.exe under mono from the given working directory with one quoted argument,
   ''' returning its standard output. MONO_IOMAP=all lets mono resolve backslash paths such as
   ''' ".\sub\name.rtf".
   ''' </summary>
   Private Function Ejecutar(directorio As String, argumento As String) As String
      Dim inicio As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DoctoText.exe") & """ """ & argumento & """")
      inicio.WorkingDirectory = directorio
      inicio.UseShellExecute = False
      inicio.RedirectStandardOutput = True
      inicio.EnvironmentVariables("MONO_IOMAP") = "all"
      Using proceso = Process.Start(inicio)
         Dim salida As String = proceso.StandardOutput.ReadToEnd()
         proceso.WaitForExit()
         Return salida
      End Using
   End Function

   <Fact>
   Public Sub AyudaSinImportarMayusculas()
      ' The help keyword is given in upper case, so a match must ignore case.
      Assert.StartsWith("Utilidad para pasar un Archivo de Word a TXT", Ejecutar(carpeta, "AYUDA"))
   End Sub

   ''' <summary>
   ''' Each case gives the input's subfolder, the working directory under the test folder, and the
   ''' argument; Nothing passes the absolute path. Folder names with a dot or a space check path
   ''' handling.
   ''' </summary>
   <Theory>
   <InlineData("sub", "sub", ".name.rtf")>
   <InlineData("sub", "", ".\sub\name.rtf")>
   <InlineData("sub", "", Nothing)>
   <InlineData("mis.docs", "", Nothing)>
   <InlineData("mis docs", "", Nothing)>
   Public Sub ConvierteLaTablaEnFilasConTabuladores(subcarpeta As String, directorio As String, argumento As String)
      File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(carpeta, subcarpeta)).FullName, "name.rtf"), Documento)
      Ejecutar(Path.Combine(carpeta, directorio), If(argumento, Path.Combine(carpeta, subcarpeta, "name.rtf")))
      Dim esperado As String = "Antes" & vbCrLf & "A1" & vbTab & "B1" & vbCrLf & "A2" & vbTab & "B2" & vbCrLf & "Fin" & vbCrLf
      ' The output must sit next to the input as name.txt: a UTF-16 byte-order mark, then each
      ' paragraph and table row ending in CRLF.
      Assert.Equal(Encoding.Unicode.GetPreamble().Concat(Encoding.Unicode.GetBytes(esperado)), File.ReadAllBytes(Path.Combine(carpeta, subcarpeta, "name.txt")))
   End Sub

   <Theory>
   <InlineData(".nada.doc")>
   <InlineData("n")>
   Public Sub ArchivoQueNoExisteDaError(argumento As String)
      ' A missing file, relative or bare, prints ERROR!!! and leaves no .txt anywhere below.
      Assert.Contains("ERROR!!!", Ejecutar(carpeta, argumento))
      Assert.Empty(Directory.GetFiles(carpeta, "*.txt", SearchOption.AllDirectories))
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Directory.Delete(carpeta, True)
   End Sub

End Class
