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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.txt = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lb_link = New System.Windows.Forms.LinkLabel()
        Me.bt_Koniec = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txt
        '
        Me.txt.BackColor = System.Drawing.SystemColors.Window
        Me.txt.Cursor = System.Windows.Forms.Cursors.Default
        Me.txt.Location = New System.Drawing.Point(2, 55)
        Me.txt.Multiline = True
        Me.txt.Name = "txt"
        Me.txt.ReadOnly = True
        Me.txt.Size = New System.Drawing.Size(864, 360)
        Me.txt.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(13, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(304, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Northwind Soft 09.12.2015"
        '
        'lb_link
        '
        Me.lb_link.AutoSize = True
        Me.lb_link.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lb_link.Location = New System.Drawing.Point(339, 24)
        Me.lb_link.Name = "lb_link"
        Me.lb_link.Size = New System.Drawing.Size(124, 20)
        Me.lb_link.TabIndex = 2
        Me.lb_link.TabStop = True
        Me.lb_link.Text = "http://www.northwind-soft.example"
        '
        'bt_Koniec
        '
        Me.bt_Koniec.Location = New System.Drawing.Point(415, 432)
        Me.bt_Koniec.Name = "bt_Koniec"
        Me.bt_Koniec.Size = New System.Drawing.Size(75, 23)
        Me.bt_Koniec.TabIndex = 3
        Me.bt_Koniec.Text = "&Zamknij"
        Me.bt_Koniec.UseVisualStyleBackColor = True
        Me.bt_Koniec.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(868, 471)
        Me.Controls.Add(Me.bt_Koniec)
        Me.Controls.Add(Me.lb_link)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Napraw problem Eksportu PDF dla Insert GT"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txt As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lb_link As System.Windows.Forms.LinkLabel
    Friend WithEvents bt_Koniec As System.Windows.Forms.Button

End Class
