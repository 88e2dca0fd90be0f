<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GraphicalMovieControl
 Inherits System.Windows.Forms.UserControl

   'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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

   'Windows フォーム デザイナで必要です。
   Private components As System.ComponentModel.IContainer

   'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
   'Windows フォーム デザイナを使用して変更できます。  
   'コード エディタを使って変更しないでください。
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
       Me.Display = New System.Windows.Forms.PictureBox()
       CType(Me.Display, System.ComponentModel.ISupportInitialize).BeginInit()
       Me.SuspendLayout()
       '
       'Disp
       '
       Me.Display.Dock = System.Windows.Forms.DockStyle.Fill
       Me.Display.Location = New System.Drawing.Point(0, 0)
       Me.Display.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
       Me.Display.Name = "Disp"
       Me.Display.Size = New System.Drawing.Size(175, 160)
       Me.Display.TabIndex = 0
       Me.Display.TabStop = False
       '
       'ucGraphicalMovie
       '
       Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
       Me.Controls.Add(Me.Display)
       Me.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
       Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
       Me.Name = "ucGraphicalMovie"
       Me.Size = New System.Drawing.Size(175, 160)
       CType(Me.Display, System.ComponentModel.ISupportInitialize).EndInit()
       Me.ResumeLayout(False)

   End Sub
   Friend WithEvents Display As System.Windows.Forms.PictureBox

End Class
