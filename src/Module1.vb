' Converts a Word-readable document named on the command line into a Unicode plain-text file
' beside it, driving Word through COM interop. Main reads the raw argument string and either
' prints Spanish usage help or passes the quote-trimmed path to TextoArchivoDocDocx. That method
' resolves dot-prefixed paths against the current directory and derives the .txt name. It then
' opens the document in a hidden Word instance, flattens its tables into tab-separated text, saves
' it as Unicode text, and closes Word in a Finally block.
Option Compare Text

Imports System
Imports System.IO.Directory
Imports System.IO.Path
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports DoctoText.My.Resources

Module Module1

   Sub Main()

      Dim comando As String
      Dim cad() As String 'arreglo de parametros
      Dim args As String
      args = Command()

      ' The whole line, without its quotes, is the path, so it may hold spaces; help takes the
      ' first space-separated token.
      cad = args.Split(" ")
      comando = args.Trim(" "c, """"c)

      ' Because of Option Compare Text, "AYUDA" or "Ayuda" also selects the help text.
      If cad(0) = "ayuda" Then
         Console.WriteLine("Utilidad para pasar un Archivo de Word a TXT   2017.")
         Console.WriteLine("Formatos permitidos *.rtf, *.doc, *.docx Salida format texto plano .txt")
         Console.WriteLine("Manera de uso Ejemplo con PATH:")
         Console.WriteLine(" DoctoText.exe c:\[path]\Archivo.doc  [path]=ruta completa del archivo.")
         Console.WriteLine("sin PATH: ")
         Console.WriteLine(" DoctoText.exe .Archivo.doc funcionara cuando el documento este en la misma carpeta del comando.")
         Console.WriteLine("PATH relativo:")
         Console.WriteLine(" DoctoText.exe .\doc\Archivo.doc funcionara cuando el documento este en las carpetas arriba del comando.")
         Console.WriteLine("Programador: Juan P. Ejemplo.")

       Else
         TextoArchivoDocDocx(comando)

      End If

   End Sub

   Sub TextoArchivoDocDocx(ByRef rutaArchivo As String)
      Dim stpath As String = ""
      Dim WordApp As Word.Application
      Dim WordDoc As Word.Document
      Dim nombreArchivo() As String
      Dim txtPath As String
      Dim docPath As String
      Dim path As String = ""
      Dim tablas As Word.Table
      ' Any leading dot marks the path as relative to the current directory: ".\doc\A.doc" becomes
      ' "doc\A.doc" and ".A.doc" becomes "A.doc".
      If Left(rutaArchivo, 2) = ".\" Then
         stpath = "1"
         rutaArchivo = rutaArchivo.Substring(2, rutaArchivo.Length - 2)
      End If
      If Left(rutaArchivo, 1) = "." Then
         stpath = "1"
         rutaArchivo = rutaArchivo.Substring(1, rutaArchivo.Length - 1)
      End If

      docPath = rutaArchivo
      nombreArchivo = GetFileName(rutaArchivo).Split(".")

      If stpath = "1" Then path = My.Computer.FileSystem.CurrentDirectory

      ' The output name is the file name's part before its first dot: "c:\docs\Informe.v2.doc" gives
      ' "c:\docs\Informe.txt".
      txtPath = Left(rutaArchivo, rutaArchivo.Length - GetFileName(rutaArchivo).Length) & nombreArchivo(0)
         txtPath += ".txt"
      ' With current directory "C:\w", ".\doc\A.doc" yields docPath "C:\w\doc\A.doc" and txtPath
      ' "C:\w\doc\A.txt".
      If stpath = "1" Then
         docPath = path + "\" & docPath
         txtPath = path + "\" & txtPath
      End If

         WordApp = Nothing
         WordDoc = Nothing

         WordApp = New Word.Application
            WordApp.Visible = False
            Try
               WordDoc = WordApp.Documents.Open(docPath)
               If WordDoc.Tables.Count > 0 Then
                  ' The tables are copied to a list first because each conversion removes that
                  ' table from the document's Tables collection.
                  For Each tablas In WordDoc.Tables.Cast(Of Word.Table)().ToList()   'Cicla  para eliminar las tablas creadas en word
                     tablas.ConvertToText(Word.WdTableFieldSeparator.wdSeparateByTabs, False)
                  Next
               End If
               ' SaveAs writes to the new .txt path, and Close(False) later discards the table
               ' conversions, so the source document on disk is left unchanged.
               WordDoc.SaveAs(txtPath, FileFormat:=Word.WdSaveFormat.wdFormatUnicodeText)
               Return
            Catch com_excep As System.Runtime.InteropServices.COMException
               Console.WriteLine("ERROR!!! {0}", com_excep.Message)

            Finally
               ' This runs after the Return as well as after a caught COMException, so Word is
               ' quit in both cases.
               If Not (WordDoc Is Nothing) Then WordDoc.Close(False)
               WordDoc = Nothing
               WordApp.Quit()
            End Try

   End Sub

End Module
