<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormTratte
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBoxNomeTracciato = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtPrgStart = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbTipo = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPrgEnd = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbNE = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtVmin = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtVmax = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtImax = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtEmax = New System.Windows.Forms.TextBox()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Tracciato"
        '
        'TextBoxNomeTracciato
        '
        Me.TextBoxNomeTracciato.Location = New System.Drawing.Point(12, 25)
        Me.TextBoxNomeTracciato.Name = "TextBoxNomeTracciato"
        Me.TextBoxNomeTracciato.ReadOnly = True
        Me.TextBoxNomeTracciato.Size = New System.Drawing.Size(200, 20)
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(260, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Progressiva inizio"
        '
        'txtPrgStart
        '
        Me.txtPrgStart.Location = New System.Drawing.Point(260, 25)
        Me.txtPrgStart.Name = "txtPrgStart"
        Me.txtPrgStart.ReadOnly = True
        Me.txtPrgStart.Size = New System.Drawing.Size(200, 20)
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Tipo circolazione"
        '
        'cmbTipo
        '
        Me.cmbTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipo.Items.AddRange(New Object() {"Circolazione omotachica", "Circolazione Eterotachica"})
        Me.cmbTipo.Location = New System.Drawing.Point(12, 67)
        Me.cmbTipo.Name = "cmbTipo"
        Me.cmbTipo.Size = New System.Drawing.Size(200, 21)
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(260, 51)
        Me.Label4.Name = "Label4"
        Me.Label4.Text = "Progressiva fine"
        '
        'txtPrgEnd
        '
        Me.txtPrgEnd.Location = New System.Drawing.Point(260, 67)
        Me.txtPrgEnd.Name = "txtPrgEnd"
        Me.txtPrgEnd.ReadOnly = True
        Me.txtPrgEnd.Size = New System.Drawing.Size(200, 20)
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 93)
        Me.Label5.Name = "Label5"
        Me.Label5.Text = "Nuovo\Esistente"
        '
        'cmbNE
        '
        Me.cmbNE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNE.Items.AddRange(New Object() {"Tracciato esistente", "Tracciato nuovo"})
        Me.cmbNE.Location = New System.Drawing.Point(12, 109)
        Me.cmbNE.Name = "cmbNE"
        Me.cmbNE.Size = New System.Drawing.Size(200, 21)
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 135)
        Me.Label6.Name = "Label6"
        Me.Label6.Text = "Velocità minima [km/h]"
        '
        'txtVmin
        '
        Me.txtVmin.Location = New System.Drawing.Point(12, 151)
        Me.txtVmin.Name = "txtVmin"
        Me.txtVmin.Size = New System.Drawing.Size(200, 20)
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(260, 135)
        Me.Label7.Name = "Label7"
        Me.Label7.Text = "Velocità massima [km/h]"
        '
        'txtVmax
        '
        Me.txtVmax.Location = New System.Drawing.Point(260, 151)
        Me.txtVmax.Name = "txtVmax"
        Me.txtVmax.Size = New System.Drawing.Size(200, 20)
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 177)
        Me.Label8.Name = "Label8"
        Me.Label8.Text = "Insufficienza sopraelevazione max [mm]"
        '
        'txtImax
        '
        Me.txtImax.Location = New System.Drawing.Point(12, 193)
        Me.txtImax.Name = "txtImax"
        Me.txtImax.Size = New System.Drawing.Size(200, 20)
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(260, 177)
        Me.Label9.Name = "Label9"
        Me.Label9.Text = "Eccesso sopraelevazione max [mm]"
        '
        'txtEmax
        '
        Me.txtEmax.Location = New System.Drawing.Point(260, 193)
        Me.txtEmax.Name = "txtEmax"
        Me.txtEmax.Size = New System.Drawing.Size(200, 20)
        '
        'ButtonOK
        '
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOK.Location = New System.Drawing.Point(278, 227)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(88, 28)
        Me.ButtonOK.Text = "Salva"
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonAnnulla.Location = New System.Drawing.Point(372, 227)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(88, 28)
        Me.ButtonAnnulla.Text = "Annulla"
        '
        'FormTratte
        '
        Me.AcceptButton = Me.ButtonOK
        Me.CancelButton = Me.ButtonAnnulla
        Me.ClientSize = New System.Drawing.Size(472, 267)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.TextBoxNomeTracciato, Me.Label2, Me.txtPrgStart, Me.Label3, Me.cmbTipo, Me.Label4, Me.txtPrgEnd, Me.Label5, Me.cmbNE, Me.Label6, Me.txtVmin, Me.Label7, Me.txtVmax, Me.Label8, Me.txtImax, Me.Label9, Me.txtEmax, Me.ButtonOK, Me.ButtonAnnulla})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTratte"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Definizione velocità"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents Label1 As Label
    Public WithEvents TextBoxNomeTracciato As TextBox
    Private WithEvents Label2 As Label
    Public WithEvents txtPrgStart As TextBox
    Private WithEvents Label3 As Label
    Public WithEvents cmbTipo As ComboBox
    Private WithEvents Label4 As Label
    Public WithEvents txtPrgEnd As TextBox
    Private WithEvents Label5 As Label
    Public WithEvents cmbNE As ComboBox
    Private WithEvents Label6 As Label
    Public WithEvents txtVmin As TextBox
    Private WithEvents Label7 As Label
    Public WithEvents txtVmax As TextBox
    Private WithEvents Label8 As Label
    Public WithEvents txtImax As TextBox
    Private WithEvents Label9 As Label
    Public WithEvents txtEmax As TextBox
    Private WithEvents ButtonOK As Button
    Private WithEvents ButtonAnnulla As Button
End Class
