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
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ListBoxSectorData = New System.Windows.Forms.ListBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ListBoxSectorRecords = New System.Windows.Forms.ListBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 1
        '
        'ListBoxSectorData
        '
        Me.ListBoxSectorData.BackColor = System.Drawing.Color.Lime
        Me.ListBoxSectorData.ForeColor = System.Drawing.SystemColors.Window
        Me.ListBoxSectorData.FormattingEnabled = True
        Me.ListBoxSectorData.Location = New System.Drawing.Point(12, 160)
        Me.ListBoxSectorData.Name = "ListBoxSectorData"
        Me.ListBoxSectorData.Size = New System.Drawing.Size(209, 17)
        Me.ListBoxSectorData.TabIndex = 2
        Me.ListBoxSectorData.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox1.Location = New System.Drawing.Point(281, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(843, 313)
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'ListBoxSectorRecords
        '
        Me.ListBoxSectorRecords.BackColor = System.Drawing.Color.Lime
        Me.ListBoxSectorRecords.ForeColor = System.Drawing.SystemColors.Window
        Me.ListBoxSectorRecords.FormattingEnabled = True
        Me.ListBoxSectorRecords.Location = New System.Drawing.Point(12, 60)
        Me.ListBoxSectorRecords.Name = "ListBoxSectorRecords"
        Me.ListBoxSectorRecords.Size = New System.Drawing.Size(247, 17)
        Me.ListBoxSectorRecords.TabIndex = 2
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1136, 609)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ListBoxSectorRecords)
        Me.Controls.Add(Me.ListBoxSectorData)
        Me.Name = "Form1"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "UR2D Sector Tool"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Timer1 As Timer
    Friend WithEvents ListBoxSectorData As ListBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents ListBoxSectorRecords As ListBox
End Class
