<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.btnImportar = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.btnLimpiar = New System.Windows.Forms.Button()
        Me.txtMensajeIn = New System.Windows.Forms.TextBox()
        Me.lblTipoMensaje = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnImportar
        '
        Me.btnImportar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImportar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btnImportar.Location = New System.Drawing.Point(582, 603)
        Me.btnImportar.Name = "btnImportar"
        Me.btnImportar.Size = New System.Drawing.Size(131, 45)
        Me.btnImportar.TabIndex = 2
        Me.btnImportar.Text = "Importar"
        Me.btnImportar.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLog.Location = New System.Drawing.Point(26, 100)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(824, 493)
        Me.txtLog.TabIndex = 3
        Me.txtLog.Text = "Importar fichero"
        '
        'btnLimpiar
        '
        Me.btnLimpiar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnLimpiar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btnLimpiar.Location = New System.Drawing.Point(719, 603)
        Me.btnLimpiar.Name = "btnLimpiar"
        Me.btnLimpiar.Size = New System.Drawing.Size(131, 45)
        Me.btnLimpiar.TabIndex = 4
        Me.btnLimpiar.Text = "Limpiar ventanas"
        Me.btnLimpiar.UseVisualStyleBackColor = True
        '
        'txtMensajeIn
        '
        Me.txtMensajeIn.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMensajeIn.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMensajeIn.Location = New System.Drawing.Point(26, 12)
        Me.txtMensajeIn.Multiline = True
        Me.txtMensajeIn.Name = "txtMensajeIn"
        Me.txtMensajeIn.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMensajeIn.Size = New System.Drawing.Size(824, 82)
        Me.txtMensajeIn.TabIndex = 5
        Me.txtMensajeIn.Text = "Pegar texto de mensaje"
        '
        'lblTipoMensaje
        '
        Me.lblTipoMensaje.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTipoMensaje.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTipoMensaje.Location = New System.Drawing.Point(31, 603)
        Me.lblTipoMensaje.Name = "lblTipoMensaje"
        Me.lblTipoMensaje.Size = New System.Drawing.Size(445, 45)
        Me.lblTipoMensaje.TabIndex = 6
        Me.lblTipoMensaje.Text = "Tipo de mensaje:"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(874, 656)
        Me.Controls.Add(Me.lblTipoMensaje)
        Me.Controls.Add(Me.txtMensajeIn)
        Me.Controls.Add(Me.btnLimpiar)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnImportar)
        Me.MinimumSize = New System.Drawing.Size(400, 400)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Procesado general "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnImportar As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents txtLog As TextBox
    Friend WithEvents btnLimpiar As System.Windows.Forms.Button
    Friend WithEvents txtMensajeIn As System.Windows.Forms.TextBox
    Friend WithEvents lblTipoMensaje As System.Windows.Forms.Label
End Class
