<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Updater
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Updater))
        Me.ProgressBarSystem = New System.Windows.Forms.ProgressBar()
        Me.LabelSize = New System.Windows.Forms.Label()
        Me.LabelSpeed = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.LabelPourcentage = New System.Windows.Forms.Label()
        Me.Downloader = New System.ComponentModel.BackgroundWorker()
        Me.Extractor = New System.ComponentModel.BackgroundWorker()
        Me.SuspendLayout()
        '
        'ProgressBarSystem
        '
        Me.ProgressBarSystem.Location = New System.Drawing.Point(9, 25)
        Me.ProgressBarSystem.Name = "ProgressBarSystem"
        Me.ProgressBarSystem.Size = New System.Drawing.Size(265, 23)
        Me.ProgressBarSystem.TabIndex = 0
        '
        'LabelSize
        '
        Me.LabelSize.AutoSize = True
        Me.LabelSize.Location = New System.Drawing.Point(9, 9)
        Me.LabelSize.Name = "LabelSize"
        Me.LabelSize.Size = New System.Drawing.Size(156, 13)
        Me.LabelSize.TabIndex = 1
        Me.LabelSize.Text = "Downloaded: 0 MB out of 0 MB"
        '
        'LabelSpeed
        '
        Me.LabelSpeed.AutoSize = True
        Me.LabelSpeed.Location = New System.Drawing.Point(9, 51)
        Me.LabelSpeed.Name = "LabelSpeed"
        Me.LabelSpeed.Size = New System.Drawing.Size(79, 13)
        Me.LabelSpeed.TabIndex = 2
        Me.LabelSpeed.Text = "Speed: 0 MB/s"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(238, 66)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 3
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'LabelPourcentage
        '
        Me.LabelPourcentage.AutoSize = True
        Me.LabelPourcentage.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelPourcentage.Location = New System.Drawing.Point(275, 27)
        Me.LabelPourcentage.Name = "LabelPourcentage"
        Me.LabelPourcentage.Size = New System.Drawing.Size(29, 18)
        Me.LabelPourcentage.TabIndex = 4
        Me.LabelPourcentage.Text = "0%"
        '
        'Downloader
        '
        '
        'Extractor
        '
        '
        'Updater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(318, 94)
        Me.Controls.Add(Me.LabelPourcentage)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.LabelSpeed)
        Me.Controls.Add(Me.LabelSize)
        Me.Controls.Add(Me.ProgressBarSystem)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Updater"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Global Access Updater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBarSystem As System.Windows.Forms.ProgressBar
    Friend WithEvents LabelSize As System.Windows.Forms.Label
    Friend WithEvents LabelSpeed As System.Windows.Forms.Label
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents LabelPourcentage As System.Windows.Forms.Label
    Friend WithEvents Downloader As System.ComponentModel.BackgroundWorker
    Friend WithEvents Extractor As System.ComponentModel.BackgroundWorker

End Class
