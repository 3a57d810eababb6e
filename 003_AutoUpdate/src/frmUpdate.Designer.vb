<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PanMessage = New System.Windows.Forms.Panel()
        Me.lnkUpdateLocal = New System.Windows.Forms.LinkLabel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.PanUpdate = New System.Windows.Forms.Panel()
        Me.pbStatus = New System.Windows.Forms.PictureBox()
        Me.lblupdate = New System.Windows.Forms.Label()
        Me.BWLocal = New System.ComponentModel.BackgroundWorker()
        Me.BWWeb = New System.ComponentModel.BackgroundWorker()
        Me.BWCheckUpdate = New System.ComponentModel.BackgroundWorker()
        Me.PanMessage.SuspendLayout()
        Me.PanUpdate.SuspendLayout()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanMessage
        '
        Me.PanMessage.Controls.Add(Me.lnkUpdateLocal)
        Me.PanMessage.Controls.Add(Me.btnCancel)
        Me.PanMessage.Controls.Add(Me.btnOk)
        Me.PanMessage.Controls.Add(Me.lblMessage)
        Me.PanMessage.Location = New System.Drawing.Point(0, 0)
        Me.PanMessage.Name = "PanMessage"
        Me.PanMessage.Size = New System.Drawing.Size(354, 100)
        Me.PanMessage.TabIndex = 0
        '
        'lnkUpdateLocal
        '
        Me.lnkUpdateLocal.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkUpdateLocal.AutoSize = True
        Me.lnkUpdateLocal.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnkUpdateLocal.Location = New System.Drawing.Point(3, 78)
        Me.lnkUpdateLocal.Name = "lnkUpdateLocal"
        Me.lnkUpdateLocal.Size = New System.Drawing.Size(166, 15)
        Me.lnkUpdateLocal.TabIndex = 3
        Me.lnkUpdateLocal.TabStop = True
        Me.lnkUpdateLocal.Text = "Use &file to update application"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(296, 72)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(58, 27)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "&Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(180, 72)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(113, 27)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "C&heck for update"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        Me.lblMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMessage.Location = New System.Drawing.Point(10, 10)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(331, 59)
        Me.lblMessage.TabIndex = 0
        '
        'PanUpdate
        '
        Me.PanUpdate.Controls.Add(Me.pbStatus)
        Me.PanUpdate.Controls.Add(Me.lblupdate)
        Me.PanUpdate.Location = New System.Drawing.Point(0, 0)
        Me.PanUpdate.Name = "PanUpdate"
        Me.PanUpdate.Size = New System.Drawing.Size(354, 99)
        Me.PanUpdate.TabIndex = 1
        '
        'pbStatus
        '
        Me.pbStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pbStatus.Location = New System.Drawing.Point(10, 28)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Size = New System.Drawing.Size(334, 65)
        Me.pbStatus.TabIndex = 2
        Me.pbStatus.TabStop = False
        '
        'lblupdate
        '
        Me.lblupdate.AutoSize = True
        Me.lblupdate.Location = New System.Drawing.Point(10, 10)
        Me.lblupdate.Name = "lblupdate"
        Me.lblupdate.Size = New System.Drawing.Size(99, 15)
        Me.lblupdate.TabIndex = 1
        Me.lblupdate.Text = "Starting update..."
        '
        'BWLocal
        '
        Me.BWLocal.WorkerReportsProgress = True
        '
        'BWWeb
        '
        Me.BWWeb.WorkerReportsProgress = True
        '
        'BWCheckUpdate
        '
        Me.BWCheckUpdate.WorkerReportsProgress = True
        '
        'frmUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(356, 103)
        Me.Controls.Add(Me.PanMessage)
        Me.Controls.Add(Me.PanUpdate)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Auto Update"
        Me.PanMessage.ResumeLayout(False)
        Me.PanMessage.PerformLayout()
        Me.PanUpdate.ResumeLayout(False)
        Me.PanUpdate.PerformLayout()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanMessage As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents PanUpdate As System.Windows.Forms.Panel
    Friend WithEvents lblupdate As System.Windows.Forms.Label
    Friend WithEvents lnkUpdateLocal As System.Windows.Forms.LinkLabel
    Friend WithEvents pbStatus As System.Windows.Forms.PictureBox
    Friend WithEvents BWLocal As System.ComponentModel.BackgroundWorker
    Friend WithEvents BWWeb As System.ComponentModel.BackgroundWorker
    Friend WithEvents BWCheckUpdate As System.ComponentModel.BackgroundWorker

End Class
