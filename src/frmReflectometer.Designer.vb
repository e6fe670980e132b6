<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmReflectometer
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then CleanUp()
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReflectometer))
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.cmdWriteUpdate = New System.Windows.Forms.Button()
        Me.cmdOpenUpdate = New System.Windows.Forms.Button()
        Me.cmdSuchen = New System.Windows.Forms.Button()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar()
        Me.lblCOM = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New System.Drawing.Point(17, 28)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(207, 16)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "Looking for Reflectometer device..."
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(17, 110)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(150, 16)
        Me.lblFile.TabIndex = 2
        Me.lblFile.Text = "C:\update\relax_mn2.prg"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ProgressBar1)
        Me.GroupBox1.Controls.Add(Me.cmdWriteUpdate)
        Me.GroupBox1.Controls.Add(Me.cmdOpenUpdate)
        Me.GroupBox1.Controls.Add(Me.lblInfo)
        Me.GroupBox1.Controls.Add(Me.lblFile)
        Me.GroupBox1.Controls.Add(Me.cmdSuchen)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 62)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(430, 168)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(6, 144)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(418, 14)
        Me.ProgressBar1.TabIndex = 5
        '
        'cmdWriteUpdate
        '
        Me.cmdWriteUpdate.Image = My.Resources.Resources.ok
        Me.cmdWriteUpdate.Location = New System.Drawing.Point(286, 58)
        Me.cmdWriteUpdate.Name = "cmdWriteUpdate"
        Me.cmdWriteUpdate.Size = New System.Drawing.Size(42, 42)
        Me.cmdWriteUpdate.TabIndex = 3
        Me.cmdWriteUpdate.UseVisualStyleBackColor = True
        '
        'cmdOpenUpdate
        '
        Me.cmdOpenUpdate.Image = My.Resources.Resources.oeffnen
        Me.cmdOpenUpdate.Location = New System.Drawing.Point(180, 58)
        Me.cmdOpenUpdate.Name = "cmdOpenUpdate"
        Me.cmdOpenUpdate.Size = New System.Drawing.Size(42, 42)
        Me.cmdOpenUpdate.TabIndex = 1
        Me.cmdOpenUpdate.UseVisualStyleBackColor = True
        Me.cmdOpenUpdate.Visible = False
        '
        'cmdSuchen
        '
        Me.cmdSuchen.Image = My.Resources.Resources.fernglas
        Me.cmdSuchen.Location = New System.Drawing.Point(74, 58)
        Me.cmdSuchen.Name = "cmdSuchen"
        Me.cmdSuchen.Size = New System.Drawing.Size(42, 42)
        Me.cmdSuchen.TabIndex = 4
        Me.cmdSuchen.UseVisualStyleBackColor = True
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Location = New System.Drawing.Point(12, 258)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(61, 16)
        Me.lblVersion.TabIndex = 6
        Me.lblVersion.Text = "V 2.0.0.0"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.mn2
        Me.PictureBox1.Location = New System.Drawing.Point(15, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(430, 44)
        Me.PictureBox1.TabIndex = 5
        Me.PictureBox1.TabStop = False
        '
        'ProgressBar2
        '
        Me.ProgressBar2.Location = New System.Drawing.Point(175, 236)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(264, 16)
        Me.ProgressBar2.TabIndex = 7
        '
        'lblCOM
        '
        Me.lblCOM.AutoSize = True
        Me.lblCOM.Location = New System.Drawing.Point(12, 236)
        Me.lblCOM.Name = "lblCOM"
        Me.lblCOM.Size = New System.Drawing.Size(90, 16)
        Me.lblCOM.TabIndex = 8
        Me.lblCOM.Text = "Testing COM1"
        '
        'frmReflectometer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(454, 281)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblCOM)
        Me.Controls.Add(Me.ProgressBar2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmReflectometer"
        Me.Text = "MN RALMELIO®/Quantofix® Relax - Update Software"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents cmdOpenUpdate As System.Windows.Forms.Button
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents cmdWriteUpdate As System.Windows.Forms.Button
    Friend WithEvents cmdSuchen As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblCOM As System.Windows.Forms.Label

End Class
