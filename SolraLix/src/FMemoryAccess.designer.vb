<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMemoryAccess
  Inherits System.Windows.Forms.Form

  'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

  'Richiesto da Progettazione Windows Form
  Private components As System.ComponentModel.IContainer

  'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
  'Può essere modificata in Progettazione Windows Form.  
  'Non modificarla nell'editor del codice.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.Label1 = New System.Windows.Forms.Label
    Me.cmdRead = New System.Windows.Forms.Button
    Me.cmdWrite = New System.Windows.Forms.Button
    Me.Label2 = New System.Windows.Forms.Label
    Me.txtValBin = New System.Windows.Forms.TextBox
    Me.cmdExit = New System.Windows.Forms.Button
    Me.txtValHex = New System.Windows.Forms.TextBox
    Me.txtAddressHex = New System.Windows.Forms.TextBox
    Me.txtValDec = New System.Windows.Forms.TextBox
    Me.txtAddressDec = New System.Windows.Forms.TextBox
    Me.Label3 = New System.Windows.Forms.Label
    Me.Label4 = New System.Windows.Forms.Label
    Me.Label5 = New System.Windows.Forms.Label
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(12, 28)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(48, 13)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "&Address:"
    '
    'cmdRead
    '
    Me.cmdRead.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.cmdRead.Location = New System.Drawing.Point(15, 100)
    Me.cmdRead.Name = "cmdRead"
    Me.cmdRead.Size = New System.Drawing.Size(75, 23)
    Me.cmdRead.TabIndex = 2
    Me.cmdRead.Text = "&Read"
    Me.cmdRead.UseVisualStyleBackColor = True
    '
    'cmdWrite
    '
    Me.cmdWrite.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.cmdWrite.Location = New System.Drawing.Point(96, 100)
    Me.cmdWrite.Name = "cmdWrite"
    Me.cmdWrite.Size = New System.Drawing.Size(75, 23)
    Me.cmdWrite.TabIndex = 3
    Me.cmdWrite.Text = "Write"
    Me.cmdWrite.UseVisualStyleBackColor = True
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(12, 61)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(37, 13)
    Me.Label2.TabIndex = 4
    Me.Label2.Text = "&Value:"
    '
    'txtValBin
    '
    Me.txtValBin.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtValBin.Location = New System.Drawing.Point(334, 58)
    Me.txtValBin.Name = "txtValBin"
    Me.txtValBin.Size = New System.Drawing.Size(75, 20)
    Me.txtValBin.TabIndex = 5
    Me.txtValBin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'cmdExit
    '
    Me.cmdExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdExit.Location = New System.Drawing.Point(411, 100)
    Me.cmdExit.Name = "cmdExit"
    Me.cmdExit.Size = New System.Drawing.Size(75, 23)
    Me.cmdExit.TabIndex = 6
    Me.cmdExit.Text = "E&xit"
    Me.cmdExit.UseVisualStyleBackColor = True
    '
    'txtValHex
    '
    Me.txtValHex.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtValHex.Location = New System.Drawing.Point(172, 58)
    Me.txtValHex.Name = "txtValHex"
    Me.txtValHex.Size = New System.Drawing.Size(75, 20)
    Me.txtValHex.TabIndex = 8
    Me.txtValHex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'txtAddressHex
    '
    Me.txtAddressHex.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtAddressHex.Location = New System.Drawing.Point(172, 25)
    Me.txtAddressHex.Name = "txtAddressHex"
    Me.txtAddressHex.Size = New System.Drawing.Size(75, 20)
    Me.txtAddressHex.TabIndex = 7
    Me.txtAddressHex.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'txtValDec
    '
    Me.txtValDec.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtValDec.Location = New System.Drawing.Point(253, 58)
    Me.txtValDec.Name = "txtValDec"
    Me.txtValDec.Size = New System.Drawing.Size(75, 20)
    Me.txtValDec.TabIndex = 10
    Me.txtValDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'txtAddressDec
    '
    Me.txtAddressDec.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtAddressDec.Location = New System.Drawing.Point(253, 25)
    Me.txtAddressDec.Name = "txtAddressDec"
    Me.txtAddressDec.Size = New System.Drawing.Size(75, 20)
    Me.txtAddressDec.TabIndex = 9
    Me.txtAddressDec.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(176, 7)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(61, 13)
    Me.Label3.TabIndex = 11
    Me.Label3.Text = "Exadecimal"
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(267, 7)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(45, 13)
    Me.Label4.TabIndex = 12
    Me.Label4.Text = "Decimal"
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(353, 7)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(36, 13)
    Me.Label5.TabIndex = 13
    Me.Label5.Text = "Binary"
    '
    'FMemoryAccess
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(498, 135)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.txtValDec)
    Me.Controls.Add(Me.txtAddressDec)
    Me.Controls.Add(Me.txtValHex)
    Me.Controls.Add(Me.txtAddressHex)
    Me.Controls.Add(Me.cmdExit)
    Me.Controls.Add(Me.txtValBin)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.cmdWrite)
    Me.Controls.Add(Me.cmdRead)
    Me.Controls.Add(Me.Label1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "FMemoryAccess"
    Me.Text = "Direct Memory Access"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents cmdRead As System.Windows.Forms.Button
  Friend WithEvents cmdWrite As System.Windows.Forms.Button
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents txtValBin As System.Windows.Forms.TextBox
  Friend WithEvents cmdExit As System.Windows.Forms.Button
  Friend WithEvents txtValHex As System.Windows.Forms.TextBox
  Friend WithEvents txtAddressHex As System.Windows.Forms.TextBox
  Friend WithEvents txtValDec As System.Windows.Forms.TextBox
  Friend WithEvents txtAddressDec As System.Windows.Forms.TextBox
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
