<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<System.Runtime.Versioning.SupportedOSPlatform("windows")>
Partial Class FormAltimetria
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormAltimetria))
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPrgEnd = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPrgStart = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxNomeTracciato = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.label1 = New System.Windows.Forms.Label()
        Me.txtTipo = New System.Windows.Forms.TextBox()
        Me.pictureBoxProfilo = New System.Windows.Forms.PictureBox()
        Me.btProfAlt = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbTraffico = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbNE = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        CType(Me.pictureBoxProfilo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(285, 57)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(82, 13)
        Me.Label6.TabIndex = 25
        Me.Label6.Text = "Progressiva fine"
        '
        'txtPrgEnd
        '
        Me.txtPrgEnd.BackColor = System.Drawing.SystemColors.Window
        Me.txtPrgEnd.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPrgEnd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrgEnd.Location = New System.Drawing.Point(287, 77)
        Me.txtPrgEnd.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPrgEnd.Name = "txtPrgEnd"
        Me.txtPrgEnd.ReadOnly = True
        Me.txtPrgEnd.Size = New System.Drawing.Size(164, 14)
        Me.txtPrgEnd.TabIndex = 24
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(285, 10)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 13)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "Progressiva inizio"
        '
        'txtPrgStart
        '
        Me.txtPrgStart.BackColor = System.Drawing.SystemColors.Window
        Me.txtPrgStart.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPrgStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrgStart.Location = New System.Drawing.Point(287, 30)
        Me.txtPrgStart.Margin = New System.Windows.Forms.Padding(2)
        Me.txtPrgStart.Name = "txtPrgStart"
        Me.txtPrgStart.ReadOnly = True
        Me.txtPrgStart.Size = New System.Drawing.Size(164, 14)
        Me.txtPrgStart.TabIndex = 22
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 10)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(52, 13)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Tracciato"
        '
        'TextBoxNomeTracciato
        '
        Me.TextBoxNomeTracciato.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxNomeTracciato.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxNomeTracciato.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxNomeTracciato.Location = New System.Drawing.Point(11, 30)
        Me.TextBoxNomeTracciato.Margin = New System.Windows.Forms.Padding(2)
        Me.TextBoxNomeTracciato.Name = "TextBoxNomeTracciato"
        Me.TextBoxNomeTracciato.ReadOnly = True
        Me.TextBoxNomeTracciato.Size = New System.Drawing.Size(258, 14)
        Me.TextBoxNomeTracciato.TabIndex = 20
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(186, 208)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(116, 32)
        Me.Button1.TabIndex = 19
        Me.Button1.Text = "Verifica"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(8, 57)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(76, 13)
        Me.label1.TabIndex = 18
        Me.label1.Text = "Tipo Tracciato"
        '
        'txtTipo
        '
        Me.txtTipo.BackColor = System.Drawing.SystemColors.Window
        Me.txtTipo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTipo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTipo.Location = New System.Drawing.Point(12, 77)
        Me.txtTipo.Margin = New System.Windows.Forms.Padding(2)
        Me.txtTipo.Name = "txtTipo"
        Me.txtTipo.ReadOnly = True
        Me.txtTipo.Size = New System.Drawing.Size(258, 14)
        Me.txtTipo.TabIndex = 26
        '
        'pictureBoxProfilo
        '
        Me.pictureBoxProfilo.Image = My.Resources.Resources.OK
        Me.pictureBoxProfilo.Location = New System.Drawing.Point(218, 160)
        Me.pictureBoxProfilo.Margin = New System.Windows.Forms.Padding(2)
        Me.pictureBoxProfilo.Name = "pictureBoxProfilo"
        Me.pictureBoxProfilo.Size = New System.Drawing.Size(34, 21)
        Me.pictureBoxProfilo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pictureBoxProfilo.TabIndex = 56
        Me.pictureBoxProfilo.TabStop = False
        Me.pictureBoxProfilo.Visible = False
        '
        'btProfAlt
        '
        Me.btProfAlt.Location = New System.Drawing.Point(123, 160)
        Me.btProfAlt.Name = "btProfAlt"
        Me.btProfAlt.Size = New System.Drawing.Size(91, 23)
        Me.btProfAlt.TabIndex = 55
        Me.btProfAlt.Text = "Seleziona ..."
        Me.btProfAlt.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 165)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 13)
        Me.Label2.TabIndex = 54
        Me.Label2.Text = "Profilo altimetrico:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(284, 104)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(71, 13)
        Me.Label4.TabIndex = 58
        Me.Label4.Text = "Tipo Traffico*"
        '
        'cmbTraffico
        '
        Me.cmbTraffico.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTraffico.FormattingEnabled = True
        Me.cmbTraffico.Items.AddRange(New Object() {"Traffico Misto", "Traffico Viaggiatori"})
        Me.cmbTraffico.Location = New System.Drawing.Point(287, 123)
        Me.cmbTraffico.Name = "cmbTraffico"
        Me.cmbTraffico.Size = New System.Drawing.Size(164, 21)
        Me.cmbTraffico.TabIndex = 57
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(11, 104)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(91, 13)
        Me.Label10.TabIndex = 60
        Me.Label10.Text = "Nuovo\Esistente*"
        '
        'cmbNE
        '
        Me.cmbNE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNE.FormattingEnabled = True
        Me.cmbNE.Items.AddRange(New Object() {"Tracciato esistente", "Tracciato nuovo"})
        Me.cmbNE.Location = New System.Drawing.Point(11, 123)
        Me.cmbNE.Name = "cmbNE"
        Me.cmbNE.Size = New System.Drawing.Size(258, 21)
        Me.cmbNE.TabIndex = 59
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 229)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(93, 13)
        Me.Label7.TabIndex = 61
        Me.Label7.Text = "* campi obbligatori"
        '
        'FormAltimetria
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 251)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.cmbNE)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbTraffico)
        Me.Controls.Add(Me.pictureBoxProfilo)
        Me.Controls.Add(Me.btProfAlt)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtTipo)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtPrgEnd)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtPrgStart)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBoxNomeTracciato)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormAltimetria"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Altimetria"
        CType(Me.pictureBoxProfilo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label6 As Label
    Friend WithEvents txtPrgEnd As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtPrgStart As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TextBoxNomeTracciato As TextBox
    Friend WithEvents Button1 As Button
    Private WithEvents label1 As Label
    Friend WithEvents txtTipo As TextBox
    Private WithEvents pictureBoxProfilo As PictureBox
    Private WithEvents btProfAlt As Button
    Private WithEvents Label2 As Label
    Private WithEvents Label4 As Label
    Public WithEvents cmbTraffico As ComboBox
    Private WithEvents Label10 As Label
    Public WithEvents cmbNE As ComboBox
    Private WithEvents Label7 As Label
End Class
