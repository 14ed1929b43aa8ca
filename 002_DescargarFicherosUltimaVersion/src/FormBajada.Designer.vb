<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormBajada
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormBajada))
        Me.LabelArchivo = New System.Windows.Forms.Label()
        Me.progressBarFile = New System.Windows.Forms.ProgressBar()
        Me.LabelKbTotales = New System.Windows.Forms.Label()
        Me.labelKbEstado = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LabelArchivo
        '
        Me.LabelArchivo.AutoSize = True
        Me.LabelArchivo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelArchivo.Location = New System.Drawing.Point(12, 29)
        Me.LabelArchivo.Name = "LabelArchivo"
        Me.LabelArchivo.Size = New System.Drawing.Size(73, 13)
        Me.LabelArchivo.TabIndex = 11
        Me.LabelArchivo.Text = "Cargando..."
        Me.LabelArchivo.Visible = False
        '
        'progressBarFile
        '
        Me.progressBarFile.Location = New System.Drawing.Point(12, 48)
        Me.progressBarFile.Name = "progressBarFile"
        Me.progressBarFile.Size = New System.Drawing.Size(333, 14)
        Me.progressBarFile.TabIndex = 12
        Me.progressBarFile.Visible = False
        '
        'LabelKbTotales
        '
        Me.LabelKbTotales.BackColor = System.Drawing.SystemColors.Control
        Me.LabelKbTotales.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelKbTotales.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.LabelKbTotales.Location = New System.Drawing.Point(63, 65)
        Me.LabelKbTotales.Name = "LabelKbTotales"
        Me.LabelKbTotales.Size = New System.Drawing.Size(93, 16)
        Me.LabelKbTotales.TabIndex = 15
        Me.LabelKbTotales.Visible = False
        '
        'labelKbEstado
        '
        Me.labelKbEstado.BackColor = System.Drawing.SystemColors.Control
        Me.labelKbEstado.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelKbEstado.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.labelKbEstado.Location = New System.Drawing.Point(15, 65)
        Me.labelKbEstado.Name = "labelKbEstado"
        Me.labelKbEstado.Size = New System.Drawing.Size(42, 16)
        Me.labelKbEstado.TabIndex = 14
        Me.labelKbEstado.Text = "..."
        Me.labelKbEstado.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 3)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(333, 23)
        Me.Button1.TabIndex = 16
        Me.Button1.Text = "Obtener ultimos ficheros de aplicación"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'FormBajada
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(357, 90)
        Me.ControlBox = False
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.LabelKbTotales)
        Me.Controls.Add(Me.labelKbEstado)
        Me.Controls.Add(Me.progressBarFile)
        Me.Controls.Add(Me.LabelArchivo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormBajada"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Obtener ultimos ficheros de aplicación"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelArchivo As System.Windows.Forms.Label
    Friend WithEvents progressBarFile As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelKbTotales As System.Windows.Forms.Label
    Friend WithEvents labelKbEstado As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
