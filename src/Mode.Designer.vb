<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Mode
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.cboMode = New System.Windows.Forms.ComboBox
        Me.lblList = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cboMode
        '
        Me.cboMode.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cboMode.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboMode.DropDownHeight = 300
        Me.cboMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMode.IntegralHeight = False
        Me.cboMode.Location = New System.Drawing.Point(42, 1)
        Me.cboMode.Name = "cboMode"
        Me.cboMode.Size = New System.Drawing.Size(199, 21)
        Me.cboMode.TabIndex = 1
        '
        'lblList
        '
        Me.lblList.AutoSize = True
        Me.lblList.Location = New System.Drawing.Point(3, 4)
        Me.lblList.Name = "lblList"
        Me.lblList.Size = New System.Drawing.Size(37, 13)
        Me.lblList.TabIndex = 0
        Me.lblList.Text = "Mode:"
        '
        'Mode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblList)
        Me.Controls.Add(Me.cboMode)
        Me.Name = "Mode"
        Me.Size = New System.Drawing.Size(243, 28)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cboMode As System.Windows.Forms.ComboBox
    Private WithEvents lblList As System.Windows.Forms.Label

End Class
