<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SASamsInterfaceManSchoolMainSEGUI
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
        Me.btImportInterfaceFiles = New System.Windows.Forms.Button()
        Me.lbProcessingStatus = New System.Windows.Forms.Label()
        Me.btExit = New System.Windows.Forms.Button()
        Me.ofdGetInterfaceFiles = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'btImportInterfaceFiles
        '
        Me.btImportInterfaceFiles.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btImportInterfaceFiles.AutoSize = True
        Me.btImportInterfaceFiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btImportInterfaceFiles.Location = New System.Drawing.Point(167, 274)
        Me.btImportInterfaceFiles.Name = "btImportInterfaceFiles"
        Me.btImportInterfaceFiles.Size = New System.Drawing.Size(196, 23)
        Me.btImportInterfaceFiles.TabIndex = 26
        Me.btImportInterfaceFiles.Text = "ImportInterfaceFile(s)"
        Me.btImportInterfaceFiles.UseVisualStyleBackColor = True
        '
        'lbProcessingStatus
        '
        Me.lbProcessingStatus.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lbProcessingStatus.AutoSize = True
        Me.lbProcessingStatus.BackColor = System.Drawing.Color.Transparent
        Me.lbProcessingStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbProcessingStatus.ForeColor = System.Drawing.Color.Black
        Me.lbProcessingStatus.Location = New System.Drawing.Point(66, 187)
        Me.lbProcessingStatus.Name = "lbProcessingStatus"
        Me.lbProcessingStatus.Padding = New System.Windows.Forms.Padding(20, 0, 20, 0)
        Me.lbProcessingStatus.Size = New System.Drawing.Size(421, 13)
        Me.lbProcessingStatus.TabIndex = 25
        Me.lbProcessingStatus.Text = "Welcome to LURITS/SA-SAMS Import Interface (School Manager)"
        Me.lbProcessingStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbProcessingStatus.Visible = False
        '
        'btExit
        '
        Me.btExit.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btExit.AutoSize = True
        Me.btExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btExit.Location = New System.Drawing.Point(224, 337)
        Me.btExit.Name = "btExit"
        Me.btExit.Size = New System.Drawing.Size(75, 23)
        Me.btExit.TabIndex = 24
        Me.btExit.Text = "Exit"
        Me.btExit.UseVisualStyleBackColor = True
        '
        'ofdGetInterfaceFiles
        '
        Me.ofdGetInterfaceFiles.Filter = "Interface Files (*.xml) | *.xml"
        Me.ofdGetInterfaceFiles.Multiselect = True
        Me.ofdGetInterfaceFiles.Title = "File Selection"
        '
        'SASamsInterfaceManSchoolMainSEGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Splash_page1
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(552, 412)
        Me.Controls.Add(Me.btImportInterfaceFiles)
        Me.Controls.Add(Me.lbProcessingStatus)
        Me.Controls.Add(Me.btExit)
        Me.DoubleBuffered = True
        Me.Name = "SASamsInterfaceManSchoolMainSEGUI"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LURITS/SA-SAMS Import Interface (School Manager)"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btImportInterfaceFiles As System.Windows.Forms.Button
    Friend WithEvents lbProcessingStatus As System.Windows.Forms.Label
    Friend WithEvents btExit As System.Windows.Forms.Button
    Friend WithEvents ofdGetInterfaceFiles As System.Windows.Forms.OpenFileDialog
End Class
