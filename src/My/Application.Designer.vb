Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        ' The first command-line argument picks the window: "fans" opens the fan-mood tracker,
        ' anything else the celebration replay.
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            If Me.CommandLineArgs.Count > 0 AndAlso Me.CommandLineArgs(0) = "fans" Then
                Me.MainForm = New Global.FanResponse.FanResponseController()
            Else
                ' The replay window loads its avatars now and plays one replay once it is shown.
                Dim replay As New Global.CelebrationReplay.CelebrationReplayForm()
                replay.BeginLoadingAvatars()
                AddHandler replay.Shown, Sub(sender, e) replay.TriggerReplay()
                Me.MainForm = replay
            End If
        End Sub
    End Class
End Namespace
