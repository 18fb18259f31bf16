<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Label1 = New Label()
        Label2 = New Label()
        Label3 = New Label()
        Label4 = New Label()
        TextBox1 = New TextBox()
        RichTextBox1 = New RichTextBox()
        RichTextBox2 = New RichTextBox()
        Button1 = New Button()
        Button2 = New Button()
        TextBox2 = New TextBox()
        Button3 = New Button()
        SuspendLayout()
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(134, 257)
        Label1.Name = "Label1"
        Label1.Size = New Size(76, 21)
        Label1.TabIndex = 0
        Label1.Text = "UDP Port"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.ImageAlign = ContentAlignment.MiddleRight
        Label2.Location = New Point(189, 9)
        Label2.Name = "Label2"
        Label2.Size = New Size(70, 21)
        Label2.TabIndex = 1
        Label2.Text = "Waiting "
        Label2.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(29, 17)
        Label3.Name = "Label3"
        Label3.Size = New Size(58, 21)
        Label3.TabIndex = 2
        Label3.Text = "移動局"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(29, 247)
        Label4.Name = "Label4"
        Label4.Size = New Size(58, 21)
        Label4.TabIndex = 3
        Label4.Text = "固定局"
        ' 
        ' TextBox1
        ' 
        TextBox1.Location = New Point(207, 254)
        TextBox1.Name = "TextBox1"
        TextBox1.Size = New Size(52, 29)
        TextBox1.TabIndex = 4
        ' 
        ' RichTextBox1
        ' 
        RichTextBox1.Font = New Font("Century", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        RichTextBox1.Location = New Point(9, 41)
        RichTextBox1.Name = "RichTextBox1"
        RichTextBox1.Size = New Size(250, 198)
        RichTextBox1.TabIndex = 5
        RichTextBox1.Text = ""
        ' 
        ' RichTextBox2
        ' 
        RichTextBox2.Font = New Font("Century", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        RichTextBox2.Location = New Point(9, 271)
        RichTextBox2.Name = "RichTextBox2"
        RichTextBox2.Size = New Size(109, 129)
        RichTextBox2.TabIndex = 6
        RichTextBox2.Text = ""
        ' 
        ' Button1
        ' 
        Button1.FlatStyle = FlatStyle.Flat
        Button1.Font = New Font("ＭＳ ゴシック", 14.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        Button1.ForeColor = Color.ForestGreen
        Button1.Location = New Point(150, 301)
        Button1.Name = "Button1"
        Button1.Size = New Size(34, 28)
        Button1.TabIndex = 7
        Button1.Text = "H"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' Button2
        ' 
        Button2.FlatStyle = FlatStyle.Flat
        Button2.Font = New Font("ＭＳ ゴシック", 14.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        Button2.ForeColor = Color.Crimson
        Button2.Location = New Point(205, 301)
        Button2.Name = "Button2"
        Button2.Size = New Size(34, 28)
        Button2.TabIndex = 8
        Button2.Text = "C"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' TextBox2
        ' 
        TextBox2.Font = New Font("Century", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        TextBox2.Location = New Point(150, 342)
        TextBox2.Name = "TextBox2"
        TextBox2.Size = New Size(88, 27)
        TextBox2.TabIndex = 9
        ' 
        ' Button3
        ' 
        Button3.FlatStyle = FlatStyle.Popup
        Button3.Location = New Point(171, 374)
        Button3.Name = "Button3"
        Button3.Size = New Size(51, 26)
        Button3.TabIndex = 10
        Button3.Text = "復活"
        Button3.UseVisualStyleBackColor = True
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(9F, 21F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(269, 408)
        Controls.Add(Button3)
        Controls.Add(TextBox2)
        Controls.Add(Button2)
        Controls.Add(Button1)
        Controls.Add(RichTextBox2)
        Controls.Add(RichTextBox1)
        Controls.Add(TextBox1)
        Controls.Add(Label4)
        Controls.Add(Label3)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Font = New Font("Yu Gothic UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(128))
        Margin = New Padding(4)
        Name = "Form1"
        Text = "M_Finder V1.0.4"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents RichTextBox1 As RichTextBox
    Friend WithEvents RichTextBox2 As RichTextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents Button3 As Button

End Class
