<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnExportT3D = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OpenDlg = New System.Windows.Forms.OpenFileDialog()
        Me.SaveDlg = New System.Windows.Forms.SaveFileDialog()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.cbBeautifySomeEnums = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cbExportStaticMeshesAs = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbUndeleteActors = New System.Windows.Forms.CheckBox()
        Me.tbUndeleteActorClasses = New System.Windows.Forms.TextBox()
        Me.tbMessages = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(9, 12)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(75, 60)
        Me.btnOpen.TabIndex = 0
        Me.btnOpen.Text = "Open"
        Me.btnOpen.UseVisualStyleBackColor = True
        '
        'btnExportT3D
        '
        Me.btnExportT3D.Enabled = False
        Me.btnExportT3D.Location = New System.Drawing.Point(90, 12)
        Me.btnExportT3D.Name = "btnExportT3D"
        Me.btnExportT3D.Size = New System.Drawing.Size(75, 60)
        Me.btnExportT3D.TabIndex = 1
        Me.btnExportT3D.Text = "Export T3D"
        Me.btnExportT3D.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(93, 205)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "by Selritec, 2021"
        '
        'OpenDlg
        '
        Me.OpenDlg.Filter = "UNR files|*.unr|All files|*.*"
        '
        'SaveDlg
        '
        Me.SaveDlg.Filter = "T3D files|*.t3d"
        '
        'pbProgress
        '
        Me.pbProgress.Location = New System.Drawing.Point(9, 201)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(75, 24)
        Me.pbProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbProgress.TabIndex = 3
        '
        'cbBeautifySomeEnums
        '
        Me.cbBeautifySomeEnums.AutoSize = True
        Me.cbBeautifySomeEnums.Enabled = False
        Me.cbBeautifySomeEnums.Location = New System.Drawing.Point(12, 81)
        Me.cbBeautifySomeEnums.Name = "cbBeautifySomeEnums"
        Me.cbBeautifySomeEnums.Size = New System.Drawing.Size(126, 17)
        Me.cbBeautifySomeEnums.TabIndex = 4
        Me.cbBeautifySomeEnums.Text = "Beautify some enums"
        Me.ToolTip1.SetToolTip(Me.cbBeautifySomeEnums, "Some enum properties (e.g. CsgOper) will be saved with the proper names instead o" & _
        "f numbers. This is incomplete and prone to false positives.")
        Me.cbBeautifySomeEnums.UseVisualStyleBackColor = True
        '
        'cbExportStaticMeshesAs
        '
        Me.cbExportStaticMeshesAs.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbExportStaticMeshesAs.Enabled = False
        Me.cbExportStaticMeshesAs.FormattingEnabled = True
        Me.cbExportStaticMeshesAs.Items.AddRange(New Object() {"None", "ASE files (experimental)", "T3D StaticMesh files"})
        Me.cbExportStaticMeshesAs.Location = New System.Drawing.Point(9, 170)
        Me.cbExportStaticMeshesAs.Name = "cbExportStaticMeshesAs"
        Me.cbExportStaticMeshesAs.Size = New System.Drawing.Size(156, 21)
        Me.cbExportStaticMeshesAs.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 154)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(121, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Export StaticMeshes as:"
        '
        'cbUndeleteActors
        '
        Me.cbUndeleteActors.AutoSize = True
        Me.cbUndeleteActors.Location = New System.Drawing.Point(12, 104)
        Me.cbUndeleteActors.Name = "cbUndeleteActors"
        Me.cbUndeleteActors.Size = New System.Drawing.Size(126, 17)
        Me.cbUndeleteActors.TabIndex = 9
        Me.cbUndeleteActors.Text = "Undelete actors only:"
        Me.cbUndeleteActors.UseVisualStyleBackColor = True
        '
        'tbUndeleteActorClasses
        '
        Me.tbUndeleteActorClasses.Enabled = False
        Me.tbUndeleteActorClasses.Location = New System.Drawing.Point(12, 127)
        Me.tbUndeleteActorClasses.Name = "tbUndeleteActorClasses"
        Me.tbUndeleteActorClasses.Size = New System.Drawing.Size(156, 20)
        Me.tbUndeleteActorClasses.TabIndex = 10
        Me.tbUndeleteActorClasses.Text = "Brush Light ToggleZoneInfo"
        '
        'tbMessages
        '
        Me.tbMessages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbMessages.Location = New System.Drawing.Point(174, 0)
        Me.tbMessages.Multiline = True
        Me.tbMessages.Name = "tbMessages"
        Me.tbMessages.ReadOnly = True
        Me.tbMessages.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbMessages.Size = New System.Drawing.Size(189, 240)
        Me.tbMessages.TabIndex = 11
        Me.tbMessages.WordWrap = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(364, 240)
        Me.Controls.Add(Me.tbMessages)
        Me.Controls.Add(Me.tbUndeleteActorClasses)
        Me.Controls.Add(Me.cbUndeleteActors)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbExportStaticMeshesAs)
        Me.Controls.Add(Me.cbBeautifySomeEnums)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnExportT3D)
        Me.Controls.Add(Me.btnOpen)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "UNR to T3D"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnExportT3D As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OpenDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveDlg As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents cbBeautifySomeEnums As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cbExportStaticMeshesAs As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbUndeleteActors As System.Windows.Forms.CheckBox
    Friend WithEvents tbUndeleteActorClasses As System.Windows.Forms.TextBox
    Friend WithEvents tbMessages As System.Windows.Forms.TextBox

End Class
