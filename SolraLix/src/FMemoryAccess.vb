''' <summary>
''' Lets a user read and write one memory location on the instrument held in Strumento. The value is
''' shown in decimal, hex and binary boxes that keep each other in step. Read and Write parse the
''' decimal address box with Val, then call ReadMemory, which fetches four bytes through the
''' servodriver calls or one byte through the plain memory call, depending on ServoDriver.
''' ReadMemory fills only the decimal value box, and that box's TextChanged handler then derives the
''' hex and binary boxes. The shared AutoConvert flag is cleared around each programmatic text
''' change so the sibling handlers do not convert back and loop.
''' </summary>
Public Class FMemoryAccess
  ''' <summary>
  ''' The form never assigns Strumento or ServoDriver, yet Read and Write use both, so the caller
  ''' sets them before those buttons are pressed.
  ''' </summary>
  Public Strumento As VELNOVIOVisual
  Public ServoDriver As Boolean = False
  Private AutoConvert As Boolean = False

  Private Sub cmdRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRead.Click
    Dim Address As UInt32
    Dim continua As Boolean

    continua = True
    Try
      ' Val turns an empty or non-numeric box into 0, so such input reads address 0; only a
      ' negative or too large number fails the UInt32 conversion and stops the read.
      Address = Val(txtAddressDec.Text)
    Catch ex As Exception
      continua = False
    End Try
    If continua Then continua = ReadMemory(Address)

  End Sub

  Private Sub FMemoryAccess_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' The boxes are blanked with AutoConvert off so no handler tries to convert the empty strings;
    ' conversion is switched on only afterwards.
    AutoConvert = False
    txtAddressHex.Text = ""
    txtAddressDec.Text = ""
    txtValHex.Text = ""
    txtValDec.Text = ""
    txtValBin.Text = ""
    AutoConvert = True
  End Sub

  Private Sub txtAddressDec_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAddressDec.TextChanged
    Dim value As UInt32
    Dim continua As Boolean

    If AutoConvert Then
      continua = True
      Try
        value = Convert.ToUInt32(txtAddressDec.Text, 10)
      Catch ex As Exception
        continua = False
      End Try
      ' Turned off before writing the hex box so txtAddressHex_TextChanged does not parse it and
      ' rewrite this box; for example "255" gives "FF".
      AutoConvert = False

      If continua Then
        txtAddressHex.Text = Convert.ToString(value, 16).ToUpper
      Else
        txtAddressHex.Text = ""
      End If
      AutoConvert = True
    End If
  End Sub


  Private Sub txtAddressHex_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAddressHex.TextChanged
    Dim value As UInt32
    Dim continua As Boolean
    If AutoConvert Then
      continua = True
      Try
        value = Convert.ToUInt32(txtAddressHex.Text, 16)
      Catch ex As Exception
        continua = False
      End Try
      AutoConvert = False

      If continua Then
        txtAddressDec.Text = Convert.ToString(value, 10)
      Else
        txtAddressDec.Text = ""
      End If
      AutoConvert = True
    End If
  End Sub

  Private Sub txtValDec_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtValDec.TextChanged
    Dim value As UInt32
    Dim continua As Boolean
    If AutoConvert Then
      continua = True
      Try
        value = Convert.ToUInt32(txtValDec.Text, 10)
      Catch ex As Exception
        continua = False
      End Try

      ' Unlike the address boxes, a value that fails to parse leaves the other two boxes as they
      ' were.
      If continua Then
        AutoConvert = False
        txtValHex.Text = Convert.ToString(value, 16).ToUpper
        ' Binary is padded to at least eight digits, so 5 becomes "101" and then "00000101";
        ' values above 255 show their full width.
        txtValBin.Text = Convert.ToString(value, 2).PadLeft(8, "0"c)
        AutoConvert = True
      End If
    End If
  End Sub

  Private Sub txtValHex_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtValHex.TextChanged
    Dim value As UInt32
    Dim continua As Boolean
    If AutoConvert Then
      continua = True
      Try
        value = Convert.ToUInt32(txtValHex.Text, 16)
      Catch ex As Exception
        continua = False
      End Try

      If continua Then
        AutoConvert = False
        txtValDec.Text = Convert.ToString(value, 10)
        txtValBin.Text = Convert.ToString(value, 2).PadLeft(8, "0"c)
        AutoConvert = True
      End If
    End If
  End Sub

  Private Sub txtValBin_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtValBin.TextChanged
    Dim value As UInt32
    Dim continua As Boolean
    If AutoConvert Then
      continua = True
      Try
        ' An empty box or any digit other than 0 or 1 fails the parse, so incomplete edits change
        ' nothing until they are valid.
        value = Convert.ToUInt32(txtValBin.Text, 2)
      Catch ex As Exception
        continua = False
      End Try
      If continua Then
        AutoConvert = False
        txtValHex.Text = Convert.ToString(value, 16).ToUpper
        txtValDec.Text = Convert.ToString(value, 10)
        AutoConvert = True
      End If
    End If
  End Sub

  Private Sub cmdWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWrite.Click
    Dim Address As UInt32
    Dim value As UInt32
    Dim continua As Boolean

    continua = True
    Try
      Address = Val(txtAddressDec.Text)
    Catch ex As Exception
      continua = False
    End Try
    Try
      value = Val(txtValDec.Text)
    Catch ex As Exception
      continua = False
    End Try
    If continua Then
      If ServoDriver Then
        ' In servodriver mode the whole 32-bit value is written in one call.
        continua = Strumento.WriteServodriver4bytes(Address, value)
      Else
        Dim Buffer(0) As Byte
        ' Only one byte is sent here, so a value above 255 is not written.
        Try
          Buffer(0) = value
          continua = Strumento.WriteMemory(Address, 1, Buffer)
        Catch ex As Exception
          continua = False
        End Try
      End If
      ' The location is read back whatever the write returned, so the boxes show what the device
      ' now reports.
      ReadMemory(Address)
    End If
  End Sub

  Private Function ReadMemory(ByVal Address As UInt32) As Boolean
    Dim continua As Boolean

    ' ServoDriver chooses between a four-byte servodriver read and a single-byte memory read; both
    ' paths end by setting the decimal value box.
    If ServoDriver Then
      Dim Value As UInt32
      continua = Strumento.ReadServodriver4bytes(Address, Value)
      If continua Then
        ' Forced on so that setting the decimal box fires txtValDec_TextChanged, which fills the
        ' hex and binary boxes from it.
        AutoConvert = True
        txtValDec.Text = Convert.ToString(Value, 10)
      End If
    Else
      Dim Buff(0) As Byte
      continua = Strumento.ReadMemory(Address, 1, Buff)
      If continua Then
        AutoConvert = True
        txtValDec.Text = Convert.ToString(Buff(0), 10)
      End If
    End If

    ' On a failed read the three value boxes are blanked with conversion off, so no handler parses
    ' the empty strings, and then the message is shown.
    If Not continua Then
      AutoConvert = False
      txtValHex.Text = ""
      txtValDec.Text = ""
      txtValBin.Text = ""
      AutoConvert = True
      MsgBox("Servodriver memory reading error")
    End If
    Return continua
  End Function

  Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
    Me.Close()
  End Sub
End Class
