''' <summary>
''' Lets the user assign the next serial number to an instrument and record it in a serial list kept
''' as a local file and a server file. On load, both paths are read from the FileConfig settings
''' file and the last serial in each list is found. The list with the higher serial is shown, and
''' the next number is proposed. Button2 appends a line with the serial, name, date and location,
''' saves to both paths and closes with Yes, while Button1 saves the list unchanged and closes with
''' Cancel. The public fields are inputs read on load, and Button2 writes the built serial and name
''' back into SeriaNumeber and NomeStrumento.
''' </summary>
Public Class FFormatUSB
    Public NomeStrumento As String = ""
    Public SeriaNumeber As String = ""
    Public IDStrumento As Integer = 0
    Public FileConfig As String = ""

    ''' <summary>
    ''' These initializers run at construction, before a caller can set FileConfig, so the paths
    ''' actually used are the ones Load reads again.
    ''' </summary>
    Private FileLocale As String = TrovaNomeFile(FileConfig, "FileLocaleSN")
    Private FileServer As String = TrovaNomeFile(FileConfig, "FileServerSN")
    Private FileNuovoSuServer As Boolean

    Private Sub USBformat_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim UltimoNumeroSerial As Integer
        Dim UltimoNumeroSerialFS As Integer
        FileLocale = TrovaNomeFile(FileConfig, "FileLocaleSN")
        FileServer = TrovaNomeFile(FileConfig, "FileServerSN")
        UltimoNumeroSerial = TrovaUltimoSN(FileLocale)
        UltimoNumeroSerialFS = TrovaUltimoSN(FileServer)
        Dim ok As Boolean = True

        If FileLocale = "" And FileServer = "" Then
            MsgBox("Il file " & FileConfig & " non contiene le voci ""FileLocaleSN"" o ""FileServerSN"" e di conseguenza non posso trovare il file con l'elenco dei numeri di serie", MsgBoxStyle.Critical)
        End If
        If ok Then
            ' A tie, or two unreadable lists that both give 0, keeps the local list; if the chosen
            ' path is empty, nothing is loaded and TextBox1 stays blank.
            FileNuovoSuServer = (UltimoNumeroSerialFS > UltimoNumeroSerial)
            If FileNuovoSuServer Then
                If FileServer <> "" Then
                    RichTextBox1.LoadFile(FileServer)
                    TextBox1.Text = CStr(UltimoNumeroSerialFS + 1)
                End If
            Else
                If FileLocale <> "" Then
                    RichTextBox1.LoadFile(FileLocale)
                    TextBox1.Text = CStr(UltimoNumeroSerial + 1)
                End If
            End If
            RichTextBox1.Select(RichTextBox1.TextLength, 0)

            TextBox2.Text = NomeStrumento
            TextBox3.Text = "Magazzino"
        End If
        If Not ok Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Returns the number from the last line holding "MR", compared without case, or 0 if the file
    ''' cannot be opened or has no such line; both loop branches keep the same line, so the later
    ''' match always wins.
    ''' </summary>
    Private Function TrovaUltimoSN(ByVal NomeFile As String) As Integer
        Dim stline As String
        Dim LastSerialNumberLine As String = ""
        Dim LastSerialNumber As Long = 0
        Dim LastSerialNumberString As String
        Dim Posizione As Integer
        Dim OK As Boolean = True
        Try
            ' File number 1 is also used by TrovaNomeFile; the calls run one after another and
            ' each closes it before returning.
            FileOpen(1, NomeFile, OpenMode.Input)
        Catch ex As Exception
            OK = False
        End Try

        If OK Then
            While Not EOF(1)
                stline = LineInput(1)
                If InStr(stline, "\par MR", CompareMethod.Text) Then
                    LastSerialNumberLine = stline
                ElseIf InStr(stline, "MR", CompareMethod.Text) Then
                    LastSerialNumberLine = stline
                End If
            End While
            FileClose(1)
            Posizione = InStr(LastSerialNumberLine, "MR", CompareMethod.Text)
            If Posizione <> 0 Then
                ' For the line "MR300042  ABC", "MR" is at 1, Mid takes six characters from
                ' position 4, giving "00042 ", and Val turns that into 42.
                LastSerialNumberString = Mid(LastSerialNumberLine, Posizione + 3, 6)
                LastSerialNumber = Val(LastSerialNumberString)
            End If
        End If
        Return LastSerialNumber
    End Function

    ''' <summary>
    ''' Returns the trimmed text after "=" on the first line that starts with ID, compared without
    ''' case, or an empty string when the file cannot be opened or no line matches; "FileLocaleSN =
    ''' serie.rtf" gives "serie.rtf".
    ''' </summary>
    Private Function TrovaNomeFile(ByVal NomeFile As String, ByVal ID As String) As String
        Dim stline As String = ""
        Dim PosIniText As Integer = 0
        Dim OK As Boolean = True
        Try
            FileOpen(1, NomeFile, OpenMode.Input)
        Catch ex As Exception
            OK = False
        End Try
        If OK Then
            While Not EOF(1)
                stline = LineInput(1)
                If InStr(stline, ID, CompareMethod.Text) = 1 Then
                    PosIniText = InStr(Len(ID) + 1, stline, "=", CompareMethod.Text)
                    If PosIniText <> 0 Then
                        Exit While
                    End If
                End If
            End While
            FileClose(1)
        End If
        ' When no line matched, stline still holds the last line read, so only PosIniText decides
        ' the result.
        If PosIniText Then
            TrovaNomeFile = Trim(Mid(stline, PosIniText + 1))
        Else
            TrovaNomeFile = ""
        End If
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If SalvaFile() Then
            ' Cancel is returned even after a successful save, since no serial was added.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        Else
            MsgBox("Non è stato possibile salvare il file " & FileLocale, MsgBoxStyle.Exclamation)

        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Val reads the leading digits and gives 0 for text that does not start with a number.
        Dim NumeroSerial As Integer = CInt(Val(TextBox1.Text))
        ' Format pads to five digits, so 42 becomes "00042", and with IDStrumento 3 the serial is
        ' "MR300042".
        SeriaNumeber = "MR" & CStr(IDStrumento) & Format(NumeroSerial, "00000")
        NomeStrumento = TextBox2.Text
        Dim Fine As Integer = RichTextBox1.TextLength
        ' The name is padded to 20 columns so the dates line up: "ABC" gets 17 spaces, and a name
        ' of 20 characters or more gets none.
        RichTextBox1.AppendText(SeriaNumeber & "  " & NomeStrumento & Space(Math.Max(0, 20 - Len(NomeStrumento))) & Format(Now, "dd/MM/yyyy") & "  " & TextBox3.Text & ControlChars.CrLf)
        If SalvaFile() Then
            Me.DialogResult = DialogResult.Yes
            Me.Close()
        Else
            MsgBox("Non è stato possibile salvare il file " & FileLocale, MsgBoxStyle.Exclamation)
            ' The line is taken out again, so that a retry does not add it twice.
            RichTextBox1.Select(Fine, RichTextBox1.TextLength - Fine)
            RichTextBox1.SelectedText = ""
            If FileLocale = "" And FileServer = "" Then
                Me.DialogResult = DialogResult.Yes
            End If
        End If

    End Sub

    Private Function SalvaFile() As Boolean
        Dim OK As Boolean = True
        Try
            RichTextBox1.SaveFile(FileLocale)
        Catch ex As Exception
            OK = False
        End Try
        Try
            RichTextBox1.SaveFile(FileServer)
            If FileLocale = "" Then OK = True
        Catch ex As Exception
        End Try
        ' The local save decides the result, and a server save failure is ignored; with no local
        ' file configured, the server save decides.
        Return OK
    End Function
End Class
