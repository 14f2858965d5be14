<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNotaDeServico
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
        Me.Label15 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CorridorCombo = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BaselineCombo = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.SampleLineGroupCombo = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LinkCodeCombo = New System.Windows.Forms.ComboBox()
        Me.Frame3 = New System.Windows.Forms.GroupBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.StartStaEdit = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.EndStaEdit = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.ReportFileNameEdit = New System.Windows.Forms.TextBox()
        Me.FileSelectionButton = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TemplateEdit = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TrechoEdit = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TituloProjetoEdit = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.PrefixoEdit = New System.Windows.Forms.TextBox()
        Me.ExecuteButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.HelpButton = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.Frame3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(70, 19)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(333, 24)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "Nota de Serviço - Tabela"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.CorridorCombo)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.BaselineCombo)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.SampleLineGroupCombo)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.LinkCodeCombo)
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Location = New System.Drawing.Point(13, 50)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(528, 142)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.Text = "Corredor"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(11, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Corredor:"
        '
        'CorridorCombo
        '
        Me.CorridorCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CorridorCombo.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CorridorCombo.Location = New System.Drawing.Point(100, 25)
        Me.CorridorCombo.Name = "CorridorCombo"
        Me.CorridorCombo.Size = New System.Drawing.Size(419, 23)
        Me.CorridorCombo.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(11, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 15)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Baseline:"
        '
        'BaselineCombo
        '
        Me.BaselineCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.BaselineCombo.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BaselineCombo.Location = New System.Drawing.Point(100, 53)
        Me.BaselineCombo.Name = "BaselineCombo"
        Me.BaselineCombo.Size = New System.Drawing.Size(419, 23)
        Me.BaselineCombo.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(11, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(83, 15)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Sample Lines:"
        '
        'SampleLineGroupCombo
        '
        Me.SampleLineGroupCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SampleLineGroupCombo.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SampleLineGroupCombo.Location = New System.Drawing.Point(100, 81)
        Me.SampleLineGroupCombo.Name = "SampleLineGroupCombo"
        Me.SampleLineGroupCombo.Size = New System.Drawing.Size(419, 23)
        Me.SampleLineGroupCombo.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(11, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 15)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Código:"
        '
        'LinkCodeCombo
        '
        Me.LinkCodeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LinkCodeCombo.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkCodeCombo.Location = New System.Drawing.Point(100, 109)
        Me.LinkCodeCombo.Name = "LinkCodeCombo"
        Me.LinkCodeCombo.Size = New System.Drawing.Size(419, 23)
        Me.LinkCodeCombo.TabIndex = 9
        '
        'Frame3
        '
        Me.Frame3.Controls.Add(Me.Label12)
        Me.Frame3.Controls.Add(Me.StartStaEdit)
        Me.Frame3.Controls.Add(Me.Label13)
        Me.Frame3.Controls.Add(Me.EndStaEdit)
        Me.Frame3.Controls.Add(Me.Label7)
        Me.Frame3.Controls.Add(Me.ReportFileNameEdit)
        Me.Frame3.Controls.Add(Me.FileSelectionButton)
        Me.Frame3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame3.ForeColor = System.Drawing.Color.Navy
        Me.Frame3.TabStop = False
        Me.Frame3.Location = New System.Drawing.Point(13, 195)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.Size = New System.Drawing.Size(528, 90)
        Me.Frame3.TabIndex = 10
        Me.Frame3.Text = "Configurações do Relatório"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(11, 28)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(83, 15)
        Me.Label12.TabIndex = 11
        Me.Label12.Text = "Estaca Inicial:"
        '
        'StartStaEdit
        '
        Me.StartStaEdit.Location = New System.Drawing.Point(100, 25)
        Me.StartStaEdit.Name = "StartStaEdit"
        Me.StartStaEdit.Size = New System.Drawing.Size(100, 21)
        Me.StartStaEdit.TabIndex = 12
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(297, 28)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(78, 15)
        Me.Label13.TabIndex = 13
        Me.Label13.Text = "Estaca Final:"
        '
        'EndStaEdit
        '
        Me.EndStaEdit.Location = New System.Drawing.Point(381, 25)
        Me.EndStaEdit.Name = "EndStaEdit"
        Me.EndStaEdit.Size = New System.Drawing.Size(100, 21)
        Me.EndStaEdit.TabIndex = 14
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(29, 60)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 15)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Salvar em:"
        '
        'ReportFileNameEdit
        '
        Me.ReportFileNameEdit.Location = New System.Drawing.Point(100, 57)
        Me.ReportFileNameEdit.Name = "ReportFileNameEdit"
        Me.ReportFileNameEdit.Size = New System.Drawing.Size(381, 21)
        Me.ReportFileNameEdit.TabIndex = 16
        '
        'FileSelectionButton
        '
        Me.FileSelectionButton.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.FileSelectionButton.Font = New System.Drawing.Font("SansSerif", 8.0!)
        Me.FileSelectionButton.ForeColor = System.Drawing.Color.Black
        Me.FileSelectionButton.UseVisualStyleBackColor = False
        Me.FileSelectionButton.Location = New System.Drawing.Point(487, 58)
        Me.FileSelectionButton.Name = "FileSelectionButton"
        Me.FileSelectionButton.Size = New System.Drawing.Size(32, 19)
        Me.FileSelectionButton.TabIndex = 17
        Me.FileSelectionButton.Text = "..."
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.TemplateEdit)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.TrechoEdit)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.TituloProjetoEdit)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.PrefixoEdit)
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.ForeColor = System.Drawing.Color.Navy
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Location = New System.Drawing.Point(13, 290)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(528, 110)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.Text = "Folha da Nota de Serviço"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(11, 28)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(110, 15)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Template:"
        '
        'TemplateEdit
        '
        Me.TemplateEdit.Location = New System.Drawing.Point(11, 46)
        Me.TemplateEdit.Name = "TemplateEdit"
        Me.TemplateEdit.Size = New System.Drawing.Size(240, 21)
        Me.TemplateEdit.TabIndex = 20
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(275, 28)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(110, 15)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "Trecho:"
        '
        'TrechoEdit
        '
        Me.TrechoEdit.Location = New System.Drawing.Point(275, 46)
        Me.TrechoEdit.Name = "TrechoEdit"
        Me.TrechoEdit.Size = New System.Drawing.Size(240, 21)
        Me.TrechoEdit.TabIndex = 22
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(11, 68)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 15)
        Me.Label8.TabIndex = 23
        Me.Label8.Text = "Título do projeto:"
        '
        'TituloProjetoEdit
        '
        Me.TituloProjetoEdit.Location = New System.Drawing.Point(11, 86)
        Me.TituloProjetoEdit.Name = "TituloProjetoEdit"
        Me.TituloProjetoEdit.Size = New System.Drawing.Size(240, 21)
        Me.TituloProjetoEdit.TabIndex = 24
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(275, 68)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(110, 15)
        Me.Label9.TabIndex = 25
        Me.Label9.Text = "Prefixo:"
        '
        'PrefixoEdit
        '
        Me.PrefixoEdit.Location = New System.Drawing.Point(275, 86)
        Me.PrefixoEdit.Name = "PrefixoEdit"
        Me.PrefixoEdit.Size = New System.Drawing.Size(240, 21)
        Me.PrefixoEdit.TabIndex = 26
        '
        'ExecuteButton
        '
        Me.ExecuteButton.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.ExecuteButton.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExecuteButton.UseVisualStyleBackColor = False
        Me.ExecuteButton.Location = New System.Drawing.Point(256, 413)
        Me.ExecuteButton.Name = "ExecuteButton"
        Me.ExecuteButton.Size = New System.Drawing.Size(85, 34)
        Me.ExecuteButton.TabIndex = 27
        Me.ExecuteButton.Text = "Criar Relatório"
        '
        'CancelButton
        '
        Me.CancelButton.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.CancelButton.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelButton.UseVisualStyleBackColor = False
        Me.CancelButton.Location = New System.Drawing.Point(358, 413)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(83, 34)
        Me.CancelButton.TabIndex = 28
        Me.CancelButton.Text = "Cancelar"
        '
        'HelpButton
        '
        Me.HelpButton.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.HelpButton.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HelpButton.UseVisualStyleBackColor = False
        Me.HelpButton.Location = New System.Drawing.Point(458, 413)
        Me.HelpButton.Name = "HelpButton"
        Me.HelpButton.Size = New System.Drawing.Size(83, 34)
        Me.HelpButton.TabIndex = 29
        Me.HelpButton.Text = "Ajuda"
        '
        'frmNotaDeServico
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(561, 470)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Frame3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.ExecuteButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.HelpButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmNotaDeServico"
        Me.ShowInTaskbar = False
        Me.Text = "Nota de Serviço"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.Frame3.ResumeLayout(False)
        Me.Frame3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CorridorCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents BaselineCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents SampleLineGroupCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents LinkCodeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Frame3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents StartStaEdit As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents EndStaEdit As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ReportFileNameEdit As System.Windows.Forms.TextBox
    Friend WithEvents FileSelectionButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TemplateEdit As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TrechoEdit As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TituloProjetoEdit As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents PrefixoEdit As System.Windows.Forms.TextBox
    Friend WithEvents ExecuteButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents HelpButton As System.Windows.Forms.Button
End Class
