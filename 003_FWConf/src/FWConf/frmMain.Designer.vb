Namespace FWConf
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
        Me.lstRules = New System.Windows.Forms.ListView
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colPorts = New System.Windows.Forms.ColumnHeader
        Me.colProto = New System.Windows.Forms.ColumnHeader
        Me.colPath = New System.Windows.Forms.ColumnHeader
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblRulesHaveBeenAdded = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnDelete = New System.Windows.Forms.Button
        Me.btnCreate = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lstRules
        '
        Me.lstRules.AllowColumnReorder = True
        Me.lstRules.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstRules.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colPorts, Me.colProto, Me.colPath})
        Me.lstRules.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstRules.FullRowSelect = True
        Me.lstRules.Location = New System.Drawing.Point(6, 19)
        Me.lstRules.Name = "lstRules"
        Me.lstRules.Size = New System.Drawing.Size(946, 150)
        Me.lstRules.TabIndex = 0
        Me.lstRules.UseCompatibleStateImageBehavior = False
        Me.lstRules.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 150
        '
        'colPorts
        '
        Me.colPorts.Text = "Ports"
        Me.colPorts.Width = 94
        '
        'colProto
        '
        Me.colProto.Text = "Protocol"
        Me.colProto.Width = 96
        '
        'colPath
        '
        Me.colPath.Text = "Path"
        Me.colPath.Width = 606
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lstRules)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(958, 181)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Existing SOS SQL Rules"
        '
        'lblRulesHaveBeenAdded
        '
        Me.lblRulesHaveBeenAdded.AutoSize = True
        Me.lblRulesHaveBeenAdded.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRulesHaveBeenAdded.Location = New System.Drawing.Point(252, 204)
        Me.lblRulesHaveBeenAdded.Name = "lblRulesHaveBeenAdded"
        Me.lblRulesHaveBeenAdded.Size = New System.Drawing.Size(0, 13)
        Me.lblRulesHaveBeenAdded.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(15, 204)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(237, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "All SQL Server Rules Have Been Added:"
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(751, 199)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(102, 23)
        Me.btnDelete.TabIndex = 5
        Me.btnDelete.Text = "&Delete Exceptions"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(859, 199)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(111, 23)
        Me.btnCreate.TabIndex = 4
        Me.btnCreate.Text = "&Create Exceptions"
        Me.btnCreate.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(974, 227)
        Me.Controls.Add(Me.lblRulesHaveBeenAdded)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCreate)
        Me.Controls.Add(Me.GroupBox1)
        Me.KeyPreview = True
        Me.Name = "frmMain"
        Me.Text = "Firewall Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstRules As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPorts As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblRulesHaveBeenAdded As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents colProto As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPath As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnCreate As System.Windows.Forms.Button
End Class
End Namespace
