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
        components = New ComponentModel.Container()
        ButtonSelect = New Button()
        ButtonStop = New Button()
        NumericUpDownTimer = New NumericUpDown()
        TextBoxPath = New TextBox()
        PictureBoxPreview = New PictureBox()
        Timer1 = New Timer(components)
        ButtonBrowse = New Button()
        ButtonStart = New Button()
        CType(NumericUpDownTimer, ComponentModel.ISupportInitialize).BeginInit()
        CType(PictureBoxPreview, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' ButtonSelect
        ' 
        ButtonSelect.Location = New Point(12, 12)
        ButtonSelect.Name = "ButtonSelect"
        ButtonSelect.Size = New Size(75, 23)
        ButtonSelect.TabIndex = 0
        ButtonSelect.Text = "Select"
        ButtonSelect.UseVisualStyleBackColor = True
        ' 
        ' ButtonStop
        ' 
        ButtonStop.Location = New Point(138, 160)
        ButtonStop.Name = "ButtonStop"
        ButtonStop.Size = New Size(75, 23)
        ButtonStop.TabIndex = 1
        ButtonStop.Text = "Stop"
        ButtonStop.UseVisualStyleBackColor = True
        ' 
        ' NumericUpDownTimer
        ' 
        NumericUpDownTimer.Location = New Point(93, 12)
        NumericUpDownTimer.Name = "NumericUpDownTimer"
        NumericUpDownTimer.Size = New Size(120, 23)
        NumericUpDownTimer.TabIndex = 2
        ' 
        ' TextBoxPath
        ' 
        TextBoxPath.Location = New Point(12, 57)
        TextBoxPath.Name = "TextBoxPath"
        TextBoxPath.Size = New Size(223, 23)
        TextBoxPath.TabIndex = 3
        ' 
        ' PictureBoxPreview
        ' 
        PictureBoxPreview.Location = New Point(245, 12)
        PictureBoxPreview.Name = "PictureBoxPreview"
        PictureBoxPreview.Size = New Size(121, 306)
        PictureBoxPreview.SizeMode = PictureBoxSizeMode.Zoom
        PictureBoxPreview.TabIndex = 4
        PictureBoxPreview.TabStop = False
        ' 
        ' ButtonBrowse
        ' 
        ButtonBrowse.Location = New Point(12, 86)
        ButtonBrowse.Name = "ButtonBrowse"
        ButtonBrowse.Size = New Size(75, 23)
        ButtonBrowse.TabIndex = 5
        ButtonBrowse.Text = "Browse"
        ButtonBrowse.UseVisualStyleBackColor = True
        ' 
        ' ButtonStart
        ' 
        ButtonStart.Location = New Point(32, 160)
        ButtonStart.Name = "ButtonStart"
        ButtonStart.Size = New Size(75, 23)
        ButtonStart.TabIndex = 6
        ButtonStart.Text = "Start"
        ButtonStart.UseVisualStyleBackColor = True
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(376, 330)
        Controls.Add(ButtonStart)
        Controls.Add(ButtonBrowse)
        Controls.Add(PictureBoxPreview)
        Controls.Add(TextBoxPath)
        Controls.Add(NumericUpDownTimer)
        Controls.Add(ButtonStop)
        Controls.Add(ButtonSelect)
        Name = "Form1"
        Text = "Form1"
        CType(NumericUpDownTimer, ComponentModel.ISupportInitialize).EndInit()
        CType(PictureBoxPreview, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents ButtonSelect As Button
    Friend WithEvents ButtonStop As Button
    Friend WithEvents NumericUpDownTimer As NumericUpDown
    Friend WithEvents TextBoxPath As TextBox
    Friend WithEvents PictureBoxPreview As PictureBox
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ButtonBrowse As Button
    Friend WithEvents ButtonStart As Button

End Class
