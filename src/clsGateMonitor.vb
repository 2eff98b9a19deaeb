''' <summary>
''' Keeps the last gate event in one shared clsStatus instance, which starts at RESET, the enum's
''' zero value; fromEvent overwrites it and logs it at INFO under GATE.
''' </summary>
Public Class clsGateMonitor

    Public Enum gateEvents
        RESET
        INIT
    End Enum

    Public Class clsStatus

        Public Shared instance As New clsStatus
        Public status As gateEvents

        ''' <summary>
        ''' Records the event as the gate status.
        ''' </summary>
        Public Sub fromEvent(ByVal e As gateEvents)
            status = e
            mySYS.log.addlog("Gate event " & e.ToString(), clsLog.Level.INFO, "GATE")
        End Sub

    End Class

End Class
