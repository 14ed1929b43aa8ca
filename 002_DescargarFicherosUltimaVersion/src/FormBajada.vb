Imports Generic.LogD.Server

Public Class FormBajada
    Dim m_oFrmCode As FormBajadaCode
#Region "variables formularios"
    Dim m_oMouseOffset As Point
#End Region 'variables formularios
    Sub New()
        ' This call is required by the designer.
        Try
            InitializeComponent()

            m_oFrmCode = New FormBajadaCode(Me) 'Elemnetos comunes

            LabelKbTotales.Text = ""
        Catch oEx As Generic.LogD.LogSavedException
            ' This exception means the error is already logged; only the user is told.
            MessageBox.Show("No fue posible realizar la operación")
        Catch ex As Exception
            LogServer.SaveErrorInLogFile(ex)
            MessageBox.Show("No fue posible realizar la operación")
        End Try
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub FormBajada_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        m_oFrmCode.Salir()
    End Sub

    Private Sub FormBajada_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Timer1.Enabled = False
        m_oFrmCode.Load()
        ' Enabled only after Load, so the form shows before the first tick starts the download.
        Timer1.Enabled = True 'Ejecutamos automaticamente
    End Sub

    ''' <summary>
    ''' Lanza el proceso
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' A manual click before the first tick cancels the automatic start, so the download runs
        ' once.
        Timer1.Enabled = False
        m_oFrmCode.DownLoad()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Button1_Click(sender, e)
        Timer1.Enabled = False 'Solo queremos que se ejecute una vez
    End Sub

End Class
