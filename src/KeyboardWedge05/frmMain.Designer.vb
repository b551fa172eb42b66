Namespace KeyboardWedge05
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lblReaderStatus = New System.Windows.Forms.Label()
        Me.lblReaderState = New System.Windows.Forms.Label()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblReaderStatus
        '
        Me.lblReaderStatus.AutoSize = True
        Me.lblReaderStatus.BackColor = System.Drawing.Color.Red
        Me.lblReaderStatus.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderStatus.ForeColor = System.Drawing.Color.White
        Me.lblReaderStatus.Location = New System.Drawing.Point(12, 9)
        Me.lblReaderStatus.Name = "lblReaderStatus"
        Me.lblReaderStatus.Size = New System.Drawing.Size(230, 26)
        Me.lblReaderStatus.TabIndex = 0
        Me.lblReaderStatus.Tag = "Reader: {0}"
        Me.lblReaderStatus.Text = "Reader: Disconnected"
        '
        'lblReaderState
        '
        Me.lblReaderState.AutoSize = True
        Me.lblReaderState.BackColor = System.Drawing.Color.Red
        Me.lblReaderState.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderState.ForeColor = System.Drawing.Color.White
        Me.lblReaderState.Location = New System.Drawing.Point(406, 9)
        Me.lblReaderState.Name = "lblReaderState"
        Me.lblReaderState.Size = New System.Drawing.Size(231, 26)
        Me.lblReaderState.TabIndex = 1
        Me.lblReaderState.Tag = "State: {0}"
        Me.lblReaderState.Text = "State: Disconnected"
        '
        'lblValue
        '
        Me.lblValue.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblValue.Location = New System.Drawing.Point(234, 54)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(215, 23)
        Me.lblValue.TabIndex = 2
        Me.lblValue.Text = "---"
        Me.lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnExit
        '
        Me.btnExit.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(532, 54)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(136, 43)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(680, 112)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.lblValue)
        Me.Controls.Add(Me.lblReaderState)
        Me.Controls.Add(Me.lblReaderStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Scales QC v3.5.Beta"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblReaderStatus As Label
    Friend WithEvents lblReaderState As Label
    Friend WithEvents lblValue As Label
    Friend WithEvents btnExit As Button
End Class
End Namespace
