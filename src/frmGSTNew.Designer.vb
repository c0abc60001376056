<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGSTNew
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lblGSTR = New System.Windows.Forms.Label()
        Me.dg = New System.Windows.Forms.DataGridView()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.btnCRReport = New System.Windows.Forms.Button()
        Me.btnSync = New System.Windows.Forms.Button()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.dg)
        Me.SplitContainer1.Panel1.Controls.Add(Me.lblGSTR)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnSync)
        Me.SplitContainer1.Panel2.Controls.Add(Me.btnCRReport)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblProcess)
        Me.SplitContainer1.Size = New System.Drawing.Size(841, 491)
        Me.SplitContainer1.SplitterDistance = 380
        Me.SplitContainer1.TabIndex = 0
        '
        'lblGSTR
        '
        Me.lblGSTR.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblGSTR.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblGSTR.Location = New System.Drawing.Point(0, 0)
        Me.lblGSTR.Name = "lblGSTR"
        Me.lblGSTR.Size = New System.Drawing.Size(841, 24)
        Me.lblGSTR.TabIndex = 0
        Me.lblGSTR.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dg
        '
        Me.dg.AllowUserToDeleteRows = False
        Me.dg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dg.Location = New System.Drawing.Point(0, 24)
        Me.dg.Name = "dg"
        Me.dg.ReadOnly = True
        Me.dg.Size = New System.Drawing.Size(841, 356)
        Me.dg.TabIndex = 1
        '
        'lblProcess
        '
        Me.lblProcess.Font = New System.Drawing.Font("Consolas", 10.0!)
        Me.lblProcess.Location = New System.Drawing.Point(12, 8)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(600, 90)
        Me.lblProcess.TabIndex = 0
        '
        'btnCRReport
        '
        Me.btnCRReport.Location = New System.Drawing.Point(640, 20)
        Me.btnCRReport.Name = "btnCRReport"
        Me.btnCRReport.Size = New System.Drawing.Size(90, 28)
        Me.btnCRReport.TabIndex = 1
        Me.btnCRReport.Text = "Report"
        Me.btnCRReport.UseVisualStyleBackColor = True
        '
        'btnSync
        '
        Me.btnSync.Location = New System.Drawing.Point(740, 20)
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Size = New System.Drawing.Size(90, 28)
        Me.btnSync.TabIndex = 2
        Me.btnSync.Text = "Sync"
        Me.btnSync.UseVisualStyleBackColor = True
        '
        'frmGSTNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(841, 491)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Name = "frmGSTNew"
        Me.Text = "E-Invoice Validation"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Public WithEvents lblGSTR As System.Windows.Forms.Label
    Public WithEvents dg As System.Windows.Forms.DataGridView
    Public WithEvents lblProcess As System.Windows.Forms.Label
    Public WithEvents btnCRReport As System.Windows.Forms.Button
    Public WithEvents btnSync As System.Windows.Forms.Button

End Class
