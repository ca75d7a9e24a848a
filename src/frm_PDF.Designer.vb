<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_PDF
    Inherits System.Windows.Forms.Form

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_PDF))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.wbDocument = New System.Windows.Forms.WebBrowser()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btn_ClearFromBase = New System.Windows.Forms.Button()
        Me.btn_SaveToBase = New System.Windows.Forms.Button()
        Me.btn_LoadFromFile = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txt_Description = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 534)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(727, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'Panel1
        '
        Me.Panel1.Location = New System.Drawing.Point(0, 492)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(567, 39)
        Me.Panel1.TabIndex = 1
        '
        'wbDocument
        '
        Me.wbDocument.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.wbDocument.Location = New System.Drawing.Point(13, 208)
        Me.wbDocument.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbDocument.Name = "wbDocument"
        Me.wbDocument.Size = New System.Drawing.Size(702, 323)
        Me.wbDocument.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 180)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 13)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Просмотр текста"
        '
        'btn_ClearFromBase
        '
        Me.btn_ClearFromBase.Enabled = False
        Me.btn_ClearFromBase.Location = New System.Drawing.Point(267, 12)
        Me.btn_ClearFromBase.Name = "btn_ClearFromBase"
        Me.btn_ClearFromBase.Size = New System.Drawing.Size(120, 25)
        Me.btn_ClearFromBase.TabIndex = 13
        Me.btn_ClearFromBase.Text = "Удалить из базы"
        Me.btn_ClearFromBase.UseVisualStyleBackColor = True
        '
        'btn_SaveToBase
        '
        Me.btn_SaveToBase.Enabled = False
        Me.btn_SaveToBase.Location = New System.Drawing.Point(141, 12)
        Me.btn_SaveToBase.Name = "btn_SaveToBase"
        Me.btn_SaveToBase.Size = New System.Drawing.Size(120, 25)
        Me.btn_SaveToBase.TabIndex = 12
        Me.btn_SaveToBase.Text = "Сохранить в базу"
        Me.btn_SaveToBase.UseVisualStyleBackColor = True
        '
        'btn_LoadFromFile
        '
        Me.btn_LoadFromFile.Location = New System.Drawing.Point(15, 12)
        Me.btn_LoadFromFile.Name = "btn_LoadFromFile"
        Me.btn_LoadFromFile.Size = New System.Drawing.Size(120, 25)
        Me.btn_LoadFromFile.TabIndex = 11
        Me.btn_LoadFromFile.Text = "Загрузить из файла"
        Me.btn_LoadFromFile.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Описание текста"
        '
        'txt_Description
        '
        Me.txt_Description.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Description.Location = New System.Drawing.Point(13, 75)
        Me.txt_Description.Multiline = True
        Me.txt_Description.Name = "txt_Description"
        Me.txt_Description.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txt_Description.Size = New System.Drawing.Size(703, 87)
        Me.txt_Description.TabIndex = 9
        '
        'frm_PDF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(727, 556)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btn_ClearFromBase)
        Me.Controls.Add(Me.btn_SaveToBase)
        Me.Controls.Add(Me.btn_LoadFromFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt_Description)
        Me.Controls.Add(Me.wbDocument)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_PDF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Просмотр PDF"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents wbDocument As System.Windows.Forms.WebBrowser
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btn_ClearFromBase As System.Windows.Forms.Button
    Friend WithEvents btn_SaveToBase As System.Windows.Forms.Button
    Friend WithEvents btn_LoadFromFile As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txt_Description As System.Windows.Forms.TextBox

End Class
