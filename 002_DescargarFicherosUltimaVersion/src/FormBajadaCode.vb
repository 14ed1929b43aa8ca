Imports System.IO
Imports System.Net
Imports Generic.LogD.Server

''' <summary>
''' Logic of FormBajada: downloads the latest files of the application from the server into
''' the program's folder, one after another, showing the progress of each.
''' </summary>
Public Class FormBajadaCode
    Private Const MENSAJE_ERROR As String = "No fue posible realizar la operación"

    Dim m_oForm As FormBajada
    Dim WithEvents m_oWebClient As WebClient
    Dim m_sUrl As String
    Dim m_sFicheros() As String
    Dim m_iFichero As Integer

    Sub New(ByVal oForm As FormBajada)
        m_oForm = oForm
    End Sub

    ''' <summary>
    ''' Lee de la configuración la URL del servidor y los ficheros (separados por ";")
    ''' </summary>
    Public Sub Load()
        Try
            ' Under Mono a form with no control box loses its caption's height from the client
            ' area, which hides the KB labels
            If m_oForm.ClientSize.Height < m_oForm.LabelKbTotales.Bottom Then
                m_oForm.ClientSize = New Size(m_oForm.ClientSize.Width, m_oForm.LabelKbTotales.Bottom + m_oForm.LabelKbTotales.Height \ 2)
            End If
            m_sUrl = System.Configuration.ConfigurationSettings.AppSettings("UrlUltimaVersion")
            m_sFicheros = System.Configuration.ConfigurationSettings.AppSettings("FicherosUltimaVersion").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            MessageBox.Show(MENSAJE_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Descarga los ficheros, empezando por el primero
    ''' </summary>
    Public Sub DownLoad()
        Try
            Salir()
            m_iFichero = 0
            m_oWebClient = New WebClient
            m_oForm.LabelArchivo.Visible = True
            m_oForm.progressBarFile.Visible = True
            m_oForm.labelKbEstado.Visible = True
            m_oForm.LabelKbTotales.Visible = True
            BajarFichero()
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            MessageBox.Show(MENSAJE_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Detiene la descarga en curso y libera el cliente
    ''' </summary>
    Public Sub Salir()
        Try
            If m_oWebClient IsNot Nothing Then
                m_oWebClient.CancelAsync()
                m_oWebClient.Dispose()
            End If
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pide el fichero en curso al servidor; cuando no quedan, cierra el formulario
    ''' </summary>
    Private Sub BajarFichero()
        If m_iFichero < m_sFicheros.Length Then
            m_oForm.LabelArchivo.Text = m_sFicheros(m_iFichero)
            m_oForm.progressBarFile.Value = 0
            m_oWebClient.DownloadDataAsync(New Uri(m_sUrl & m_sFicheros(m_iFichero)))
        Else
            m_oForm.Close()
        End If
    End Sub

    Private Sub m_oWebClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles m_oWebClient.DownloadProgressChanged
        m_oForm.progressBarFile.Value = e.ProgressPercentage
        m_oForm.labelKbEstado.Text = (e.BytesReceived \ 1024).ToString
        m_oForm.LabelKbTotales.Text = "/ " & (e.TotalBytesToReceive \ 1024) & " KB"
    End Sub

    Private Sub m_oWebClient_DownloadDataCompleted(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs) Handles m_oWebClient.DownloadDataCompleted
        Try
            If e.Cancelled Then Exit Sub
            If e.Error IsNot Nothing Then
                LogServer.SaveErrorInLogFile(e.Error, m_sFicheros(m_iFichero))
                MessageBox.Show(MENSAJE_ERROR)
                Exit Sub
            End If
            ' Replaces the old copy only once the whole file is in
            File.WriteAllBytes(Path.Combine(My.Application.Info.DirectoryPath, m_sFicheros(m_iFichero)), e.Result)
            m_iFichero += 1
            BajarFichero()
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            MessageBox.Show(MENSAJE_ERROR)
        End Try
    End Sub

End Class
