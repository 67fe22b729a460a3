<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class Form_Pusta
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SS_Gorny = New System.Windows.Forms.MenuStrip()
        TSMI_Opcje = New System.Windows.Forms.ToolStripMenuItem()
        TSMI_Ustawienia = New System.Windows.Forms.ToolStripMenuItem()
        TSMI_AutoStart = New System.Windows.Forms.ToolStripMenuItem()
        SS_Dolny = New System.Windows.Forms.StatusStrip()
        TSL_Status = New System.Windows.Forms.ToolStripStatusLabel()
        TS_ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        SS_Gorny.SuspendLayout()
        SS_Dolny.SuspendLayout()
        SuspendLayout()
        ' 
        ' SS_Gorny
        ' 
        SS_Gorny.Items.AddRange(New System.Windows.Forms.ToolStripItem() {TSMI_Opcje})
        SS_Gorny.Location = New System.Drawing.Point(0, 0)
        SS_Gorny.Name = "SS_Gorny"
        SS_Gorny.Size = New System.Drawing.Size(284, 24)
        SS_Gorny.Visible = False
        ' 
        ' TSMI_Opcje
        ' 
        TSMI_Opcje.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {TSMI_Ustawienia, TSMI_AutoStart})
        TSMI_Opcje.Name = "TSMI_Opcje"
        TSMI_Opcje.Text = "Opcje"
        ' 
        ' TSMI_Ustawienia
        ' 
        TSMI_Ustawienia.Name = "TSMI_Ustawienia"
        TSMI_Ustawienia.Text = "Ustawienia"
        ' 
        ' TSMI_AutoStart
        ' 
        TSMI_AutoStart.Name = "TSMI_AutoStart"
        TSMI_AutoStart.Text = "Uruchamiaj razem z systemem"
        TSMI_AutoStart.Visible = False
        ' 
        ' SS_Dolny
        ' 
        SS_Dolny.Items.AddRange(New System.Windows.Forms.ToolStripItem() {TSL_Status, TS_ProgressBar})
        SS_Dolny.Location = New System.Drawing.Point(0, 239)
        SS_Dolny.Name = "SS_Dolny"
        SS_Dolny.Size = New System.Drawing.Size(284, 22)
        SS_Dolny.Visible = False
        ' 
        ' TSL_Status
        ' 
        TSL_Status.Name = "TSL_Status"
        TSL_Status.Visible = False
        ' 
        ' TS_ProgressBar
        ' 
        TS_ProgressBar.Name = "TS_ProgressBar"
        TS_ProgressBar.Size = New System.Drawing.Size(100, 16)
        TS_ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        TS_ProgressBar.Visible = False
        ' 
        ' Form_Pusta
        ' 
        ClientSize = New System.Drawing.Size(284, 261)
        Controls.Add(SS_Dolny)
        Controls.Add(SS_Gorny)
        MainMenuStrip = SS_Gorny
        Name = "Form_Pusta"
        SS_Gorny.ResumeLayout(False)
        SS_Gorny.PerformLayout()
        SS_Dolny.ResumeLayout(False)
        SS_Dolny.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Public WithEvents SS_Gorny As System.Windows.Forms.MenuStrip
    Public WithEvents TSMI_Opcje As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents TSMI_Ustawienia As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents TSMI_AutoStart As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents SS_Dolny As System.Windows.Forms.StatusStrip
    Public WithEvents TSL_Status As System.Windows.Forms.ToolStripStatusLabel
    Public WithEvents TS_ProgressBar As System.Windows.Forms.ToolStripProgressBar
End Class
