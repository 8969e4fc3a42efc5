''' <summary>
''' Shows a four-light indicator by colouring the backgrounds of four checkboxes according to a mode
''' chosen with SetLed. A timer started on load calls GestisciLed on every tick. That method redraws
''' only when crono.TimeoutExpired is true and then calls crono.Timeout(500), so crono, not the
''' timer interval, sets the step rate. A static counter cycling from 1 to 4 drives the blink and
''' rotation patterns.
''' </summary>
Public Class UserControlLed
    Public Enum LED_STATUS
        OFF = 0
        PULSE_ALL
        ROTATE
        ON_GREEN
        ON_RED
    End Enum
    ''' <summary>
    ''' Read only during a redraw, so a new mode shows at the next step, not at once.
    ''' </summary>
    Private stato_led As LED_STATUS

    Public Sub SetLed(ByVal stato_desiderato As LED_STATUS)
        On Error Resume Next
        stato_led = stato_desiderato
    End Sub


    Private Sub GestisciLed()
        On Error Resume Next
        ' Static locals keep their values between calls, so the timer object and the step counter
        ' last for the life of this control instance.
        Static crono As New CMyCrono
        Static sequenza As Integer = 1
        If crono.TimeoutExpired Then
            ' Each step starts from all white, so OFF, and any mode not matched below, leaves four
            ' white boxes.
            CheckBox1.BackColor = Color.White
            CheckBox2.BackColor = Color.White
            CheckBox3.BackColor = Color.White
            CheckBox4.BackColor = Color.White

            Select Case stato_led
                Case LED_STATUS.PULSE_ALL
                    ' Mod 2 is nonzero for 1 and 3, which converts to True, so the boxes are
                    ' yellow on odd steps and stay white on even steps, blinking at every redraw.
                    If sequenza Mod 2 Then
                        CheckBox1.BackColor = Color.Yellow
                        CheckBox2.BackColor = Color.Yellow
                        CheckBox3.BackColor = Color.Yellow
                        CheckBox4.BackColor = Color.Yellow
                    End If
                Case LED_STATUS.ROTATE
                    ' One box turns blue per step, moving 1, 2, 3, 4 and back to 1.
                    Select Case sequenza
                        Case 1
                            CheckBox1.BackColor = Color.SteelBlue
                        Case 2
                            CheckBox2.BackColor = Color.SteelBlue
                        Case 3
                            CheckBox3.BackColor = Color.SteelBlue
                        Case 4
                            CheckBox4.BackColor = Color.SteelBlue
                    End Select
                Case LED_STATUS.ON_GREEN
                    CheckBox1.BackColor = Color.Green
                    CheckBox2.BackColor = Color.Green
                    CheckBox3.BackColor = Color.Green
                    CheckBox4.BackColor = Color.Green
                Case LED_STATUS.ON_RED
                    CheckBox1.BackColor = Color.Red
                    CheckBox2.BackColor = Color.Red
                    CheckBox3.BackColor = Color.Red
                    CheckBox4.BackColor = Color.Red
            End Select

            ' One counter serves every mode, so switching mode continues from the current step.
            sequenza += 1
            If sequenza > 4 Then
                sequenza = 1
            End If
            crono.Timeout(500)
        End If


    End Sub

    Private Sub TimerLed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerLed.Tick
        ' Stopping the timer while GestisciLed runs means the next tick is counted from the end of
        ' this one.
        TimerLed.Enabled = False
        GestisciLed()
        TimerLed.Interval = 1
        TimerLed.Enabled = True
    End Sub

    Private Sub UserControlLed_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The first tick waits 100; TimerLed_Tick then sets 1 for every later tick.
        TimerLed.Interval = 100
        TimerLed.Enabled = True
    End Sub

End Class
