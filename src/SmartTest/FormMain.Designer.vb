<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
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
        Me.components = New System.ComponentModel.Container
        Me.ListViewDisks = New System.Windows.Forms.ListView
        Me.LabelStatus = New System.Windows.Forms.Label
        Me.LabelData = New System.Windows.Forms.Label
        Me.BtnEnterKey = New System.Windows.Forms.Button
        Me.TimerRead = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'ListViewDisks
        '
        Me.ListViewDisks.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewDisks.Columns.Add("Disk / Id", 200)
        Me.ListViewDisks.Columns.Add("Current", 60)
        Me.ListViewDisks.Columns.Add("Worst", 60)
        Me.ListViewDisks.Columns.Add("Threshold", 70)
        Me.ListViewDisks.Columns.Add("Raw", 110)
        Me.ListViewDisks.Columns.Add("Value", 60)
        Me.ListViewDisks.Columns.Add("Value is raw", 80)
        Me.ListViewDisks.Columns.Add("Pre-failure", 70)
        Me.ListViewDisks.FullRowSelect = True
        Me.ListViewDisks.Location = New System.Drawing.Point(12, 36)
        Me.ListViewDisks.Name = "ListViewDisks"
        Me.ListViewDisks.Size = New System.Drawing.Size(760, 380)
        Me.ListViewDisks.TabIndex = 0
        Me.ListViewDisks.View = System.Windows.Forms.View.Details
        '
        'LabelStatus
        '
        Me.LabelStatus.Location = New System.Drawing.Point(12, 9)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(600, 21)
        Me.LabelStatus.TabIndex = 1
        Me.LabelStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LabelData
        '
        Me.LabelData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelData.Location = New System.Drawing.Point(12, 425)
        Me.LabelData.Name = "LabelData"
        Me.LabelData.Size = New System.Drawing.Size(760, 21)
        Me.LabelData.TabIndex = 2
        Me.LabelData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnEnterKey
        '
        Me.BtnEnterKey.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnEnterKey.Location = New System.Drawing.Point(632, 7)
        Me.BtnEnterKey.Name = "BtnEnterKey"
        Me.BtnEnterKey.Size = New System.Drawing.Size(140, 23)
        Me.BtnEnterKey.TabIndex = 3
        Me.BtnEnterKey.Text = "Enter License Key..."
        Me.BtnEnterKey.UseVisualStyleBackColor = True
        '
        'TimerRead
        '
        Me.TimerRead.Interval = 5000
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 455)
        Me.Controls.Add(Me.BtnEnterKey)
        Me.Controls.Add(Me.LabelData)
        Me.Controls.Add(Me.LabelStatus)
        Me.Controls.Add(Me.ListViewDisks)
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SmartTest"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListViewDisks As System.Windows.Forms.ListView
    Friend WithEvents LabelStatus As System.Windows.Forms.Label
    Friend WithEvents LabelData As System.Windows.Forms.Label
    Friend WithEvents BtnEnterKey As System.Windows.Forms.Button
    Friend WithEvents TimerRead As System.Windows.Forms.Timer
End Class
