<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Label_kolejne = New System.Windows.Forms.Label()
        Label4 = New System.Windows.Forms.Label()
        NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        CheckBox_Automat = New System.Windows.Forms.CheckBox()
        GroupBox1 = New System.Windows.Forms.GroupBox()
        Button_Eksportuj = New System.Windows.Forms.Button()
        Timer1 = New System.Windows.Forms.Timer(components)
        NotifyIcon1 = New System.Windows.Forms.NotifyIcon(components)
        Button_Generuj_Grupy = New System.Windows.Forms.Button()
        CType(NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        GroupBox1.SuspendLayout()
        SuspendLayout()
        ' 
        ' _Form_Opcje
        ' 
        _Form_Opcje.Location = New System.Drawing.Point(44, 58)
        ' 
        ' Label_kolejne
        ' 
        Label_kolejne.AutoSize = True
        Label_kolejne.Location = New System.Drawing.Point(8, 51)
        Label_kolejne.Name = "Label_kolejne"
        Label_kolejne.Size = New System.Drawing.Size(92, 13)
        Label_kolejne.TabIndex = 30
        Label_kolejne.Text = "kojejny eksport za"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(8, 21)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(91, 13)
        Label4.TabIndex = 29
        Label4.Text = "Eksportuj co [min]"
        ' 
        ' NumericUpDown1
        ' 
        NumericUpDown1.Location = New System.Drawing.Point(105, 19)
        NumericUpDown1.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        NumericUpDown1.Name = "NumericUpDown1"
        NumericUpDown1.Size = New System.Drawing.Size(68, 20)
        NumericUpDown1.TabIndex = 28
        NumericUpDown1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        NumericUpDown1.Value = New Decimal(New Integer() {60, 0, 0, 0})
        ' 
        ' CheckBox_Automat
        ' 
        CheckBox_Automat.AutoSize = True
        CheckBox_Automat.BackColor = System.Drawing.Color.Transparent
        CheckBox_Automat.Checked = True
        CheckBox_Automat.CheckState = System.Windows.Forms.CheckState.Checked
        CheckBox_Automat.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        CheckBox_Automat.Location = New System.Drawing.Point(19, 32)
        CheckBox_Automat.Name = "CheckBox_Automat"
        CheckBox_Automat.Size = New System.Drawing.Size(138, 17)
        CheckBox_Automat.TabIndex = 31
        CheckBox_Automat.Text = "Eksportuj automatycznie"
        CheckBox_Automat.UseVisualStyleBackColor = False
        ' 
        ' GroupBox1
        ' 
        GroupBox1.BackColor = System.Drawing.Color.Transparent
        GroupBox1.Controls.Add(Label_kolejne)
        GroupBox1.Controls.Add(Label4)
        GroupBox1.Controls.Add(NumericUpDown1)
        GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        GroupBox1.Location = New System.Drawing.Point(12, 34)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New System.Drawing.Size(181, 80)
        GroupBox1.TabIndex = 32
        GroupBox1.TabStop = False
        ' 
        ' Button_Eksportuj
        ' 
        Button_Eksportuj.BackgroundImage = CType(resources.GetObject("Button_Eksportuj.BackgroundImage"), System.Drawing.Image)
        Button_Eksportuj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Button_Eksportuj.Image = CType(resources.GetObject("Button_Eksportuj.Image"), System.Drawing.Image)
        Button_Eksportuj.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Button_Eksportuj.Location = New System.Drawing.Point(208, 34)
        Button_Eksportuj.Name = "Button_Eksportuj"
        Button_Eksportuj.Size = New System.Drawing.Size(197, 80)
        Button_Eksportuj.TabIndex = 33
        Button_Eksportuj.Text = "Eksportuj teraz"
        Button_Eksportuj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Button_Eksportuj.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Button_Eksportuj.UseVisualStyleBackColor = True
        ' 
        ' Timer1
        ' 
        Timer1.Interval = 60000
        ' 
        ' NotifyIcon1
        ' 
        NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        NotifyIcon1.Text = "Eksport plików na FTP"
        NotifyIcon1.Visible = True
        ' 
        ' Button_Generuj_Grupy
        ' 
        Button_Generuj_Grupy.BackgroundImage = CType(resources.GetObject("Button_Generuj_Grupy.BackgroundImage"), System.Drawing.Image)
        Button_Generuj_Grupy.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Button_Generuj_Grupy.Image = CType(resources.GetObject("Button_Generuj_Grupy.Image"), System.Drawing.Image)
        Button_Generuj_Grupy.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Button_Generuj_Grupy.Location = New System.Drawing.Point(411, 34)
        Button_Generuj_Grupy.Name = "Button_Generuj_Grupy"
        Button_Generuj_Grupy.Size = New System.Drawing.Size(119, 80)
        Button_Generuj_Grupy.TabIndex = 34
        Button_Generuj_Grupy.Text = "Genruj plik grup towarowych"
        Button_Generuj_Grupy.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Button_Generuj_Grupy.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Button_Generuj_Grupy.UseVisualStyleBackColor = True
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(542, 161)
        Controls.Add(Button_Generuj_Grupy)
        Controls.Add(CheckBox_Automat)
        Controls.Add(Button_Eksportuj)
        Controls.Add(GroupBox1)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MaximizeBox = False
        Name = "Form1"
        Text = "Eksport file 2 FTP"
        Controls.SetChildIndex(GroupBox1, 0)
        Controls.SetChildIndex(Button_Eksportuj, 0)
        Controls.SetChildIndex(CheckBox_Automat, 0)
        Controls.SetChildIndex(Button_Generuj_Grupy, 0)
        CType(NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()

    End Sub

    Friend WithEvents Label_kolejne As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBox_Automat As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button_Eksportuj As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Button_Generuj_Grupy As System.Windows.Forms.Button

End Class
