<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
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
        Me.ListTabelle = New System.Windows.Forms.ListBox()
        Me.PanelComandi = New System.Windows.Forms.Panel()
        Me.LabelPorta = New System.Windows.Forms.Label()
        Me.TextPorta = New System.Windows.Forms.TextBox()
        Me.LabelComando = New System.Windows.Forms.Label()
        Me.TextComando = New System.Windows.Forms.TextBox()
        Me.CheckASCII = New System.Windows.Forms.CheckBox()
        Me.ButtonSend = New System.Windows.Forms.Button()
        Me.LedTX = New System.Windows.Forms.Label()
        Me.LedRX = New System.Windows.Forms.Label()
        Me.LedERR = New System.Windows.Forms.Label()
        Me.TextRisultato = New System.Windows.Forms.TextBox()
        Me.MasterModbus1 = New Modbus_Communicator.MasterModbus()
        Me.PanelComandi.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListTabelle
        '
        Me.ListTabelle.Location = New System.Drawing.Point(12, 12)
        Me.ListTabelle.Name = "ListTabelle"
        Me.ListTabelle.Size = New System.Drawing.Size(460, 82)
        Me.ListTabelle.TabIndex = 0
        '
        'PanelComandi
        '
        Me.PanelComandi.Controls.Add(Me.LabelPorta)
        Me.PanelComandi.Controls.Add(Me.TextPorta)
        Me.PanelComandi.Controls.Add(Me.LabelComando)
        Me.PanelComandi.Controls.Add(Me.TextComando)
        Me.PanelComandi.Controls.Add(Me.CheckASCII)
        Me.PanelComandi.Controls.Add(Me.ButtonSend)
        Me.PanelComandi.Controls.Add(Me.LedTX)
        Me.PanelComandi.Controls.Add(Me.LedRX)
        Me.PanelComandi.Controls.Add(Me.LedERR)
        Me.PanelComandi.Location = New System.Drawing.Point(12, 100)
        Me.PanelComandi.Name = "PanelComandi"
        Me.PanelComandi.Size = New System.Drawing.Size(460, 64)
        Me.PanelComandi.TabIndex = 1
        '
        'LabelPorta
        '
        Me.LabelPorta.Location = New System.Drawing.Point(0, 6)
        Me.LabelPorta.Name = "LabelPorta"
        Me.LabelPorta.Size = New System.Drawing.Size(70, 20)
        Me.LabelPorta.Text = "Port"
        '
        'TextPorta
        '
        Me.TextPorta.Location = New System.Drawing.Point(76, 3)
        Me.TextPorta.Name = "TextPorta"
        Me.TextPorta.Size = New System.Drawing.Size(120, 20)
        Me.TextPorta.TabIndex = 0
        '
        'LabelComando
        '
        Me.LabelComando.Location = New System.Drawing.Point(0, 36)
        Me.LabelComando.Name = "LabelComando"
        Me.LabelComando.Size = New System.Drawing.Size(70, 20)
        Me.LabelComando.Text = "Command"
        '
        'TextComando
        '
        Me.TextComando.Location = New System.Drawing.Point(76, 33)
        Me.TextComando.Name = "TextComando"
        Me.TextComando.Size = New System.Drawing.Size(200, 20)
        Me.TextComando.TabIndex = 1
        '
        'CheckASCII
        '
        Me.CheckASCII.Location = New System.Drawing.Point(284, 33)
        Me.CheckASCII.Name = "CheckASCII"
        Me.CheckASCII.Size = New System.Drawing.Size(70, 20)
        Me.CheckASCII.TabIndex = 2
        Me.CheckASCII.Text = "ASCII"
        '
        'ButtonSend
        '
        Me.ButtonSend.Location = New System.Drawing.Point(360, 31)
        Me.ButtonSend.Name = "ButtonSend"
        Me.ButtonSend.Size = New System.Drawing.Size(100, 24)
        Me.ButtonSend.TabIndex = 3
        Me.ButtonSend.Text = "Send"
        '
        'LedTX
        '
        Me.LedTX.Location = New System.Drawing.Point(284, 3)
        Me.LedTX.Name = "LedTX"
        Me.LedTX.Size = New System.Drawing.Size(50, 20)
        Me.LedTX.Text = "TX"
        Me.LedTX.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LedRX
        '
        Me.LedRX.Location = New System.Drawing.Point(342, 3)
        Me.LedRX.Name = "LedRX"
        Me.LedRX.Size = New System.Drawing.Size(50, 20)
        Me.LedRX.Text = "RX"
        Me.LedRX.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LedERR
        '
        Me.LedERR.Location = New System.Drawing.Point(400, 3)
        Me.LedERR.Name = "LedERR"
        Me.LedERR.Size = New System.Drawing.Size(50, 20)
        Me.LedERR.Text = "ERR"
        Me.LedERR.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TextRisultato
        '
        Me.TextRisultato.Location = New System.Drawing.Point(12, 170)
        Me.TextRisultato.Multiline = True
        Me.TextRisultato.Name = "TextRisultato"
        Me.TextRisultato.ReadOnly = True
        Me.TextRisultato.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextRisultato.Size = New System.Drawing.Size(460, 180)
        Me.TextRisultato.TabIndex = 2
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 362)
        Me.Controls.Add(Me.ListTabelle)
        Me.Controls.Add(Me.PanelComandi)
        Me.Controls.Add(Me.TextRisultato)
        Me.Name = "FormMain"
        Me.Text = "Modbus Communicator"
        Me.PanelComandi.ResumeLayout(False)
        Me.PanelComandi.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ListTabelle As System.Windows.Forms.ListBox
    Friend WithEvents PanelComandi As System.Windows.Forms.Panel
    Friend WithEvents LabelPorta As System.Windows.Forms.Label
    Friend WithEvents TextPorta As System.Windows.Forms.TextBox
    Friend WithEvents LabelComando As System.Windows.Forms.Label
    Friend WithEvents TextComando As System.Windows.Forms.TextBox
    Friend WithEvents CheckASCII As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSend As System.Windows.Forms.Button
    Friend WithEvents LedTX As System.Windows.Forms.Label
    Friend WithEvents LedRX As System.Windows.Forms.Label
    Friend WithEvents LedERR As System.Windows.Forms.Label
    Friend WithEvents TextRisultato As System.Windows.Forms.TextBox
    Friend WithEvents MasterModbus1 As Modbus_Communicator.MasterModbus
End Class
