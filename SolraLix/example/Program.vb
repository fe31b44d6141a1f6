''' <summary>
''' Does the calling program's part: Example.exe descriptor FileConfig
''' (descriptor "IP:127.0.0.1:port" or "USB:serial").
''' </summary>
Module Program
    Sub Main(args As String())
        Dim Strumento As New SolraLix.VELNOVIOVisual
        If args.Length < 2 OrElse Not Strumento.ApriComunicazione(args(0)) Then
            MsgBox("Usage: Example descriptor FileConfig (the instrument must answer)")
            Return
        End If
        Strumento.ReadProtocollo()
        Dim settings As New SolraLix.FSettings
        settings.ShowDialog()
        Dim memory As New SolraLix.FMemoryAccess With {.Strumento = Strumento}
        memory.ShowDialog()
        Dim format As New SolraLix.FFormatUSB With {.FileConfig = args(1), .IDStrumento = 1, .NomeStrumento = "Instrument"}
        If format.ShowDialog() = DialogResult.Yes And Mid(args(0), 1, 4) = "USB:" Then
            ' UsbPort's driver object is shared, so this programs the controller that the line
            ' above opened.
            Dim usb As New CommLibrary.GenericComm.UsbPort
            usb.Program_EEPROM(format.SeriaNumeber, format.NomeStrumento, True)
        End If
        Strumento.ChiudiComunicazione()
    End Sub
End Module
