Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports DescargarFicherosUltimaVersion

''' <summary>
''' Serves a small and a large file from a local HttpListener, runs the real download form against
''' it, and checks that each file lands byte for byte in the folder next to FormBajada's assembly.
''' </summary>
Public Class DescargaTests

    <Fact>
    Public Sub Download_BringsEveryFileIntoTheProgramFolderAndCloses()
        Dim oFiles As New Dictionary(Of String, Byte()) From {
            {"pequeno.txt", Text.Encoding.UTF8.GetBytes("version nueva")},
            {"grande.bin", Enumerable.Range(0, 300000).Select(Function(i) CByte(i Mod 251)).ToArray()}}
        Dim sFolder As String = Path.GetDirectoryName(GetType(FormBajada).Assembly.Location)
        ' An older copy of one file is written first, so the byte comparison also proves that an
        ' existing file gets replaced.
        File.WriteAllText(Path.Combine(sFolder, "pequeno.txt"), "version vieja")

        ' Serves the files at the server URL of App.config
        Dim oServer As New HttpListener
        oServer.Prefixes.Add(System.Configuration.ConfigurationSettings.AppSettings("UrlUltimaVersion"))
        oServer.Start()
        Dim oServing As New Thread(
            Sub()
                Try
                    Do
                        Dim oContext As HttpListenerContext = oServer.GetContext()
                        ' The request path minus its leading slash is the dictionary key; for
                        ' example, "/grande.bin" becomes "grande.bin".
                        Dim bFile() As Byte = oFiles(oContext.Request.Url.AbsolutePath.TrimStart("/"c))
                        ' The content length is set so the WebClient can report
                        ' TotalBytesToReceive for the progress labels.
                        oContext.Response.ContentLength64 = bFile.Length
                        oContext.Response.OutputStream.Write(bFile, 0, bFile.Length)
                        oContext.Response.Close()
                    Loop
                Catch
                End Try
            End Sub)
        oServing.Start()

        Try
            ' Application.Run returns when the form closes, and BajarFichero closes the form after
            ' the last file is written, so the checks below run on complete files.
            Application.Run(New FormBajada)
        Finally
            oServer.Stop()
        End Try

        For Each oFile As KeyValuePair(Of String, Byte()) In oFiles
            Assert.Equal(oFile.Value, File.ReadAllBytes(Path.Combine(sFolder, oFile.Key)))
            ' Each file is deleted after checking, so the next run starts from the old copy again.
            File.Delete(Path.Combine(sFolder, oFile.Key))
        Next
    End Sub

End Class
