<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GraphicalMovieControl
    Inherits System.Windows.Forms.UserControl

    'ユーザー コントロールでコンポーネントの一覧をクリーンアップするために dispose がオーバーライドされます。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.DisplayBox = New System.Windows.Forms.PictureBox
		CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Disp
		'
		Me.DisplayBox.Dock = System.Windows.Forms.DockStyle.Fill
		Me.DisplayBox.Location = New System.Drawing.Point(0, 0)
		Me.DisplayBox.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
		Me.DisplayBox.Name = "Disp"
		Me.DisplayBox.Size = New System.Drawing.Size(175, 160)
		Me.DisplayBox.TabIndex = 0
		Me.DisplayBox.TabStop = False
		'
		'ucGraphicalMovie
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.Controls.Add(Me.DisplayBox)
		Me.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
		Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
		Me.Name = "ucGraphicalMovie"
		Me.Size = New System.Drawing.Size(175, 160)
		CType(Me.DisplayBox, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents DisplayBox As System.Windows.Forms.PictureBox

End Class
