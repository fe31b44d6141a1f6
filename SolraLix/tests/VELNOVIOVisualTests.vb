''' <summary>
''' Runs VELNOVIOVisual end to end against an Instrument double reached over loopback, checking both
''' the values the class returns and what reaches the double's NVRAM, flash, PIC memory, servodriver
''' registers and frame log. Apri opens the link and then reads the protocol, and the device tests
''' take this step before any other call. Most round trips are checked twice: once by reading
''' through the class, and once by looking directly at the double's storage at a fixed address. The
''' error test adds a plain UDP echo peer, whose replies the class cannot parse.
''' </summary>
Public Class VELNOVIOVisualTests
    Private Shared Function Apri(device As Instrument) As VELNOVIOVisual
        Dim v As New VELNOVIOVisual
        Assert.True(v.ApriComunicazione("IP:127.0.0.1:" & device.Port))
        Assert.True(v.ReadProtocollo())
        Return v
    End Function

    <Fact> Public Sub OpensReadsTheProtocolAndClosesOverIPAndUSB()
        ' Each pair is the Estensioni and Protocollo the double is built to report, and the second
        ' pair shows that neither value is fixed to the first.
        For Each setting In {New Byte() {60, 8}, New Byte() {20, 5}}
            Using device As New Instrument(0, setting(0), setting(1))
                Dim v = Apri(device)
                Assert.Equal(setting(0), v.Estensioni)
                Assert.Equal(setting(1), v.Protocollo)
                Assert.True(v.ChiudiComunicazione())
            End Using
        Next
        Using device As New Instrument(0, 33, 9)
            Dim serial = "VB" & device.Port
            ' The variable is set to serial:port, so the USB descriptor below reaches the same
            ' loopback double.
            Environment.SetEnvironmentVariable("FTDI_STUB_DEVICES", serial & ":" & device.Port)
            Dim v As New VELNOVIOVisual
            Assert.True(v.ApriComunicazione("USB:" & serial))
            Assert.True(v.ReadProtocollo())
            Assert.Equal(CByte(33), v.Estensioni)
            Assert.Equal(CByte(9), v.Protocollo)
            Assert.True(v.ChiudiComunicazione())
        End Using
    End Sub

    <Fact> Public Sub NVRamValuesRoundTrip()
        Using device As New Instrument(0, 60, 8)
            Dim v = Apri(device)
            Assert.True(v.WriteNVRam1Byte(11, 20))
            ' An address wider than 16 bits still reaches the matching NVRAM cell.
            Assert.True(v.WriteNVRam1Byte(&H12345, 7))
            Assert.Equal(CByte(7), device.Nvram(&H12345))
            ' 4000000000 is above Int32's range, so the counter has to carry the full unsigned 32
            ' bits.
            For Each total As ULong In {272UL, 4000000000UL}
                Assert.True(v.WriteCounter(total))
                Dim back As ULong
                Assert.True(v.ReadCounter(back))
                Assert.Equal(total, back)
            Next
            ' The last count is stored low byte first at 72..75: 4000000000 is 0xEE6B2800, which
            ' gives 00, 28, 6B, EE.
            Assert.Equal(New Byte() {0, &H28, &H6B, &HEE}, {device.Nvram(72), device.Nvram(73), device.Nvram(74), device.Nvram(75)})
            ' Stored as a single byte at NVRAM 53; 200 shows that values above 127 survive.
            For Each samples In {3, 200}
                Assert.True(v.WriteWaitEndSamples(samples))
                Dim got As Integer
                Assert.True(v.ReadWaitEndSamples(got))
                Assert.Equal(samples, got)
                Assert.Equal(CByte(samples), device.Nvram(53))
            Next
            ' The same single-byte check, at 0x10D.
            For Each coefficient In {12, 250}
                Assert.True(v.WriteDeformationCoefficient(coefficient))
                Dim got As Integer
                Assert.True(v.ReadDeformationCoefficient(got))
                Assert.Equal(coefficient, got)
                Assert.Equal(CByte(coefficient), device.Nvram(&H10D))
            Next
        End Using
    End Sub

    <Fact> Public Sub FlashWritesOnlyChangedSegmentsAndVerifies()
        Using device As New Instrument(0, 60, 8)
            Dim v = Apri(device)
            Assert.True(v.OpenFlash(&H1000, &H800))
            Assert.True(v.WriteFlash(&H1140, &H55))
            Assert.True(v.WriteFlash(&H1500, &H66))
            Assert.True(v.CloseFlash())
            Assert.True(v.VerifyFlash())
            Assert.Equal(CByte(&H55), device.Flash(&H1140))
            Assert.Equal(CByte(&H66), device.Flash(&H1500))
            ' The count and the two endpoints fit one frame for each byte of the two 64-byte
            ' segments that hold the writes, 0x1140..0x117F and 0x1500..0x153F, with nothing sent
            ' for the rest of the 0x800-byte range.
            Dim data = device.Frames.Where(Function(f) f(0) = 6 AndAlso f(1) = 15).Select(Function(f) f(2) + f(3) * 256).ToList()
            Assert.Equal(128, data.Count)
            Assert.Equal(&H1140, data.First())
            Assert.Equal(&H153F, data.Last())
        End Using
        ' A range that doesn't start on a bank copies the bank's other bytes from flash first.
        Using device As New Instrument(0, 60, 8)
            ' Both seeded bytes lie outside the opened range 0x1234..0x1333 but in the bank that
            ' the range falls into, so they keep their values only if the bank is read before it
            ' is rewritten.
            device.Flash(&H1000) = &H42
            device.Flash(&H13FF) = &H43
            Dim v = Apri(device)
            Assert.True(v.OpenFlash(&H1234, &H100))
            Assert.True(v.WriteFlash(&H1234, &H77))
            Assert.True(v.CloseFlash())
            Assert.True(v.VerifyFlash())
            Assert.Equal(CByte(&H42), device.Flash(&H1000))
            Assert.Equal(CByte(&H43), device.Flash(&H13FF))
            Assert.Equal(CByte(&H77), device.Flash(&H1234))
        End Using
    End Sub

    <Fact> Public Sub PicMemoryCellsRoundTrip()
        Using device As New Instrument(0, 60, 8)
            Dim v = Apri(device)
            Assert.True(v.WriteMemory(&H20, 2, New Byte() {&HAB, &HCD}))
            Assert.True(v.WriteMemory(&H1F00, 1, New Byte() {9}))
            Dim buffer(1) As Byte
            ' The buffer is reused, and the one-byte read below overwrites only its first element.
            Assert.True(v.ReadMemory(&H20, 2, buffer))
            Assert.Equal(New Byte() {&HAB, &HCD}, buffer)
            Assert.True(v.ReadMemory(&H1F00, 1, buffer))
            Assert.Equal(CByte(9), buffer(0))
        End Using
    End Sub

    <Fact> Public Sub ServodriverRegistersRoundTrip()
        Using device As New Instrument(0, 60, 8)
            Dim v = Apri(device)
            Assert.True(v.WriteServodriver4bytes(&H5A010107UI, 300))
            Assert.True(v.WriteServodriver4bytes(&H5A010007UI, &H12345678UI))
            Dim value As UInt32
            Assert.True(v.ReadServodriver4bytes(&H5A010107UI, value))
            Assert.Equal(300UI, value)
            Assert.True(v.ReadServodriver4bytes(&H5A010007UI, value))
            Assert.Equal(&H12345678UI, value)
            ' A fresh double reports neither ready nor failed; busy is read but not checked.
            Dim busy, ready, failed As Boolean
            Assert.True(v.ReadServodriverCommStatus(busy, ready, failed))
            Assert.False(ready)
            Assert.False(failed)
        End Using
    End Sub

    <Fact> Public Sub ResetAndActivation()
        Using device As New Instrument(0, 60, 8)
            Dim v = Apri(device)
            Assert.True(v.AttivaComunicazionePC())
            Assert.True(v.ResetCPU())
            ' The pause gives the reset frame time to reach the double before the frame log is
            ' read.
            Threading.Thread.Sleep(100)
            Assert.Equal(New Byte() {2, 19, 21}, device.Frames.Last())
        End Using
    End Sub

    <Fact> Public Sub ErrorPaths()
        Dim v As New VELNOVIOVisual
        ' CloseFlash on an object that never opened a link or a flash range returns False.
        Assert.False(v.CloseFlash())
        Assert.False(v.ApriComunicazione("COM99"))
        Assert.False(v.ApriComunicazione("XYZ"))
        ' The counter's gate: Estensioni below 51, or NVRAM byte 11 outside 11..254.
        For Each gate In {New Byte() {40, 20}, New Byte() {60, 255}}
            Using device As New Instrument(0, gate(0), 8)
                v = Apri(device)
                device.Nvram(11) = gate(1)
                device.Nvram(72) = 5
                ' Starting at 99 shows that ReadCounter sets the total to 0; the write still
                ' returns True but leaves NVRAM 72 at its seeded 5.
                Dim total As ULong = 99
                Assert.True(v.ReadCounter(total))
                Assert.Equal(0UL, total)
                Assert.True(v.WriteCounter(1234))
                Assert.Equal(CByte(5), device.Nvram(72))
            End Using
        Next
        Using device As New Instrument(0, 30, 8)
            v = Apri(device)
            Dim coefficient As Integer = 5
            ' An unchanged frame count shows that with Estensioni 30 the coefficient is returned
            ' as 0 without asking the device.
            Dim frames = device.Frames.Count
            Assert.True(v.ReadDeformationCoefficient(coefficient))
            Assert.Equal(0, coefficient)
            Assert.Equal(frames, device.Frames.Count)
            Assert.True(v.OpenFlash(&H1000, &H400))
            ' The opened range is 0x1000..0x13FF, so 0xFFF is one byte below it and 0x1400 one
            ' byte past it.
            Assert.False(v.WriteFlash(&HFFF, 1))
            Assert.False(v.WriteFlash(&H1400, 1))
            Assert.True(v.ChiudiComunicazione())
            ' After closing, calls that need the link return False instead of raising.
            Assert.False(v.ReadProtocollo())
            Assert.False(v.WriteNVRam1Byte(1, 1))
        End Using
        ' A reply whose count byte is past the 51-byte buffer, then 60 bytes after the reconnect
        ' zero's echo.
        Using peer As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Dim echo As New Threading.Thread(
                Sub()
                    Dim frame As Integer, armed As Boolean, from As Net.IPEndPoint = Nothing
                    Try
                        Do
                            For Each b In peer.Receive(from)
                                Dim answer As New List(Of Byte) From {b}
                                ' A zero that arrives between frames is echoed alone, or, right
                                ' after a count of 60 was sent, it is followed by 60 filler bytes.
                                If frame = 0 And b = 0 Then
                                    If armed Then answer.AddRange(Enumerable.Repeat(CByte(1), 60))
                                    armed = False
                                Else
                                    ' Every fourth counted byte is echoed with a count of 60 added
                                    ' after it.
                                    frame = (frame + 1) Mod 4
                                    armed = frame = 0
                                    If armed Then answer.Add(60)
                                End If
                                peer.Send(answer.ToArray(), answer.Count, from)
                            Next
                        Loop
                    Catch ex As Exception
                        ' The socket is closed at the end of the test.
                    End Try
                End Sub) With {.IsBackground = True}
            echo.Start()
            v = New VELNOVIOVisual
            ' Opening succeeds against the echo peer, and the bad replies show up only when the
            ' protocol is read.
            Assert.True(v.ApriComunicazione("IP:127.0.0.1:" & CType(peer.Client.LocalEndPoint, Net.IPEndPoint).Port))
            Assert.False(v.ReadProtocollo())
        End Using
    End Sub
End Class
