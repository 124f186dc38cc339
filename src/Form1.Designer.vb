<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.BtnMapaNormal = New System.Windows.Forms.Button
        Me.BtnHugeMapa = New System.Windows.Forms.Button
        Me.BtnMapascroll = New System.Windows.Forms.Button
        Me.BtnMapaMulti = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(21, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(250, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Seleccione el mapa a ejecutar"
        '
        'BtnMapaNormal
        '
        Me.BtnMapaNormal.Location = New System.Drawing.Point(2, 23)
        Me.BtnMapaNormal.Name = "BtnMapaNormal"
        Me.BtnMapaNormal.Size = New System.Drawing.Size(289, 48)
        Me.BtnMapaNormal.TabIndex = 1
        Me.BtnMapaNormal.Text = "Mapa normal 20*20"
        Me.BtnMapaNormal.UseVisualStyleBackColor = True
        '
        'BtnHugeMapa
        '
        Me.BtnHugeMapa.Location = New System.Drawing.Point(2, 77)
        Me.BtnHugeMapa.Name = "BtnHugeMapa"
        Me.BtnHugeMapa.Size = New System.Drawing.Size(289, 48)
        Me.BtnHugeMapa.TabIndex = 2
        Me.BtnHugeMapa.Text = "Mapa Gigante 512*512"
        Me.BtnHugeMapa.UseVisualStyleBackColor = True
        '
        'BtnMapascroll
        '
        Me.BtnMapascroll.Location = New System.Drawing.Point(2, 131)
        Me.BtnMapascroll.Name = "BtnMapascroll"
        Me.BtnMapascroll.Size = New System.Drawing.Size(289, 48)
        Me.BtnMapascroll.TabIndex = 3
        Me.BtnMapascroll.Text = "SideScroll + Parallax + Animación"
        Me.BtnMapascroll.UseVisualStyleBackColor = True
        '
        'BtnMapaMulti
        '
        Me.BtnMapaMulti.Location = New System.Drawing.Point(2, 185)
        Me.BtnMapaMulti.Name = "BtnMapaMulti"
        Me.BtnMapaMulti.Size = New System.Drawing.Size(289, 48)
        Me.BtnMapaMulti.TabIndex = 4
        Me.BtnMapaMulti.Text = "SideScroll + Multiples imagenes de partida"
        Me.BtnMapaMulti.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 238)
        Me.Controls.Add(Me.BtnMapaMulti)
        Me.Controls.Add(Me.BtnMapascroll)
        Me.Controls.Add(Me.BtnHugeMapa)
        Me.Controls.Add(Me.BtnMapaNormal)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Form1"
        Me.Text = "Demo TileMap"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents BtnMapaNormal As System.Windows.Forms.Button
    Friend WithEvents BtnHugeMapa As System.Windows.Forms.Button
    Friend WithEvents BtnMapascroll As System.Windows.Forms.Button
    Friend WithEvents BtnMapaMulti As System.Windows.Forms.Button

End Class
