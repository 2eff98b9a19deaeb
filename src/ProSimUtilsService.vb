Namespace ProSimUtilsCore

    ''' <summary>
    ''' A service whose ServiceTask runs on a timer, every given seconds while it is started.
    ''' </summary>
    Public MustInherit Class ProSimUtilsService

        Private WithEvents timer As New System.Timers.Timer

        Public Sub load(ByVal title As String, ByVal seconds As Integer)
            timer.Interval = seconds * 1000
            mySYS.log.addlog("Service every " & seconds & " s", clsLog.Level.DEBUG, title)
        End Sub

        Public Sub start()
            timer.Start()
        End Sub

        Public Sub [stop]()
            timer.Stop()
        End Sub

        Public MustOverride Sub ServiceTask()

        Private Sub timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer.Elapsed
            ServiceTask()
        End Sub

    End Class

End Namespace
