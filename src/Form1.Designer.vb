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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.DataSet1 = New System.Data.DataSet()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.EditGrid = New System.Windows.Forms.DataGridView()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.NewButton = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.StopServ32 = New System.Windows.Forms.Button()
        Me.StartServ32 = New System.Windows.Forms.Button()
        Me.labService32 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StartServ64 = New System.Windows.Forms.Button()
        Me.StopServ64 = New System.Windows.Forms.Button()
        Me.labService64 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.labVersion = New System.Windows.Forms.Label()
        Me.ButtonExport = New System.Windows.Forms.Button()
        Me.ButtonImport = New System.Windows.Forms.Button()
        Me.ContextEdit = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DeleteRowToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EditGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.ContextEdit.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeView1
        '
        Me.TreeView1.Location = New System.Drawing.Point(12, 12)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(208, 337)
        Me.TreeView1.TabIndex = 1
        '
        'DataSet1
        '
        Me.DataSet1.DataSetName = "NewDataSet"
        '
        'DataGridView1
        '
        Me.DataGridView1.AutoGenerateColumns = False
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.DataSource = Me.DataSet1
        Me.DataGridView1.Location = New System.Drawing.Point(236, 12)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(292, 337)
        Me.DataGridView1.TabIndex = 2
        '
        'EditButton
        '
        Me.EditButton.Enabled = False
        Me.EditButton.Location = New System.Drawing.Point(554, 12)
        Me.EditButton.Name = "EditButton"
        Me.EditButton.Size = New System.Drawing.Size(171, 41)
        Me.EditButton.TabIndex = 3
        Me.EditButton.Text = "Edit ---->"
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'EditGrid
        '
        Me.EditGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.EditGrid.Location = New System.Drawing.Point(754, 12)
        Me.EditGrid.Name = "EditGrid"
        Me.EditGrid.Size = New System.Drawing.Size(292, 337)
        Me.EditGrid.TabIndex = 4
        '
        'DeleteButton
        '
        Me.DeleteButton.Enabled = False
        Me.DeleteButton.Location = New System.Drawing.Point(554, 73)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(171, 41)
        Me.DeleteButton.TabIndex = 5
        Me.DeleteButton.Text = "<---- Delete"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'SaveButton
        '
        Me.SaveButton.Enabled = False
        Me.SaveButton.Location = New System.Drawing.Point(755, 355)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(291, 41)
        Me.SaveButton.TabIndex = 6
        Me.SaveButton.Text = "Save"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'NewButton
        '
        Me.NewButton.Location = New System.Drawing.Point(554, 141)
        Me.NewButton.Name = "NewButton"
        Me.NewButton.Size = New System.Drawing.Size(171, 41)
        Me.NewButton.TabIndex = 7
        Me.NewButton.Text = "New"
        Me.NewButton.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.StopServ32)
        Me.GroupBox1.Controls.Add(Me.StartServ32)
        Me.GroupBox1.Controls.Add(Me.labService32)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 370)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(220, 94)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "32-bit TDS Service"
        '
        'StopServ32
        '
        Me.StopServ32.Location = New System.Drawing.Point(9, 57)
        Me.StopServ32.Name = "StopServ32"
        Me.StopServ32.Size = New System.Drawing.Size(75, 23)
        Me.StopServ32.TabIndex = 12
        Me.StopServ32.Text = "Stop"
        Me.StopServ32.UseVisualStyleBackColor = True
        '
        'StartServ32
        '
        Me.StartServ32.Location = New System.Drawing.Point(128, 57)
        Me.StartServ32.Name = "StartServ32"
        Me.StartServ32.Size = New System.Drawing.Size(75, 23)
        Me.StartServ32.TabIndex = 11
        Me.StartServ32.Text = "Start"
        Me.StartServ32.UseVisualStyleBackColor = True
        '
        'labService32
        '
        Me.labService32.AutoSize = True
        Me.labService32.Location = New System.Drawing.Point(98, 25)
        Me.labService32.Name = "labService32"
        Me.labService32.Size = New System.Drawing.Size(105, 13)
        Me.labService32.TabIndex = 10
        Me.labService32.Text = "32-bit Service Status"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Service Status"
        '
        'StartServ64
        '
        Me.StartServ64.Location = New System.Drawing.Point(128, 57)
        Me.StartServ64.Name = "StartServ64"
        Me.StartServ64.Size = New System.Drawing.Size(75, 23)
        Me.StartServ64.TabIndex = 12
        Me.StartServ64.Text = "Start"
        Me.StartServ64.UseVisualStyleBackColor = True
        '
        'StopServ64
        '
        Me.StopServ64.Location = New System.Drawing.Point(9, 57)
        Me.StopServ64.Name = "StopServ64"
        Me.StopServ64.Size = New System.Drawing.Size(75, 23)
        Me.StopServ64.TabIndex = 11
        Me.StopServ64.Text = "Stop"
        Me.StopServ64.UseVisualStyleBackColor = True
        '
        'labService64
        '
        Me.labService64.AutoSize = True
        Me.labService64.Location = New System.Drawing.Point(98, 25)
        Me.labService64.Name = "labService64"
        Me.labService64.Size = New System.Drawing.Size(105, 13)
        Me.labService64.TabIndex = 10
        Me.labService64.Text = "64-bit Service Status"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(76, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Service Status"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.StartServ64)
        Me.GroupBox2.Controls.Add(Me.StopServ64)
        Me.GroupBox2.Controls.Add(Me.labService64)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Location = New System.Drawing.Point(293, 370)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(220, 94)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "64-bit TDS Service"
        '
        'labVersion
        '
        Me.labVersion.AutoSize = True
        Me.labVersion.Location = New System.Drawing.Point(952, 450)
        Me.labVersion.Name = "labVersion"
        Me.labVersion.Size = New System.Drawing.Size(69, 13)
        Me.labVersion.TabIndex = 15
        Me.labVersion.Text = "Version 1.0.1"
        '
        'ButtonExport
        '
        Me.ButtonExport.Location = New System.Drawing.Point(554, 252)
        Me.ButtonExport.Name = "ButtonExport"
        Me.ButtonExport.Size = New System.Drawing.Size(171, 41)
        Me.ButtonExport.TabIndex = 16
        Me.ButtonExport.Text = "Export Registry"
        Me.ButtonExport.UseVisualStyleBackColor = True
        '
        'ButtonImport
        '
        Me.ButtonImport.Location = New System.Drawing.Point(554, 308)
        Me.ButtonImport.Name = "ButtonImport"
        Me.ButtonImport.Size = New System.Drawing.Size(171, 41)
        Me.ButtonImport.TabIndex = 17
        Me.ButtonImport.Text = "Import Registry"
        Me.ButtonImport.UseVisualStyleBackColor = True
        '
        'ContextEdit
        '
        Me.ContextEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DeleteRowToolStripMenuItem})
        Me.ContextEdit.Name = "ContextEdit"
        Me.ContextEdit.Size = New System.Drawing.Size(134, 26)
        '
        'DeleteRowToolStripMenuItem
        '
        Me.DeleteRowToolStripMenuItem.Name = "DeleteRowToolStripMenuItem"
        Me.DeleteRowToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.DeleteRowToolStripMenuItem.Text = "Delete Row"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1058, 484)
        Me.Controls.Add(Me.ButtonImport)
        Me.Controls.Add(Me.ButtonExport)
        Me.Controls.Add(Me.labVersion)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.NewButton)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.DeleteButton)
        Me.Controls.Add(Me.EditGrid)
        Me.Controls.Add(Me.EditButton)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.TreeView1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "TDSS Config"
        CType(Me.DataSet1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EditGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ContextEdit.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents DataSet1 As DataSet
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents EditButton As Button
    Friend WithEvents EditGrid As DataGridView
    Friend WithEvents DeleteButton As Button
    Friend WithEvents SaveButton As Button
    Friend WithEvents NewButton As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents StopServ32 As Button
    Friend WithEvents StartServ32 As Button
    Friend WithEvents labService32 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents StartServ64 As Button
    Friend WithEvents StopServ64 As Button
    Friend WithEvents labService64 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents labVersion As Label
    Friend WithEvents ButtonExport As Button
    Friend WithEvents ButtonImport As Button
    Friend WithEvents ContextEdit As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents DeleteRowToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
