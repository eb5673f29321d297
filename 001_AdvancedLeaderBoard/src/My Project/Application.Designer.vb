Option Strict On
Option Explicit On

Namespace My

    'The Windows Forms application framework starts the program (StartupObject
    'AdvancedLeaderBoard.My.MyApplication) and shows AdvLdrBoard as its main form.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.AdvancedLeaderBoard.AdvLdrBoard
        End Sub
    End Class
End Namespace
