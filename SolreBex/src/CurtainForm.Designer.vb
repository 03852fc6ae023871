<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class CurtainForm
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Public WithEvents backpicture As System.Windows.Forms.PictureBox
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
        Me.backpicture = New System.Windows.Forms.PictureBox
        CType(Me.backpicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'backpicture
        '
        Me.backpicture.BackColor = System.Drawing.Color.Black
        Me.backpicture.Cursor = System.Windows.Forms.Cursors.Default
        Me.backpicture.ForeColor = System.Drawing.SystemColors.WindowText
        Me.backpicture.Location = New System.Drawing.Point(126, 113)
        Me.backpicture.Name = "backpicture"
        Me.backpicture.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.backpicture.Size = New System.Drawing.Size(41, 41)
        Me.backpicture.TabIndex = 1
        Me.backpicture.TabStop = False
        Me.backpicture.Visible = False
        '
        'CurtainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(304, 172)
        Me.ControlBox = False
        Me.Controls.Add(Me.backpicture)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "CurtainForm"
        Me.ShowInTaskbar = False
        Me.Text = "Curtain"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.backpicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
