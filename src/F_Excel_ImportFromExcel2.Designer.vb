<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_Excel_ImportFromExcel2
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DGV_Layers = New System.Windows.Forms.DataGridView()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.B_Cancel = New System.Windows.Forms.Button()
        Me.B_Start = New System.Windows.Forms.Button()
        CType(Me.DGV_Layers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGV_Layers
        '
        Me.DGV_Layers.AllowUserToAddRows = False
        Me.DGV_Layers.AllowUserToDeleteRows = False
        Me.DGV_Layers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Layers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Layers.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Layers.Name = "DGV_Layers"
        Me.DGV_Layers.Size = New System.Drawing.Size(277, 409)
        Me.DGV_Layers.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.B_Cancel)
        Me.Panel1.Controls.Add(Me.B_Start)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 409)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(277, 41)
        Me.Panel1.TabIndex = 3
        '
        'B_Cancel
        '
        Me.B_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.B_Cancel.Location = New System.Drawing.Point(3, 6)
        Me.B_Cancel.Name = "B_Cancel"
        Me.B_Cancel.Size = New System.Drawing.Size(96, 29)
        Me.B_Cancel.TabIndex = 1
        Me.B_Cancel.Text = "Cancel"
        Me.B_Cancel.UseVisualStyleBackColor = True
        '
        'B_Start
        '
        Me.B_Start.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.B_Start.Location = New System.Drawing.Point(178, 6)
        Me.B_Start.Name = "B_Start"
        Me.B_Start.Size = New System.Drawing.Size(96, 29)
        Me.B_Start.TabIndex = 0
        Me.B_Start.Text = "Start"
        Me.B_Start.UseVisualStyleBackColor = True
        '
        'F_Excel_ImportFromExcel2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(277, 450)
        Me.Controls.Add(Me.DGV_Layers)
        Me.Controls.Add(Me.Panel1)
        Me.MinimumSize = New System.Drawing.Size(293, 489)
        Me.Name = "F_Excel_ImportFromExcel2"
        Me.Text = "Form1"
        CType(Me.DGV_Layers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Layers As System.Windows.Forms.DataGridView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents B_Cancel As System.Windows.Forms.Button
    Friend WithEvents B_Start As System.Windows.Forms.Button
End Class
