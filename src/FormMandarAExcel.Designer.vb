<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMandarAExcel
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMandarAExcel))
        Me.labelProcesando2 = New System.Windows.Forms.Label()
        Me.pictureBox2 = New System.Windows.Forms.PictureBox()
        Me.labelProcesando1 = New System.Windows.Forms.Label()
        Me.pictureBox3 = New System.Windows.Forms.PictureBox()
        CType(Me.pictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labelProcesando2
        '
        Me.labelProcesando2.AutoSize = True
        Me.labelProcesando2.BackColor = System.Drawing.Color.White
        Me.labelProcesando2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelProcesando2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(87, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.labelProcesando2.Location = New System.Drawing.Point(116, 47)
        Me.labelProcesando2.Name = "labelProcesando2"
        Me.labelProcesando2.Size = New System.Drawing.Size(151, 18)
        Me.labelProcesando2.TabIndex = 6
        Me.labelProcesando2.Text = "Exportando          0%"
        '
        'pictureBox2
        '
        Me.pictureBox2.Image = CType(resources.GetObject("pictureBox2.Image"), System.Drawing.Image)
        Me.pictureBox2.Location = New System.Drawing.Point(104, 68)
        Me.pictureBox2.Name = "pictureBox2"
        Me.pictureBox2.Size = New System.Drawing.Size(252, 139)
        Me.pictureBox2.TabIndex = 5
        Me.pictureBox2.TabStop = False
        '
        'labelProcesando1
        '
        Me.labelProcesando1.AutoSize = True
        Me.labelProcesando1.BackColor = System.Drawing.Color.White
        Me.labelProcesando1.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelProcesando1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(87, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.labelProcesando1.Location = New System.Drawing.Point(108, 17)
        Me.labelProcesando1.Name = "labelProcesando1"
        Me.labelProcesando1.Size = New System.Drawing.Size(244, 27)
        Me.labelProcesando1.TabIndex = 4
        Me.labelProcesando1.Text = "Generando archivo ..."
        '
        'pictureBox3
        '
        Me.pictureBox3.BackColor = System.Drawing.Color.White
        Me.pictureBox3.Location = New System.Drawing.Point(12, 12)
        Me.pictureBox3.Name = "pictureBox3"
        Me.pictureBox3.Size = New System.Drawing.Size(437, 201)
        Me.pictureBox3.TabIndex = 7
        Me.pictureBox3.TabStop = False
        '
        'FormMandarAExcel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(87, Byte), Integer), CType(CType(124, Byte), Integer), CType(CType(147, Byte), Integer))
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(461, 225)
        Me.Controls.Add(Me.labelProcesando2)
        Me.Controls.Add(Me.pictureBox2)
        Me.Controls.Add(Me.labelProcesando1)
        Me.Controls.Add(Me.pictureBox3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "FormMandarAExcel"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormMandarAExcel"
        Me.TopMost = True
        CType(Me.pictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents labelProcesando2 As System.Windows.Forms.Label
    Private WithEvents pictureBox2 As System.Windows.Forms.PictureBox
    Private WithEvents labelProcesando1 As System.Windows.Forms.Label
    Private WithEvents pictureBox3 As System.Windows.Forms.PictureBox
End Class
