<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMostraRisultatiAnalisi
    Inherits System.Windows.Forms.UserControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        TreeView1 = New TreeView()
        RichTextBox1 = New RichTextBox()
        ButtonOpenReport = New Button()
        TextBoxNomeTracciato = New TextBox()
        Label1 = New Label()
        ButtonRefreshReport = New Button()
        ComboTratte = New ComboBox()
        Label2 = New Label()
        ButtonInsertTable = New Button()
        SuspendLayout()
        ' 
        ' TreeView1
        ' 
        TreeView1.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        TreeView1.BorderStyle = BorderStyle.FixedSingle
        TreeView1.HideSelection = False
        TreeView1.Location = New Point(-1, 105)
        TreeView1.Margin = New Padding(2)
        TreeView1.Name = "TreeView1"
        TreeView1.Size = New Size(397, 430)
        TreeView1.TabIndex = 1
        ' 
        ' RichTextBox1
        ' 
        RichTextBox1.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        RichTextBox1.BackColor = SystemColors.Window
        RichTextBox1.BorderStyle = BorderStyle.None
        RichTextBox1.Location = New Point(-1, 351)
        RichTextBox1.Margin = New Padding(1)
        RichTextBox1.Name = "RichTextBox1"
        RichTextBox1.ReadOnly = True
        RichTextBox1.Size = New Size(397, 193)
        RichTextBox1.TabIndex = 3
        RichTextBox1.Text = ""
        RichTextBox1.Visible = False
        ' 
        ' ButtonOpenReport
        ' 
        ButtonOpenReport.Location = New Point(302, 39)
        ButtonOpenReport.Margin = New Padding(2)
        ButtonOpenReport.Name = "ButtonOpenReport"
        ButtonOpenReport.Size = New Size(94, 29)
        ButtonOpenReport.TabIndex = 4
        ButtonOpenReport.Text = "Apre Report"
        ButtonOpenReport.UseVisualStyleBackColor = True
        ' 
        ' TextBoxNomeTracciato
        ' 
        TextBoxNomeTracciato.BackColor = SystemColors.Window
        TextBoxNomeTracciato.BorderStyle = BorderStyle.None
        TextBoxNomeTracciato.Font = New Font("Microsoft Sans Serif", 10F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        TextBoxNomeTracciato.Location = New Point(6, 21)
        TextBoxNomeTracciato.Margin = New Padding(2)
        TextBoxNomeTracciato.Name = "TextBoxNomeTracciato"
        TextBoxNomeTracciato.ReadOnly = True
        TextBoxNomeTracciato.Size = New Size(265, 16)
        TextBoxNomeTracciato.TabIndex = 5
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(3, 6)
        Label1.Margin = New Padding(2, 0, 2, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(52, 13)
        Label1.TabIndex = 6
        Label1.Text = "Tracciato"
        ' 
        ' ButtonRefreshReport
        ' 
        ButtonRefreshReport.Location = New Point(302, 6)
        ButtonRefreshReport.Margin = New Padding(2)
        ButtonRefreshReport.Name = "ButtonRefreshReport"
        ButtonRefreshReport.Size = New Size(94, 29)
        ButtonRefreshReport.TabIndex = 7
        ButtonRefreshReport.Text = "Aggiorna Report"
        ButtonRefreshReport.UseVisualStyleBackColor = True
        ' 
        ' ComboTratte
        ' 
        ComboTratte.DropDownStyle = ComboBoxStyle.DropDownList
        ComboTratte.Font = New Font("Microsoft Sans Serif", 8F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ComboTratte.FormattingEnabled = True
        ComboTratte.Location = New Point(6, 63)
        ComboTratte.Name = "ComboTratte"
        ComboTratte.Size = New Size(267, 21)
        ComboTratte.TabIndex = 8
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(3, 47)
        Label2.Margin = New Padding(2, 0, 2, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(35, 13)
        Label2.TabIndex = 9
        Label2.Text = "Tratta"
        ' 
        ' ButtonInsertTable
        ' 
        ButtonInsertTable.Location = New Point(302, 72)
        ButtonInsertTable.Margin = New Padding(2)
        ButtonInsertTable.Name = "ButtonInsertTable"
        ButtonInsertTable.Size = New Size(94, 29)
        ButtonInsertTable.TabIndex = 10
        ButtonInsertTable.Text = "Inserisce tabella"
        ButtonInsertTable.UseVisualStyleBackColor = True
        ' 
        ' FormMostraRisultatiAnalisi
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BorderStyle = BorderStyle.FixedSingle
        Controls.Add(ButtonInsertTable)
        Controls.Add(Label2)
        Controls.Add(ComboTratte)
        Controls.Add(ButtonRefreshReport)
        Controls.Add(Label1)
        Controls.Add(TextBoxNomeTracciato)
        Controls.Add(ButtonOpenReport)
        Controls.Add(RichTextBox1)
        Controls.Add(TreeView1)
        Margin = New Padding(2)
        Name = "FormMostraRisultatiAnalisi"
        Size = New Size(404, 545)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents ButtonOpenReport As Button
    Friend WithEvents TextBoxNomeTracciato As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents ButtonRefreshReport As Button
    Friend WithEvents ComboTratte As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ButtonInsertTable As Button
End Class
