Imports System.IO
Imports System.Windows.Forms

Public Class DialogTests
    ''' <summary>
    ''' Searches nested containers too, and Single throws when no control, or more than one, has the
    ''' name, so a renamed box fails the test at once.
    ''' </summary>
    Private Shared Function Box(form As Form, name As String) As Control
        Return form.Controls.Find(name, True).Single()
    End Function

    Private Shared Sub Click(form As Form, name As String)
        DirectCast(Box(form, name), Button).PerformClick()
    End Sub

    Private Shared Function Values(form As Form) As String()
        Return {Box(form, "txtValDec").Text, Box(form, "txtValHex").Text, Box(form, "txtValBin").Text}
    End Function

    <Fact> Public Sub MemoryAccessReadsAndWritesOneCell()
        ' The last two arguments are what the instrument reports as Estensioni and Protocollo, as
        ' the protocol test checks; cell 0x20 is seeded with 0xAB below.
        Using device As New Instrument(0, 60, 8)
            Dim v As New VELNOVIOVisual
            Assert.True(v.ApriComunicazione("IP:127.0.0.1:" & device.Port))
            device.PicMemory(&H20) = &HAB
            Using form As New FMemoryAccess With {.Strumento = v}
                form.Show()
                ' 0x1F00 is 31 × 256 = 7936, filled in by the hex box's handler.
                Box(form, "txtAddressHex").Text = "1F00"
                Assert.Equal("7936", Box(form, "txtAddressDec").Text)
                Box(form, "txtAddressDec").Text = "32"
                Assert.Equal("20", Box(form, "txtAddressHex").Text)
                ' The read fills only the decimal box, and its handler derives the rest: 0xAB =
                ' 171 = 10101011.
                Click(form, "cmdRead")
                Assert.Equal({"171", "AB", "10101011"}, Values(form))
                Box(form, "txtValDec").Text = "5"
                ' One byte is written, then the read-back shows what the cell holds, with the
                ' binary box padded to eight digits.
                Click(form, "cmdWrite")
                Assert.Equal(CByte(5), device.PicMemory(&H20))
                Assert.Equal({"5", "5", "00000101"}, Values(form))
                ' A value over 255 doesn't fit the byte sent: the cell keeps its value.
                Box(form, "txtValDec").Text = "300"
                Click(form, "cmdWrite")
                Assert.Equal(CByte(5), device.PicMemory(&H20))
                ' Putting 300 into the one-byte buffer fails inside the write, yet the read-back
                ' still runs and puts the boxes back to the cell's 5.
                Assert.Equal({"5", "5", "00000101"}, Values(form))
                ' 11110 is 30, or 0x1E; the binary box keeps the text as typed, because its
                ' handler writes only the other two boxes.
                Box(form, "txtValBin").Text = "11110"
                Assert.Equal({"30", "1E", "11110"}, Values(form))
                Box(form, "txtValHex").Text = "FF"
                Assert.Equal({"255", "FF", "11111111"}, Values(form))
                ' The handler parses with Convert, not Val, so the trailing x makes the whole text
                ' invalid and the hex box is blanked.
                Box(form, "txtAddressDec").Text = "3x"
                Assert.Equal("", Box(form, "txtAddressHex").Text)
                Box(form, "txtAddressHex").Text = "G"
                Assert.Equal("", Box(form, "txtAddressDec").Text)
            End Using
            ' With ServoDriver set, all four bytes are written, so 300 is stored at 263 = 0x107
            ' and reads back as 0x12C, nine binary digits that need no padding.
            Using form As New FMemoryAccess With {.Strumento = v, .ServoDriver = True}
                form.Show()
                Box(form, "txtAddressDec").Text = "263"
                Box(form, "txtValDec").Text = "300"
                Click(form, "cmdWrite")
                Assert.Equal(300UI, device.Servo(&H107))
                Assert.Equal({"300", "12C", "100101100"}, Values(form))
            End Using
            v.ChiudiComunicazione()
        End Using
    End Sub

    ''' <summary>
    ''' Builds a minimal RTF document in which each given line ends with a paragraph mark.
    ''' </summary>
    Private Shared Function Rtf(ParamArray lines() As String) As String
        Return "{\rtf1\ansi" & vbCrLf & String.Join("", lines.Select(Function(l) l & "\par" & vbCrLf)) & "}" & vbCrLf
    End Function

    ''' <summary>
    ''' Returns the plain text that RichTextBox shows, so assertions compare visible lines and not
    ''' RTF markup.
    ''' </summary>
    Private Shared Function Saved(file As String) As String
        Using box As New RichTextBox
            box.LoadFile(file)
            Return box.Text
        End Using
    End Function

    <Fact> Public Sub FormatUSBProposesTheNextSerialAndSavesIt()
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim local = Path.Combine(folder, "local.rtf"), server = Path.Combine(folder, "server.rtf")
        Dim config = Path.Combine(folder, "config.txt")
        File.WriteAllText(config, "FileLocaleSN = " & local & vbCrLf & "FileServerSN = " & server & vbCrLf)
        ' The local list ends at 43 and the server list at 45, so the server list is taken and 46
        ' is proposed.
        File.WriteAllText(local, Rtf("MR300041  Alpha", "MR300043  Beta"))
        File.WriteAllText(server, Rtf("MR300045  Gamma"))
        Using form As New FFormatUSB With {.FileConfig = config, .IDStrumento = 3, .NomeStrumento = "Delta"}
            form.Show()
            Assert.Equal("46", Box(form, "TextBox1").Text)
            Assert.Equal("Delta", Box(form, "TextBox2").Text)
            Assert.Equal("Magazzino", Box(form, "TextBox3").Text)
            Click(form, "Button2")
            Assert.Equal(DialogResult.Yes, form.DialogResult)
            Assert.Equal("MR300046", form.SeriaNumeber)
            Assert.Equal("Delta", form.NomeStrumento)
        End Using
        ' The saved line is the serial, two spaces, the name, fifteen spaces, today's date as
        ' dd/MM/yyyy, two spaces and the TextBox3 text.
        Dim line = "MR300046  Delta" & Space(15) & Format(Now, "dd/MM/yyyy") & "  Magazzino"
        ' The local file now also holds the server's Gamma line, beside the new entry.
        Assert.Contains("MR300045  Gamma", Saved(local))
        Assert.Contains(line, Saved(local))
        Assert.Contains(line, Saved(server))
        ' The server copy is taken only when its last serial is higher; a file with no MR line
        ' counts as 0.
        File.WriteAllText(server, Rtf("no serials here"))
        Using form As New FFormatUSB With {.FileConfig = config, .IDStrumento = 3}
            form.Show()
            ' The server list now counts as 0, so the local list's last serial, 46, is used and 47
            ' is proposed.
            Assert.Equal("47", Box(form, "TextBox1").Text)
            Click(form, "Button1")
            Assert.Equal(DialogResult.Cancel, form.DialogResult)
        End Using
        File.WriteAllText(local, Rtf("no serials here"))
        File.WriteAllText(server, Rtf("no serials here"))
        Using form As New FFormatUSB With {.FileConfig = config, .IDStrumento = 3}
            form.Show()
            ' Both lists count as 0, so the first proposal is 1.
            Assert.Equal("1", Box(form, "TextBox1").Text)
        End Using
        ' With only the server list configured, saving it is success. A message box, shown on
        ' failure, is closed so that the test fails instead of waiting.
        File.WriteAllText(config, "FileServerSN = " & server & vbCrLf)
        File.WriteAllText(server, Rtf("MR300045  Gamma"))
        Using form As New FFormatUSB With {.FileConfig = config, .IDStrumento = 3, .NomeStrumento = "Eta"},
              closer As New Timer With {.Interval = 300, .Enabled = True}
            ' Each tick closes every open form except the one under test.
            AddHandler closer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList().ForEach(Sub(f) f.Close())
            form.Show()
            Click(form, "Button2")
            Assert.Equal(DialogResult.Yes, form.DialogResult)
        End Using
        Assert.Contains("MR300046  Eta", Saved(server))
        Directory.Delete(folder, True)
    End Sub

    <Fact> Public Sub SettingsReturnsTheChosenJogMode()
        Using form As New FSettings
            form.Show()
            Dim list = DirectCast(Box(form, "lstPulsantiJog"), ComboBox)
            Assert.Equal(4, list.Items.Count)
            list.SelectedIndex = 2
            Click(form, "cmdOK")
            Assert.Equal(DialogResult.OK, form.DialogResult)
            ' Entry 2 of the four is returned as its text through Porta once OK is clicked.
            Assert.Equal("Right = forward / Left = beckward", form.Porta)
        End Using
        Using form As New FSettings
            form.Show()
            Click(form, "cmdCancel")
            Assert.Equal(DialogResult.Cancel, form.DialogResult)
        End Using
    End Sub
End Class
