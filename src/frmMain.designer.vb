<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla con l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmdC2V = New System.Windows.Forms.Button()
        Me.cmdV2C = New System.Windows.Forms.Button()
        Me.staMain = New System.Windows.Forms.StatusStrip()
        Me.txtStato = New System.Windows.Forms.ToolStripStatusLabel()
        Me.staMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdC2V
        '
        Me.cmdC2V.Image = CType(resources.GetObject("cmdC2V.Image"), System.Drawing.Image)
        Me.cmdC2V.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdC2V.Location = New System.Drawing.Point(12, 12)
        Me.cmdC2V.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdC2V.Name = "cmdC2V"
        Me.cmdC2V.Padding = New System.Windows.Forms.Padding(6)
        Me.cmdC2V.Size = New System.Drawing.Size(420, 60)
        Me.cmdC2V.TabIndex = 11
        Me.cmdC2V.Text = "Invia richiesta di aggiornamento licenza (.C2V)"
        Me.cmdC2V.UseVisualStyleBackColor = True
        '
        'cmdV2C
        '
        Me.cmdV2C.Image = CType(resources.GetObject("cmdV2C.Image"), System.Drawing.Image)
        Me.cmdV2C.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdV2C.Location = New System.Drawing.Point(12, 84)
        Me.cmdV2C.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmdV2C.Name = "cmdV2C"
        Me.cmdV2C.Padding = New System.Windows.Forms.Padding(6)
        Me.cmdV2C.Size = New System.Drawing.Size(420, 60)
        Me.cmdV2C.TabIndex = 12
        Me.cmdV2C.Text = "Elabora aggiornamento licenza ricevuto (.V2C)"
        Me.cmdV2C.UseVisualStyleBackColor = True
        '
        'staMain
        '
        Me.staMain.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.staMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.txtStato})
        Me.staMain.Location = New System.Drawing.Point(0, 192)
        Me.staMain.Name = "staMain"
        Me.staMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.staMain.Size = New System.Drawing.Size(444, 22)
        Me.staMain.SizingGrip = False
        Me.staMain.TabIndex = 13
        '
        'txtStato
        '
        Me.txtStato.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStato.Name = "txtStato"
        Me.txtStato.Size = New System.Drawing.Size(429, 17)
        Me.txtStato.Spring = True
        Me.txtStato.Text = "Stato"
        Me.txtStato.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(444, 214)
        Me.Controls.Add(Me.staMain)
        Me.Controls.Add(Me.cmdV2C)
        Me.Controls.Add(Me.cmdC2V)
        Me.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aggiornamento HASP"
        Me.staMain.ResumeLayout(False)
        Me.staMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdC2V As System.Windows.Forms.Button
    Friend WithEvents cmdV2C As System.Windows.Forms.Button
    Friend WithEvents staMain As System.Windows.Forms.StatusStrip
    Friend WithEvents txtStato As System.Windows.Forms.ToolStripStatusLabel
End Class
