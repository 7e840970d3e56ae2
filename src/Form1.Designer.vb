<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.ComboBox_Bazy_Wielofirmowosc = New System.Windows.Forms.ComboBox()
        Me.RadioButton_Dodaj = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Nieokreslony = New System.Windows.Forms.RadioButton()
        Me.CheckBox_GUS = New System.Windows.Forms.CheckBox()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSL_Status = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 12)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(420, 30)
        Me.Button_Wczytaj.TabIndex = 0
        Me.Button_Wczytaj.Text = "Wczytaj plik JPK_VAT"
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'ComboBox_Bazy_Wielofirmowosc
        '
        Me.ComboBox_Bazy_Wielofirmowosc.FormattingEnabled = True
        Me.ComboBox_Bazy_Wielofirmowosc.Location = New System.Drawing.Point(12, 52)
        Me.ComboBox_Bazy_Wielofirmowosc.Name = "ComboBox_Bazy_Wielofirmowosc"
        Me.ComboBox_Bazy_Wielofirmowosc.Size = New System.Drawing.Size(420, 21)
        Me.ComboBox_Bazy_Wielofirmowosc.TabIndex = 1
        '
        'RadioButton_Dodaj
        '
        Me.RadioButton_Dodaj.AutoSize = True
        Me.RadioButton_Dodaj.Checked = True
        Me.RadioButton_Dodaj.Location = New System.Drawing.Point(12, 84)
        Me.RadioButton_Dodaj.Name = "RadioButton_Dodaj"
        Me.RadioButton_Dodaj.TabIndex = 2
        Me.RadioButton_Dodaj.TabStop = True
        Me.RadioButton_Dodaj.Text = "Dodawaj nowych kontrahentów"
        Me.RadioButton_Dodaj.UseVisualStyleBackColor = True
        '
        'RadioButton_Nieokreslony
        '
        Me.RadioButton_Nieokreslony.AutoSize = True
        Me.RadioButton_Nieokreslony.Location = New System.Drawing.Point(12, 108)
        Me.RadioButton_Nieokreslony.Name = "RadioButton_Nieokreslony"
        Me.RadioButton_Nieokreslony.TabIndex = 3
        Me.RadioButton_Nieokreslony.Text = "Nowych kontrahentów zapisuj jako !NIEOKREŚLONY!"
        Me.RadioButton_Nieokreslony.UseVisualStyleBackColor = True
        '
        'CheckBox_GUS
        '
        Me.CheckBox_GUS.AutoSize = True
        Me.CheckBox_GUS.Location = New System.Drawing.Point(12, 136)
        Me.CheckBox_GUS.Name = "CheckBox_GUS"
        Me.CheckBox_GUS.TabIndex = 4
        Me.CheckBox_GUS.Text = "Aktualizuj dane kontrahentów z GUS"
        Me.CheckBox_GUS.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 166)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(420, 30)
        Me.Button_Zapisz.TabIndex = 5
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSL_Status})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 210)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(444, 22)
        Me.StatusStrip1.TabIndex = 6
        '
        'TSL_Status
        '
        Me.TSL_Status.Name = "TSL_Status"
        Me.TSL_Status.Size = New System.Drawing.Size(0, 17)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(444, 232)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.ComboBox_Bazy_Wielofirmowosc)
        Me.Controls.Add(Me.RadioButton_Dodaj)
        Me.Controls.Add(Me.RadioButton_Nieokreslony)
        Me.Controls.Add(Me.CheckBox_GUS)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Import VAT z pliku JPK_VAT"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button_Wczytaj As System.Windows.Forms.Button
    Friend WithEvents ComboBox_Bazy_Wielofirmowosc As System.Windows.Forms.ComboBox
    Friend WithEvents RadioButton_Dodaj As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton_Nieokreslony As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBox_GUS As System.Windows.Forms.CheckBox
    Public WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TSL_Status As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
