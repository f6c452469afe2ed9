<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgvVersions = New System.Windows.Forms.DataGridView
        Me.btnReadSystem = New System.Windows.Forms.Button
        Me.btnOpenSystem = New System.Windows.Forms.Button
        Me.btnOpenComparison = New System.Windows.Forms.Button
        Me.btnSaveSystem = New System.Windows.Forms.Button
        Me.btnCompare = New System.Windows.Forms.Button
        Me.btnAttachToTrac = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        CType(Me.dgvVersions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvVersions
        '
        Me.dgvVersions.AllowUserToAddRows = False
        Me.dgvVersions.AllowUserToDeleteRows = False
        Me.dgvVersions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvVersions.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgvVersions.Location = New System.Drawing.Point(12, 41)
        Me.dgvVersions.Name = "dgvVersions"
        Me.dgvVersions.ReadOnly = True
        Me.dgvVersions.Size = New System.Drawing.Size(860, 420)
        Me.dgvVersions.TabIndex = 6
        '
        'btnReadSystem
        '
        Me.btnReadSystem.Location = New System.Drawing.Point(12, 12)
        Me.btnReadSystem.Name = "btnReadSystem"
        Me.btnReadSystem.Size = New System.Drawing.Size(100, 23)
        Me.btnReadSystem.TabIndex = 0
        Me.btnReadSystem.Text = "Read System"
        Me.btnReadSystem.UseVisualStyleBackColor = True
        '
        'btnOpenSystem
        '
        Me.btnOpenSystem.Location = New System.Drawing.Point(118, 12)
        Me.btnOpenSystem.Name = "btnOpenSystem"
        Me.btnOpenSystem.Size = New System.Drawing.Size(150, 23)
        Me.btnOpenSystem.TabIndex = 1
        Me.btnOpenSystem.Text = "Open System Listing..."
        Me.btnOpenSystem.UseVisualStyleBackColor = True
        '
        'btnOpenComparison
        '
        Me.btnOpenComparison.Location = New System.Drawing.Point(274, 12)
        Me.btnOpenComparison.Name = "btnOpenComparison"
        Me.btnOpenComparison.Size = New System.Drawing.Size(170, 23)
        Me.btnOpenComparison.TabIndex = 2
        Me.btnOpenComparison.Text = "Open Comparison Listing..."
        Me.btnOpenComparison.UseVisualStyleBackColor = True
        '
        'btnSaveSystem
        '
        Me.btnSaveSystem.Location = New System.Drawing.Point(450, 12)
        Me.btnSaveSystem.Name = "btnSaveSystem"
        Me.btnSaveSystem.Size = New System.Drawing.Size(140, 23)
        Me.btnSaveSystem.TabIndex = 3
        Me.btnSaveSystem.Text = "Save System Listing"
        Me.btnSaveSystem.UseVisualStyleBackColor = True
        '
        'btnCompare
        '
        Me.btnCompare.Location = New System.Drawing.Point(596, 12)
        Me.btnCompare.Name = "btnCompare"
        Me.btnCompare.Size = New System.Drawing.Size(80, 23)
        Me.btnCompare.TabIndex = 4
        Me.btnCompare.Text = "Compare"
        Me.btnCompare.UseVisualStyleBackColor = True
        '
        'btnAttachToTrac
        '
        Me.btnAttachToTrac.Location = New System.Drawing.Point(682, 12)
        Me.btnAttachToTrac.Name = "btnAttachToTrac"
        Me.btnAttachToTrac.Size = New System.Drawing.Size(120, 23)
        Me.btnAttachToTrac.TabIndex = 5
        Me.btnAttachToTrac.Text = "Attach to Trac..."
        Me.btnAttachToTrac.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Location = New System.Drawing.Point(12, 468)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(860, 80)
        Me.lblStatus.TabIndex = 7
        Me.lblStatus.Text = "Press ""Read System"" to list the versions of this system."
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(884, 557)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.dgvVersions)
        Me.Controls.Add(Me.btnAttachToTrac)
        Me.Controls.Add(Me.btnCompare)
        Me.Controls.Add(Me.btnSaveSystem)
        Me.Controls.Add(Me.btnOpenComparison)
        Me.Controls.Add(Me.btnOpenSystem)
        Me.Controls.Add(Me.btnReadSystem)
        Me.Name = "MainForm"
        Me.Text = "Versions"
        CType(Me.dgvVersions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvVersions As System.Windows.Forms.DataGridView
    Friend WithEvents btnReadSystem As System.Windows.Forms.Button
    Friend WithEvents btnOpenSystem As System.Windows.Forms.Button
    Friend WithEvents btnOpenComparison As System.Windows.Forms.Button
    Friend WithEvents btnSaveSystem As System.Windows.Forms.Button
    Friend WithEvents btnCompare As System.Windows.Forms.Button
    Friend WithEvents btnAttachToTrac As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
