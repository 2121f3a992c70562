<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits JK_Bibliotekax_3_5.Form_Pusta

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBox_Automatycznie_KompresujZdjecia = New System.Windows.Forms.CheckBox()
        Me.NumericUpDown_Postep_Kompresji = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.NumericUpDown_WielkoscwBajtach = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NumericUpDown_Postep_Kompresji, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDown_WielkoscwBajtach, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(132, 132)
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 165)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(319, 58)
        Me.Button_Zapisz.TabIndex = 84
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 12)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(319, 58)
        Me.Button_Wczytaj.TabIndex = 85
        Me.Button_Wczytaj.Text = "Wczytaj plik XML"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(12, 95)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(319, 20)
        Me.TextBox2.TabIndex = 91
        Me.TextBox2.Text = "XXXX_"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(9, 79)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(151, 13)
        Me.Label2.TabIndex = 90
        Me.Label2.Text = "Przedrostek kodu towarowego"
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Location = New System.Drawing.Point(12, 130)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(244, 17)
        Me.CheckBox1.TabIndex = 92
        Me.CheckBox1.Text = "Dodawanie zdjęć TYLKO do nowych towarów"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.CheckBox_Automatycznie_KompresujZdjecia)
        Me.GroupBox1.Controls.Add(Me.NumericUpDown_Postep_Kompresji)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.NumericUpDown_WielkoscwBajtach)
        Me.GroupBox1.Location = New System.Drawing.Point(367, 15)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(304, 208)
        Me.GroupBox1.TabIndex = 93
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Kompresja zdjęć"
        '
        'CheckBox_Automatycznie_KompresujZdjecia
        '
        Me.CheckBox_Automatycznie_KompresujZdjecia.AutoSize = True
        Me.CheckBox_Automatycznie_KompresujZdjecia.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox_Automatycznie_KompresujZdjecia.Checked = True
        Me.CheckBox_Automatycznie_KompresujZdjecia.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_Automatycznie_KompresujZdjecia.Location = New System.Drawing.Point(24, 19)
        Me.CheckBox_Automatycznie_KompresujZdjecia.Name = "CheckBox_Automatycznie_KompresujZdjecia"
        Me.CheckBox_Automatycznie_KompresujZdjecia.Size = New System.Drawing.Size(182, 17)
        Me.CheckBox_Automatycznie_KompresujZdjecia.TabIndex = 94
        Me.CheckBox_Automatycznie_KompresujZdjecia.Text = "Automatycznie kompresuj zdjęcia"
        Me.CheckBox_Automatycznie_KompresujZdjecia.UseVisualStyleBackColor = False
        '
        'NumericUpDown_Postep_Kompresji
        '
        Me.NumericUpDown_Postep_Kompresji.Location = New System.Drawing.Point(196, 170)
        Me.NumericUpDown_Postep_Kompresji.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown_Postep_Kompresji.Name = "NumericUpDown_Postep_Kompresji"
        Me.NumericUpDown_Postep_Kompresji.Size = New System.Drawing.Size(73, 20)
        Me.NumericUpDown_Postep_Kompresji.TabIndex = 96
        Me.NumericUpDown_Postep_Kompresji.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(21, 115)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(248, 52)
        Me.Label3.TabIndex = 95
        Me.Label3.Text = "Zmniejszaj skokowo o procent (mniejsza wartość to dokładniejsza kompresja ale dłu" & _
    "ższy czas wykonania) - możliwy zakres to od 1% do 100%"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(21, 53)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(271, 13)
        Me.Label1.TabIndex = 94
        Me.Label1.Text = "Kompresuj zdjęcia o rozmiarze większym niż (w Bajtach):"
        '
        'NumericUpDown_WielkoscwBajtach
        '
        Me.NumericUpDown_WielkoscwBajtach.Location = New System.Drawing.Point(196, 80)
        Me.NumericUpDown_WielkoscwBajtach.Maximum = New Decimal(New Integer() {9999999, 0, 0, 0})
        Me.NumericUpDown_WielkoscwBajtach.Name = "NumericUpDown_WielkoscwBajtach"
        Me.NumericUpDown_WielkoscwBajtach.Size = New System.Drawing.Size(73, 20)
        Me.NumericUpDown_WielkoscwBajtach.TabIndex = 0
        Me.NumericUpDown_WielkoscwBajtach.Value = New Decimal(New Integer() {190000, 0, 0, 0})
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(683, 269)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "JK_Opt_Importer5"
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.TextBox2, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.GroupBox1, 0)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NumericUpDown_Postep_Kompresji, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDown_WielkoscwBajtach, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Button_Zapisz As System.Windows.Forms.Button
    Public WithEvents Button_Wczytaj As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox_Automatycznie_KompresujZdjecia As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDown_Postep_Kompresji As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown_WielkoscwBajtach As System.Windows.Forms.NumericUpDown

End Class
