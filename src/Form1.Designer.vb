<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.quit = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelWatch = New System.Windows.Forms.Label()
        Me.LabelProgram = New System.Windows.Forms.Label()
        Me.LabelTrend3 = New System.Windows.Forms.Label()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.LabelTrend4 = New System.Windows.Forms.Label()
        Me.WebView21 = New Microsoft.Web.WebView2.WinForms.WebView2()
        Me.ButtonTest = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBoxScript = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.WebView21, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(1509, 32)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(374, 714)
        Me.TextBox1.TabIndex = 0
        '
        'Timer1
        '
        Me.Timer1.Interval = 200
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.quit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(113, 26)
        '
        'quit
        '
        Me.quit.Name = "quit"
        Me.quit.Size = New System.Drawing.Size(112, 22)
        Me.quit.Text = "閉じる"
        '
        'LabelWatch
        '
        Me.LabelWatch.AutoSize = True
        Me.LabelWatch.Location = New System.Drawing.Point(77, 693)
        Me.LabelWatch.Name = "LabelWatch"
        Me.LabelWatch.Size = New System.Drawing.Size(13, 12)
        Me.LabelWatch.TabIndex = 2
        Me.LabelWatch.Text = "　"
        '
        'LabelProgram
        '
        Me.LabelProgram.AutoSize = True
        Me.LabelProgram.Location = New System.Drawing.Point(91, 693)
        Me.LabelProgram.Name = "LabelProgram"
        Me.LabelProgram.Size = New System.Drawing.Size(13, 12)
        Me.LabelProgram.TabIndex = 7
        Me.LabelProgram.Text = "　"
        '
        'LabelTrend3
        '
        Me.LabelTrend3.AutoSize = True
        Me.LabelTrend3.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelTrend3.Location = New System.Drawing.Point(762, 661)
        Me.LabelTrend3.Name = "LabelTrend3"
        Me.LabelTrend3.Size = New System.Drawing.Size(23, 19)
        Me.LabelTrend3.TabIndex = 27
        Me.LabelTrend3.Text = "　"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(1811, 725)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(46, 21)
        Me.Button5.TabIndex = 40
        Me.Button5.Text = "copy"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label8.Location = New System.Drawing.Point(1, 667)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(48, 12)
        Me.Label8.TabIndex = 48
        Me.Label8.Text = "NicoJK"
        '
        'LabelTrend4
        '
        Me.LabelTrend4.AutoSize = True
        Me.LabelTrend4.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelTrend4.Location = New System.Drawing.Point(51, 663)
        Me.LabelTrend4.Name = "LabelTrend4"
        Me.LabelTrend4.Size = New System.Drawing.Size(23, 19)
        Me.LabelTrend4.TabIndex = 47
        Me.LabelTrend4.Text = "　"
        '
        'WebView21
        '
        Me.WebView21.AllowExternalDrop = True
        Me.WebView21.CreationProperties = Nothing
        Me.WebView21.DefaultBackgroundColor = System.Drawing.Color.White
        Me.WebView21.Location = New System.Drawing.Point(0, 0)
        Me.WebView21.Name = "WebView21"
        Me.WebView21.Size = New System.Drawing.Size(1083, 656)
        Me.WebView21.TabIndex = 58
        Me.WebView21.ZoomFactor = 1R
        '
        'ButtonTest
        '
        Me.ButtonTest.Location = New System.Drawing.Point(55, 662)
        Me.ButtonTest.Name = "ButtonTest"
        Me.ButtonTest.Size = New System.Drawing.Size(75, 23)
        Me.ButtonTest.TabIndex = 64
        Me.ButtonTest.Text = "接続テスト"
        Me.ButtonTest.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(1088, 32)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox2.Size = New System.Drawing.Size(409, 714)
        Me.TextBox2.TabIndex = 67
        '
        'TextBoxScript
        '
        Me.TextBoxScript.Location = New System.Drawing.Point(207, 662)
        Me.TextBoxScript.Multiline = True
        Me.TextBoxScript.Name = "TextBoxScript"
        Me.TextBoxScript.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxScript.Size = New System.Drawing.Size(641, 79)
        Me.TextBoxScript.TabIndex = 69
        Me.TextBoxScript.Text = "var cs1 = document.getElementsByName('comment');" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "cs1[0].value = 'テスト';" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "var cs2 = d" &
    "ocument.getElementsByClassName('___submit-button___cg2b2');" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "cs2[0].click();" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "alert('OK');"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(854, 664)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(85, 23)
        Me.Button1.TabIndex = 70
        Me.Button1.Text = "Script Test"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1884, 747)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TextBoxScript)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.ButtonTest)
        Me.Controls.Add(Me.WebView21)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.LabelTrend4)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.LabelTrend3)
        Me.Controls.Add(Me.LabelProgram)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.LabelWatch)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(1900, 786)
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "NicoServTemp"
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.WebView21, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Timer1 As Timer
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents quit As ToolStripMenuItem
    Friend WithEvents LabelWatch As Label
    Friend WithEvents LabelProgram As Label
    Friend WithEvents LabelTrend3 As Label
    Friend WithEvents Button5 As Button
    Friend WithEvents Label8 As Label
    Friend WithEvents LabelTrend4 As Label
    Friend WithEvents WebView21 As Microsoft.Web.WebView2.WinForms.WebView2
    Friend WithEvents ButtonTest As Button
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents TextBoxScript As TextBox
    Friend WithEvents Button1 As Button
End Class
