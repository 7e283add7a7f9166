<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.firmwarePathBox = New System.Windows.Forms.TextBox()
        Me.firmwareFilePathButton = New System.Windows.Forms.Button()
        Me.updateDisplayButton = New System.Windows.Forms.Button()
        Me.statusBox = New System.Windows.Forms.TextBox()
        Me.imagesOnlyButton = New System.Windows.Forms.Button()
        Me.displayFirmwareOnly = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'firmwarePathBox
        '
        Me.firmwarePathBox.BackColor = System.Drawing.SystemColors.Window
        Me.firmwarePathBox.Location = New System.Drawing.Point(6, 19)
        Me.firmwarePathBox.Name = "firmwarePathBox"
        Me.firmwarePathBox.ReadOnly = True
        Me.firmwarePathBox.Size = New System.Drawing.Size(414, 20)
        Me.firmwarePathBox.TabIndex = 12
        '
        'firmwareFilePathButton
        '
        Me.firmwareFilePathButton.AutoSize = True
        Me.firmwareFilePathButton.Location = New System.Drawing.Point(427, 19)
        Me.firmwareFilePathButton.Name = "firmwareFilePathButton"
        Me.firmwareFilePathButton.Size = New System.Drawing.Size(33, 23)
        Me.firmwareFilePathButton.TabIndex = 10
        Me.firmwareFilePathButton.Text = "..."
        Me.firmwareFilePathButton.UseVisualStyleBackColor = True
        '
        'updateDisplayButton
        '
        Me.updateDisplayButton.AutoSize = True
        Me.updateDisplayButton.Location = New System.Drawing.Point(356, 45)
        Me.updateDisplayButton.Name = "updateDisplayButton"
        Me.updateDisplayButton.Size = New System.Drawing.Size(104, 23)
        Me.updateDisplayButton.TabIndex = 9
        Me.updateDisplayButton.Text = "Update Display"
        Me.updateDisplayButton.UseVisualStyleBackColor = True
        '
        'statusBox
        '
        Me.statusBox.BackColor = System.Drawing.SystemColors.Window
        Me.statusBox.Location = New System.Drawing.Point(6, 74)
        Me.statusBox.Multiline = True
        Me.statusBox.Name = "statusBox"
        Me.statusBox.ReadOnly = True
        Me.statusBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.statusBox.Size = New System.Drawing.Size(454, 395)
        Me.statusBox.TabIndex = 17
        '
        'imagesOnlyButton
        '
        Me.imagesOnlyButton.AutoSize = True
        Me.imagesOnlyButton.Location = New System.Drawing.Point(185, 45)
        Me.imagesOnlyButton.Name = "imagesOnlyButton"
        Me.imagesOnlyButton.Size = New System.Drawing.Size(165, 23)
        Me.imagesOnlyButton.TabIndex = 18
        Me.imagesOnlyButton.Text = "Update Display Images ONLY"
        Me.imagesOnlyButton.UseVisualStyleBackColor = True
        '
        'displayFirmwareOnly
        '
        Me.displayFirmwareOnly.AutoSize = True
        Me.displayFirmwareOnly.Location = New System.Drawing.Point(6, 45)
        Me.displayFirmwareOnly.Name = "displayFirmwareOnly"
        Me.displayFirmwareOnly.Size = New System.Drawing.Size(173, 23)
        Me.displayFirmwareOnly.TabIndex = 19
        Me.displayFirmwareOnly.Text = "Update Display Firmware ONLY"
        Me.displayFirmwareOnly.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.Controls.Add(Me.displayFirmwareOnly)
        Me.GroupBox1.Controls.Add(Me.imagesOnlyButton)
        Me.GroupBox1.Controls.Add(Me.statusBox)
        Me.GroupBox1.Controls.Add(Me.updateDisplayButton)
        Me.GroupBox1.Controls.Add(Me.firmwareFilePathButton)
        Me.GroupBox1.Controls.Add(Me.firmwarePathBox)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.GroupBox1.Size = New System.Drawing.Size(466, 488)
        Me.GroupBox1.TabIndex = 24
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "CI Dash Update"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(489, 511)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Contoso Instruments, Inc."
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents firmwarePathBox As TextBox
    Friend WithEvents firmwareFilePathButton As Button
    Friend WithEvents updateDisplayButton As Button
    Friend WithEvents statusBox As TextBox
    Friend WithEvents imagesOnlyButton As Button
    Friend WithEvents displayFirmwareOnly As Button
    Friend WithEvents GroupBox1 As GroupBox
End Class
