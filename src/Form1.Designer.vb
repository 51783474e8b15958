<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TimeCount = New System.Windows.Forms.Label()
        Me.THsistem1 = New System.Windows.Forms.Label()
        Me.THsistem2 = New System.Windows.Forms.Label()
        Me.THsistem3 = New System.Windows.Forms.Label()
        Me.THsistem4 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.RR = New System.Windows.Forms.Label()
        Me.BB = New System.Windows.Forms.Label()
        Me.FNaken = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.TextBox9 = New System.Windows.Forms.TextBox()
        Me.TextBox10 = New System.Windows.Forms.TextBox()
        Me.TextBox11 = New System.Windows.Forms.TextBox()
        Me.TextBox12 = New System.Windows.Forms.TextBox()
        Me.TextBox14 = New System.Windows.Forms.TextBox()
        Me.TextBox15 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        Me.TimeCount.AutoSize = True
        Me.TimeCount.Location = New System.Drawing.Point(12, 12)
        Me.TimeCount.Name = "TimeCount"
        Me.THsistem1.AutoSize = True
        Me.THsistem1.Location = New System.Drawing.Point(122, 12)
        Me.THsistem1.Name = "THsistem1"
        Me.THsistem2.AutoSize = True
        Me.THsistem2.Location = New System.Drawing.Point(232, 12)
        Me.THsistem2.Name = "THsistem2"
        Me.THsistem3.AutoSize = True
        Me.THsistem3.Location = New System.Drawing.Point(342, 12)
        Me.THsistem3.Name = "THsistem3"
        Me.THsistem4.AutoSize = True
        Me.THsistem4.Location = New System.Drawing.Point(12, 36)
        Me.THsistem4.Name = "THsistem4"
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(122, 36)
        Me.Label14.Name = "Label14"
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(232, 36)
        Me.Label15.Name = "Label15"
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(342, 36)
        Me.Label16.Name = "Label16"
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(12, 60)
        Me.Label17.Name = "Label17"
        Me.RR.AutoSize = True
        Me.RR.Location = New System.Drawing.Point(122, 60)
        Me.RR.Name = "RR"
        Me.BB.AutoSize = True
        Me.BB.Location = New System.Drawing.Point(232, 60)
        Me.BB.Name = "BB"
        Me.FNaken.AutoSize = True
        Me.FNaken.Location = New System.Drawing.Point(342, 60)
        Me.FNaken.Name = "FNaken"
        Me.TextBox1.Location = New System.Drawing.Point(12, 90)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Multiline = True
        Me.TextBox1.Size = New System.Drawing.Size(100, 20)
        Me.TextBox2.Location = New System.Drawing.Point(122, 90)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(100, 20)
        Me.TextBox3.Location = New System.Drawing.Point(232, 90)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(100, 20)
        Me.TextBox4.Location = New System.Drawing.Point(342, 90)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(100, 20)
        Me.TextBox5.Location = New System.Drawing.Point(12, 116)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(100, 20)
        Me.TextBox6.Location = New System.Drawing.Point(122, 116)
        Me.TextBox6.Name = "TextBox6"
        Me.TextBox6.Size = New System.Drawing.Size(100, 20)
        Me.TextBox7.Location = New System.Drawing.Point(232, 116)
        Me.TextBox7.Name = "TextBox7"
        Me.TextBox7.Size = New System.Drawing.Size(100, 20)
        Me.TextBox8.Location = New System.Drawing.Point(342, 116)
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New System.Drawing.Size(100, 20)
        Me.TextBox9.Location = New System.Drawing.Point(12, 142)
        Me.TextBox9.Name = "TextBox9"
        Me.TextBox9.Multiline = True
        Me.TextBox9.Size = New System.Drawing.Size(100, 20)
        Me.TextBox10.Location = New System.Drawing.Point(122, 142)
        Me.TextBox10.Name = "TextBox10"
        Me.TextBox10.Size = New System.Drawing.Size(100, 20)
        Me.TextBox11.Location = New System.Drawing.Point(232, 142)
        Me.TextBox11.Name = "TextBox11"
        Me.TextBox11.Size = New System.Drawing.Size(100, 20)
        Me.TextBox12.Location = New System.Drawing.Point(342, 142)
        Me.TextBox12.Name = "TextBox12"
        Me.TextBox12.Size = New System.Drawing.Size(100, 20)
        Me.TextBox14.Location = New System.Drawing.Point(12, 168)
        Me.TextBox14.Name = "TextBox14"
        Me.TextBox14.Size = New System.Drawing.Size(100, 20)
        Me.TextBox15.Location = New System.Drawing.Point(122, 168)
        Me.TextBox15.Name = "TextBox15"
        Me.TextBox15.Multiline = True
        Me.TextBox15.Size = New System.Drawing.Size(100, 20)
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(460, 12)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Text = "テスト"
        Me.ComboBox1.Location = New System.Drawing.Point(460, 36)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(150, 20)
        Me.Button1.Location = New System.Drawing.Point(6, 18)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.Text = "Button1"
        Me.GroupBox1.Controls.Add(Me.Button1)
        Me.Button2.Location = New System.Drawing.Point(86, 18)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.Text = "Button2"
        Me.GroupBox1.Controls.Add(Me.Button2)
        Me.Button4.Location = New System.Drawing.Point(166, 18)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 23)
        Me.Button4.Text = "Button4"
        Me.GroupBox1.Controls.Add(Me.Button4)
        Me.Button5.Location = New System.Drawing.Point(246, 18)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(75, 23)
        Me.Button5.Text = "Button5"
        Me.GroupBox1.Controls.Add(Me.Button5)
        Me.Button9.Location = New System.Drawing.Point(6, 46)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(75, 23)
        Me.Button9.Text = "Button9"
        Me.GroupBox1.Controls.Add(Me.Button9)
        Me.Button10.Location = New System.Drawing.Point(86, 46)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(75, 23)
        Me.Button10.Text = "Button10"
        Me.GroupBox1.Controls.Add(Me.Button10)
        Me.Button11.Location = New System.Drawing.Point(166, 46)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(75, 23)
        Me.Button11.Text = "Button11"
        Me.GroupBox1.Controls.Add(Me.Button11)
        Me.Button12.Location = New System.Drawing.Point(246, 46)
        Me.Button12.Name = "Button12"
        Me.Button12.Size = New System.Drawing.Size(75, 23)
        Me.Button12.Text = "Button12"
        Me.GroupBox1.Controls.Add(Me.Button12)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 200)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(330, 80)
        Me.TabControl1.Location = New System.Drawing.Point(12, 290)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(600, 300)
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        Me.Timer2.Interval = 1000
        Me.ClientSize = New System.Drawing.Size(624, 602)
        Me.Controls.Add(Me.TimeCount)
        Me.Controls.Add(Me.THsistem1)
        Me.Controls.Add(Me.THsistem2)
        Me.Controls.Add(Me.THsistem3)
        Me.Controls.Add(Me.THsistem4)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.RR)
        Me.Controls.Add(Me.BB)
        Me.Controls.Add(Me.FNaken)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox3)
        Me.Controls.Add(Me.TextBox4)
        Me.Controls.Add(Me.TextBox5)
        Me.Controls.Add(Me.TextBox6)
        Me.Controls.Add(Me.TextBox7)
        Me.Controls.Add(Me.TextBox8)
        Me.Controls.Add(Me.TextBox9)
        Me.Controls.Add(Me.TextBox10)
        Me.Controls.Add(Me.TextBox11)
        Me.Controls.Add(Me.TextBox12)
        Me.Controls.Add(Me.TextBox14)
        Me.Controls.Add(Me.TextBox15)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "Form1"
        Me.Text = "AutoVote2"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox15 As System.Windows.Forms.TextBox
    Friend WithEvents FNaken As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents WebBrowserCtrl As WebBrowserController
    Friend WithEvents WebBrowserCtrl2 As WebBrowserController

End Class
