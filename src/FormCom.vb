' Lets the user pick one of the serial ports the system reports and returns its number to the
' caller. ApriForm seeds the selection, shows the form modally and writes the number back through
' its ByRef argument after the form closes. Only the OK button sets the OK result and a new
' number, so any other close reports Cancel and leaves the caller's value unchanged.
Imports System.IO.Ports


Public Class FormCom
    Private selected_port_number As Integer
    Private port_number() As Integer
    Private bottone_premuto As DialogResult

    ''' <summary>
    ''' If showing the form throws, the argument keeps its incoming value and the result is Cancel.
    ''' </summary>
    Public Function ApriForm(ByRef port_number As Integer) As DialogResult
        Try
            Me.selected_port_number = port_number
            Me.bottone_premuto = DialogResult.Cancel
            Me.ShowDialog()
            port_number = Me.selected_port_number

            Return Me.bottone_premuto

        Catch ex As Exception
            log.Ex("ApriForm", ex)
        End Try
        Return DialogResult.Cancel

    End Function


    ''' <summary>
    ''' The form disposes itself when it closes, so each instance serves a single ApriForm call.
    ''' </summary>
    Private Sub FormCom_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    Private Sub FormCom_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' If translation fails, the buttons keep their designer text.
        Try
            Me.ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
            Me.ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.TUTTO_MAIUSCOLO)
        Catch ex As Exception

        End Try

        Try
            Me.ButtonOk.Enabled = False
            Dim pnames() As String = SerialPort.GetPortNames

            Me.ComboBoxCom.Items.Clear()

            Dim s As String
            Dim count As Integer

            For Each s In pnames
                Me.ComboBoxCom.Items.Add(s)
                ' A stored number of 0 or less preselects nothing; with 3 and ports COM1, COM3
                ' listed, index 1 is selected.
                If Me.selected_port_number > 0 Then
                    If s = "COM" & Me.selected_port_number Then
                        Me.ComboBoxCom.SelectedIndex = count
                    End If
                End If
                count = count + 1
            Next

            ' OK stays disabled when no port is listed; if ports are listed but none is selected,
            ' OK is enabled but its handler does nothing.
            If count > 0 Then
                Me.ButtonOk.Enabled = True
            End If


        Catch ex As Exception

        End Try
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click

        If Me.ComboBoxCom.SelectedIndex < 0 Then Exit Sub

        Dim nome_porta As String = Me.ComboBoxCom.Text

        ' The digits of the port name give its number: "COM12" gives 12, "/dev/ttyS0" gives 0. A
        ' name with no digits has no number, and the dialog stays open.
        If EstraiNumeri(nome_porta) = "" Then Exit Sub
        Me.selected_port_number = CInt(EstraiNumeri(nome_porta))

        Me.bottone_premuto = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonAnnulla_Click(sender As Object, e As EventArgs) Handles ButtonAnnulla.Click
        Me.bottone_premuto = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
