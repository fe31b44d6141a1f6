' Shows a dialog that fills a list with four jog-direction choices when it loads. OK copies the
' chosen text into Porta and closes with an OK result, while Cancel closes with a Cancel result.
' CreaListaStrumenti lists serial port names with COM ports in numeric order.
Imports System.IO.Ports.SerialPort
Public Class FSettings
    Public Porta As String

    Private Sub Preferenze_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lstPulsantiJog.Items.Clear()
        lstPulsantiJog.Items.Add("Down = forward / Up = beckward")
        lstPulsantiJog.Items.Add("Up = forward / Down = beckward")
        lstPulsantiJog.Items.Add("Right = forward / Left = beckward")
        lstPulsantiJog.Items.Add("Left = forward / Right = beckward")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' The caller reads Porta after the dialog returns OK.
        Porta = CStr(lstPulsantiJog.SelectedItem)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CreaListaStrumenti()
        Dim arrPorte() As String
        Dim strPorta As String
        Dim i As Integer

        ' Sorting is on only while items are added, so padded prefixes order COM ports
        ' numerically, with COM3 before COM10.
        lstPulsantiJog.Sorted = True
        arrPorte = GetPortNames()
        For Each strPorta In arrPorte
            If Len(strPorta) > 3 Then
                If Mid(strPorta, 1, 3).ToUpper = "COM" Then
                    ' "COM3" becomes "[00003]COM3": Val("3") is 3, padded to five digits inside
                    ' brackets.
                    lstPulsantiJog.Items.Add(Format(Val(Mid(strPorta, 4)), "[00000]") & strPorta)
                Else
                    lstPulsantiJog.Items.Add(strPorta)

                End If
            Else
                lstPulsantiJog.Items.Add(strPorta)

            End If
        Next
        ' Sorting is turned off first so the items rewritten below keep their order.
        lstPulsantiJog.Sorted = False
        For i = 0 To lstPulsantiJog.Items.Count - 1
            If Len((lstPulsantiJog.Items(i))) > 10 Then
                ' A bracket at positions 1 and 7 marks an added prefix; Mid from 8 returns "COM3".
                If Mid(lstPulsantiJog.Items(i), 1, 1) = "[" And Mid(lstPulsantiJog.Items(i), 7, 1) = "]" Then
                    lstPulsantiJog.Items(i) = Mid(lstPulsantiJog.Items(i), 8)
                End If
            End If
        Next i

    End Sub
#Region " S and AS "
    Private WithEvents Socket As System.Net.Sockets.Socket

#End Region
End Class
