Option Strict On
Option Explicit On

Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
            ' FormStart ends the process with End, so it and the forms it owns are never disposed;
            ' disposed here, before the finalizers run at exit, they release the owned forms in order.
            AddHandler Global.System.AppDomain.CurrentDomain.ProcessExit, Sub() If MainForm IsNot Nothing Then MainForm.Dispose()
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.TeldeNor.FormStart
        End Sub
    End Class
End Namespace
