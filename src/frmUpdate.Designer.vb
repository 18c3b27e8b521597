<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Me.pbarEx2 = New System.Windows.Forms.ProgressBar
        Me.lstDown = New System.Windows.Forms.ListBox
        Me.pbarEx = New System.Windows.Forms.ProgressBar
        Me.lblUpdate = New System.Windows.Forms.Label
        Me.timLoad = New System.Windows.Forms.Timer(Me.components)
        Me.timDownGap = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'pbarEx2
        '
        Me.pbarEx2.BackColor = System.Drawing.SystemColors.Control
        Me.pbarEx2.Location = New System.Drawing.Point(246, 94)
        Me.pbarEx2.Name = "pbarEx2"
        Me.pbarEx2.Size = New System.Drawing.Size(382, 10)
        Me.pbarEx2.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarEx2.TabIndex = 52
        '
        'lstDown
        '
        Me.lstDown.FormattingEnabled = True
        Me.lstDown.ItemHeight = 12
        Me.lstDown.Location = New System.Drawing.Point(246, 112)
        Me.lstDown.Name = "lstDown"
        Me.lstDown.Size = New System.Drawing.Size(382, 40)
        Me.lstDown.TabIndex = 50
        '
        'pbarEx
        '
        Me.pbarEx.BackColor = System.Drawing.SystemColors.Control
        Me.pbarEx.Location = New System.Drawing.Point(246, 83)
        Me.pbarEx.Name = "pbarEx"
        Me.pbarEx.Size = New System.Drawing.Size(382, 10)
        Me.pbarEx.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbarEx.TabIndex = 49
        '
        'lblUpdate
        '
        Me.lblUpdate.BackColor = System.Drawing.Color.Transparent
        Me.lblUpdate.Location = New System.Drawing.Point(422, 170)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(206, 17)
        Me.lblUpdate.TabIndex = 53
        '
        'timLoad
        '
        Me.timLoad.Interval = 1000
        '
        'timDownGap
        '
        Me.timDownGap.Interval = 1000
        '
        'frmUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(652, 246)
        Me.Controls.Add(Me.lblUpdate)
        Me.Controls.Add(Me.pbarEx2)
        Me.Controls.Add(Me.lstDown)
        Me.Controls.Add(Me.pbarEx)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SOLBEFEN 업데이트"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbarEx2 As System.Windows.Forms.ProgressBar
    Friend WithEvents lstDown As System.Windows.Forms.ListBox
    Friend WithEvents pbarEx As System.Windows.Forms.ProgressBar
    Friend WithEvents lblUpdate As System.Windows.Forms.Label
    Friend WithEvents timLoad As System.Windows.Forms.Timer
    Friend WithEvents timDownGap As System.Windows.Forms.Timer

End Class
