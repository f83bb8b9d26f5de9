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
        Me.tvwDados = New System.Windows.Forms.TreeView()
        Me.Imgl = New System.Windows.Forms.ImageList(Me.components)
        Me.btnPopular = New System.Windows.Forms.Button()
        Me.btnExpandir = New System.Windows.Forms.Button()
        Me.btnRetrair = New System.Windows.Forms.Button()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.lblTabelas = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'tvwDados
        '
        Me.tvwDados.ImageIndex = 0
        Me.tvwDados.ImageList = Me.Imgl
        Me.tvwDados.Location = New System.Drawing.Point(12, 26)
        Me.tvwDados.Name = "tvwDados"
        Me.tvwDados.SelectedImageIndex = 0
        Me.tvwDados.Size = New System.Drawing.Size(342, 382)
        Me.tvwDados.TabIndex = 0
        '
        'Imgl
        '
        Me.Imgl.ImageStream = CType(resources.GetObject("Imgl.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.Imgl.TransparentColor = System.Drawing.Color.Transparent
        Me.Imgl.Images.SetKeyName(0, "add.jpg")
        Me.Imgl.Images.SetKeyName(1, "edit2.jpg")
        Me.Imgl.Images.SetKeyName(2, "novo.jpg")
        '
        'btnPopular
        '
        Me.btnPopular.Location = New System.Drawing.Point(12, 414)
        Me.btnPopular.Name = "btnPopular"
        Me.btnPopular.Size = New System.Drawing.Size(75, 23)
        Me.btnPopular.TabIndex = 1
        Me.btnPopular.Text = "&Exibir"
        Me.btnPopular.UseVisualStyleBackColor = True
        '
        'btnExpandir
        '
        Me.btnExpandir.Location = New System.Drawing.Point(93, 414)
        Me.btnExpandir.Name = "btnExpandir"
        Me.btnExpandir.Size = New System.Drawing.Size(75, 23)
        Me.btnExpandir.TabIndex = 1
        Me.btnExpandir.Text = "E&xpandir"
        Me.btnExpandir.UseVisualStyleBackColor = True
        '
        'btnRetrair
        '
        Me.btnRetrair.Location = New System.Drawing.Point(174, 414)
        Me.btnRetrair.Name = "btnRetrair"
        Me.btnRetrair.Size = New System.Drawing.Size(75, 23)
        Me.btnRetrair.TabIndex = 1
        Me.btnRetrair.Text = "&Retrair"
        Me.btnRetrair.UseVisualStyleBackColor = True
        '
        'btnSair
        '
        Me.btnSair.Location = New System.Drawing.Point(279, 414)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.Size = New System.Drawing.Size(75, 23)
        Me.btnSair.TabIndex = 1
        Me.btnSair.Text = "&Sair"
        Me.btnSair.UseVisualStyleBackColor = True
        '
        'lblTabelas
        '
        Me.lblTabelas.AutoSize = True
        Me.lblTabelas.ForeColor = System.Drawing.Color.Yellow
        Me.lblTabelas.Location = New System.Drawing.Point(13, 7)
        Me.lblTabelas.Name = "lblTabelas"
        Me.lblTabelas.Size = New System.Drawing.Size(39, 13)
        Me.lblTabelas.TabIndex = 2
        Me.lblTabelas.Text = "Label1"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.ClientSize = New System.Drawing.Size(367, 443)
        Me.Controls.Add(Me.lblTabelas)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.btnRetrair)
        Me.Controls.Add(Me.btnExpandir)
        Me.Controls.Add(Me.btnPopular)
        Me.Controls.Add(Me.tvwDados)
        Me.Name = "Form1"
        Me.Text = "Tabelas e Colunas - SQL Server"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tvwDados As System.Windows.Forms.TreeView
    Friend WithEvents Imgl As System.Windows.Forms.ImageList
    Friend WithEvents btnPopular As System.Windows.Forms.Button
    Friend WithEvents btnExpandir As System.Windows.Forms.Button
    Friend WithEvents btnRetrair As System.Windows.Forms.Button
    Friend WithEvents btnSair As System.Windows.Forms.Button
    Friend WithEvents lblTabelas As System.Windows.Forms.Label

End Class
