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
        Me.dgvDados = New System.Windows.Forms.DataGridView()
        Me.btnCarregar = New System.Windows.Forms.Button()
        Me.btnSalvar = New System.Windows.Forms.Button()
        Me.btnCalcularValorTotal = New System.Windows.Forms.Button()
        Me.txtValorTotal = New System.Windows.Forms.TextBox()
        CType(Me.dgvDados, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvDados
        '
        Me.dgvDados.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvDados.Location = New System.Drawing.Point(12, 13)
        Me.dgvDados.Name = "dgvDados"
        Me.dgvDados.Size = New System.Drawing.Size(556, 291)
        Me.dgvDados.TabIndex = 0
        '
        'btnCarregar
        '
        Me.btnCarregar.Location = New System.Drawing.Point(12, 313)
        Me.btnCarregar.Name = "btnCarregar"
        Me.btnCarregar.Size = New System.Drawing.Size(103, 23)
        Me.btnCarregar.TabIndex = 1
        Me.btnCarregar.Text = "Carregar"
        Me.btnCarregar.UseVisualStyleBackColor = True
        '
        'btnSalvar
        '
        Me.btnSalvar.Location = New System.Drawing.Point(121, 313)
        Me.btnSalvar.Name = "btnSalvar"
        Me.btnSalvar.Size = New System.Drawing.Size(103, 23)
        Me.btnSalvar.TabIndex = 1
        Me.btnSalvar.Text = "Salvar"
        Me.btnSalvar.UseVisualStyleBackColor = True
        '
        'btnCalcularValorTotal
        '
        Me.btnCalcularValorTotal.Location = New System.Drawing.Point(262, 313)
        Me.btnCalcularValorTotal.Name = "btnCalcularValorTotal"
        Me.btnCalcularValorTotal.Size = New System.Drawing.Size(164, 23)
        Me.btnCalcularValorTotal.TabIndex = 2
        Me.btnCalcularValorTotal.Text = "Calcular Valor total do Frete : "
        Me.btnCalcularValorTotal.UseVisualStyleBackColor = True
        '
        'txtValorTotal
        '
        Me.txtValorTotal.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtValorTotal.Location = New System.Drawing.Point(433, 315)
        Me.txtValorTotal.Name = "txtValorTotal"
        Me.txtValorTotal.Size = New System.Drawing.Size(135, 20)
        Me.txtValorTotal.TabIndex = 3
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 348)
        Me.Controls.Add(Me.txtValorTotal)
        Me.Controls.Add(Me.btnCalcularValorTotal)
        Me.Controls.Add(Me.btnSalvar)
        Me.Controls.Add(Me.btnCarregar)
        Me.Controls.Add(Me.dgvDados)
        Me.Name = "Form1"
        Me.Text = "DataGridView - VB .NET"
        CType(Me.dgvDados, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgvDados As System.Windows.Forms.DataGridView
    Friend WithEvents btnCarregar As System.Windows.Forms.Button
    Friend WithEvents btnSalvar As System.Windows.Forms.Button
    Friend WithEvents btnCalcularValorTotal As System.Windows.Forms.Button
    Friend WithEvents txtValorTotal As System.Windows.Forms.TextBox

End Class
