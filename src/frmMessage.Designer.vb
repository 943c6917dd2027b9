<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessage
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMessage))
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.MainTable = New System.Windows.Forms.TableLayoutPanel()
        Me.ButtonTable = New System.Windows.Forms.TableLayoutPanel()
        Me.ContentTable = New System.Windows.Forms.TableLayoutPanel()
        Me.btnOK = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainTable.SuspendLayout()
        Me.ButtonTable.SuspendLayout()
        Me.ContentTable.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtMessage
        '
        Me.txtMessage.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Location = New System.Drawing.Point(65, 32)
        Me.txtMessage.Margin = New System.Windows.Forms.Padding(5, 12, 5, 5)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.Size = New System.Drawing.Size(244, 65)
        Me.txtMessage.TabIndex = 2
        '
        'PictureBox1
        '
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(20, 20)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(40, 40)
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'MainTable
        '
        Me.MainTable.BackColor = System.Drawing.SystemColors.Window
        Me.MainTable.ColumnCount = 1
        Me.MainTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainTable.Controls.Add(Me.ButtonTable, 0, 1)
        Me.MainTable.Controls.Add(Me.ContentTable, 0, 0)
        Me.MainTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainTable.Location = New System.Drawing.Point(0, 0)
        Me.MainTable.Margin = New System.Windows.Forms.Padding(0)
        Me.MainTable.Name = "MainTable"
        Me.MainTable.RowCount = 2
        Me.MainTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.MainTable.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.MainTable.Size = New System.Drawing.Size(334, 161)
        Me.MainTable.TabIndex = 4
        '
        'ButtonTable
        '
        Me.ButtonTable.AutoSize = True
        Me.ButtonTable.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonTable.ColumnCount = 2
        Me.ButtonTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ButtonTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.ButtonTable.Controls.Add(Me.btnOK, 1, 0)
        Me.ButtonTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ButtonTable.Location = New System.Drawing.Point(0, 122)
        Me.ButtonTable.Margin = New System.Windows.Forms.Padding(0)
        Me.ButtonTable.Name = "ButtonTable"
        Me.ButtonTable.RowCount = 1
        Me.ButtonTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ButtonTable.Size = New System.Drawing.Size(334, 39)
        Me.ButtonTable.TabIndex = 0
        '
        'ContentTable
        '
        Me.ContentTable.ColumnCount = 4
        Me.ContentTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ContentTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.ContentTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ContentTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ContentTable.Controls.Add(Me.PictureBox1, 1, 1)
        Me.ContentTable.Controls.Add(Me.txtMessage, 2, 1)
        Me.ContentTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentTable.Location = New System.Drawing.Point(0, 0)
        Me.ContentTable.Margin = New System.Windows.Forms.Padding(0)
        Me.ContentTable.Name = "ContentTable"
        Me.ContentTable.RowCount = 3
        Me.ContentTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ContentTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ContentTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ContentTable.Size = New System.Drawing.Size(334, 122)
        Me.ContentTable.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(251, 8)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(3, 8, 8, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'frmMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(334, 161)
        Me.Controls.Add(Me.MainTable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMessage"
        Me.ShowIcon = False
        Me.Text = "DraroVo"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainTable.ResumeLayout(False)
        Me.MainTable.PerformLayout()
        Me.ButtonTable.ResumeLayout(False)
        Me.ContentTable.ResumeLayout(False)
        Me.ContentTable.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents MainTable As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ButtonTable As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ContentTable As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnOK As System.Windows.Forms.Button
End Class
