<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormTipodiStrada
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
        Me.ComboTipoStrada = New System.Windows.Forms.ComboBox()
        Me.lblVelRaggi = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TB_speed = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDistAsseCiglio = New System.Windows.Forms.TextBox()
        Me.btSelVel = New System.Windows.Forms.Button()
        Me.lblProfilo = New System.Windows.Forms.Label()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonAnnulla = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Tipo di strada"
        '
        'ComboTipoStrada
        '
        Me.ComboTipoStrada.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboTipoStrada.Location = New System.Drawing.Point(12, 25)
        Me.ComboTipoStrada.Name = "ComboTipoStrada"
        Me.ComboTipoStrada.Size = New System.Drawing.Size(418, 21)
        '
        'lblVelRaggi
        '
        Me.lblVelRaggi.AutoSize = True
        Me.lblVelRaggi.Location = New System.Drawing.Point(12, 52)
        Me.lblVelRaggi.Name = "lblVelRaggi"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 77)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "Velocità di progetto [km/h]"
        '
        'TB_speed
        '
        Me.TB_speed.Location = New System.Drawing.Point(12, 93)
        Me.TB_speed.Name = "TB_speed"
        Me.TB_speed.Size = New System.Drawing.Size(200, 20)
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(230, 77)
        Me.Label3.Name = "Label3"
        Me.Label3.Text = "Distanza asse-ciglio [m]"
        '
        'txtDistAsseCiglio
        '
        Me.txtDistAsseCiglio.Location = New System.Drawing.Point(230, 93)
        Me.txtDistAsseCiglio.Name = "txtDistAsseCiglio"
        Me.txtDistAsseCiglio.Size = New System.Drawing.Size(200, 20)
        Me.txtDistAsseCiglio.Text = "3.75"
        '
        'btSelVel
        '
        Me.btSelVel.Location = New System.Drawing.Point(12, 125)
        Me.btSelVel.Name = "btSelVel"
        Me.btSelVel.Size = New System.Drawing.Size(120, 25)
        Me.btSelVel.Text = "Profilo velocità ..."
        '
        'lblProfilo
        '
        Me.lblProfilo.AutoSize = True
        Me.lblProfilo.Location = New System.Drawing.Point(140, 131)
        Me.lblProfilo.Name = "lblProfilo"
        Me.lblProfilo.Text = "Velocità di progetto del tracciato"
        '
        'ButtonOK
        '
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOK.Location = New System.Drawing.Point(248, 165)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(88, 28)
        Me.ButtonOK.Text = "Verifica"
        '
        'ButtonAnnulla
        '
        Me.ButtonAnnulla.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonAnnulla.Location = New System.Drawing.Point(342, 165)
        Me.ButtonAnnulla.Name = "ButtonAnnulla"
        Me.ButtonAnnulla.Size = New System.Drawing.Size(88, 28)
        Me.ButtonAnnulla.Text = "Annulla"
        '
        'FormTipodiStrada
        '
        Me.AcceptButton = Me.ButtonOK
        Me.CancelButton = Me.ButtonAnnulla
        Me.ClientSize = New System.Drawing.Size(442, 205)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.ComboTipoStrada, Me.lblVelRaggi, Me.Label2, Me.TB_speed, Me.Label3, Me.txtDistAsseCiglio, Me.btSelVel, Me.lblProfilo, Me.ButtonOK, Me.ButtonAnnulla})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTipodiStrada"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Tipo di strada"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents Label1 As Label
    Public WithEvents ComboTipoStrada As ComboBox
    Private WithEvents lblVelRaggi As Label
    Private WithEvents Label2 As Label
    Public WithEvents TB_speed As TextBox
    Private WithEvents Label3 As Label
    Public WithEvents txtDistAsseCiglio As TextBox
    Private WithEvents btSelVel As Button
    Private WithEvents lblProfilo As Label
    Private WithEvents ButtonOK As Button
    Private WithEvents ButtonAnnulla As Button
End Class
