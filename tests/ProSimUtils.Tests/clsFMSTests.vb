Imports Xunit

''' <summary>
''' The program set up as Sub Main does, against the ProSim737 stand-in on a free port; each test drives ServiceTask.
''' </summary>
Public Class clsFMSTests
    Implements IDisposable

    Private ReadOnly port As Integer
    Private ReadOnly sim As ProSim737.ProSim737

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        sim = New ProSim737.ProSim737(IO.Path.Combine(AppContext.BaseDirectory, "route.xml"))
        sim.start(port)
        mySYS.config = New clsConfig
        ' The port is overridden before init because clsProSim.New polls at once with these
        ' settings; the IP address still comes from ProSimUtils.ini.
        mySYS.config.hv("ProSim737.Port") = port.ToString()
        mySYS.init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mySYS.FMS.stop()
        mySYS.prosim.stop()
        ' So that the next test's clsProSim.New does not start this FMS again.
        mySYS.FMS = Nothing
        sim.stop()
    End Sub

    Private ReadOnly Property gate As clsGateMonitor.gateEvents
        Get
            ' This shared instance is not reset between tests, so a test can see the status a
            ' previous test left behind.
            Return clsGateMonitor.clsStatus.instance.status
        End Get
    End Property

    <Fact>
    Public Sub RouteGivesLegAndInit()
        ' The flight record waits for a configured route page, then takes the leg read.
        sim.fms("flightNumber") = ""
        mySYS.FMS.ServiceTask()
        ' With an empty flight number the flight record stays unloaded.
        Assert.False(mySYS.ACARS.currentFlight.isLoaded)
        sim.fms("flightNumber") = "AF1080"
        mySYS.FMS.ServiceTask()
        Dim fms = mySYS.FMS
        Assert.Equal("LFPG EGLL AF1080 F-GKXA OPALE UL610 BIG", String.Join(" ", mySYS.ACARS.currentFlight.Origin, mySYS.ACARS.currentFlight.Destination, mySYS.ACARS.currentFlight.FlightNumber, mySYS.ACARS.currentFlight.TailNumber, mySYS.ACARS.currentFlight.Route))
        Assert.Equal(STATUS.OK, fms.Info.status)
        Assert.Equal("Origin: LFPG" & vbCrLf & "Dest: EGLL" & vbCrLf & "FlightNo: AF1080" & vbCrLf & "TailNumber: F-GKXA", fms.Info.lblStatus())
        Assert.Equal("OPALE UL610 BIG", fms.leg.Route)
        Assert.Equal("230", fms.leg.CruiseLevel)
        Assert.Equal(187, fms.leg.legDistance)
        Assert.Equal(32, fms.leg.legTime)
        Assert.Equal(clsGateMonitor.gateEvents.INIT, gate)

        ' A changed route alone keeps the leg; a changed flight number makes a new one.
        sim.fms("flightplan") = "LFPG ABB EGLL"
        fms.ServiceTask()
        Assert.Equal("OPALE UL610 BIG", fms.leg.Route)
        sim.fms("flightNumber") = "AF1081"
        fms.ServiceTask()
        Assert.Equal("ABB", fms.leg.Route)
    End Sub

    <Fact>
    Public Sub ResetFMSGivesRouteNotConfigured()
        ' The first poll brings the gate to INIT, so the RESET asserted below comes from the reset
        ' and not from the state a previous test left.
        mySYS.FMS.ServiceTask()
        mySYS.FMS.resetFMS()
        mySYS.FMS.ServiceTask()
        Assert.Equal(STATUS.WARN, mySYS.FMS.Info.status)
        Assert.Equal("RTE PAGE" & vbCrLf & "NOT CONFIGURED", mySYS.FMS.Info.message)
        Assert.Equal(clsGateMonitor.gateEvents.RESET, gate)
    End Sub

    <Fact>
    Public Sub AnswerWithoutFlightNumberIsNotConnected()
        mySYS.FMS.ServiceTask()
        ' Removing the key drops the element from the answer, which gives FAIL here, unlike the
        ' empty value in RouteGivesLegAndInit, which only leaves the record unloaded.
        sim.fms.Remove("flightNumber")
        mySYS.FMS.ServiceTask()
        Assert.Equal(STATUS.FAIL, mySYS.FMS.Info.status)
        Assert.Equal("NOT CONNECTED", mySYS.FMS.Info.message)
        Assert.Equal(clsGateMonitor.gateEvents.RESET, gate)
    End Sub

    <Fact>
    Public Sub SimulatorGoneStopsAndBackRestarts()
        sim.stop()
        ' prosim polls first so that its isRunning is False before the FMS poll reads it.
        mySYS.prosim.ServiceTask()
        mySYS.FMS.ServiceTask()
        Assert.Equal("PROSIM NOT RUNNING", mySYS.FMS.Info.message)

        sim.start(port)
        ' This poll switches isRunning from False to True while mySYS.FMS is set, so clsProSim
        ' calls connectFMS.
        mySYS.prosim.ServiceTask()
        ' Only the restarted timer (every 5 s) can bring the leg in.
        Dim deadline = Now.AddSeconds(12)
        ' 12 seconds allow two 5-second timer periods plus slack, checked every 100 ms.
        While mySYS.FMS.Info.status <> STATUS.OK And Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Equal(STATUS.OK, mySYS.FMS.Info.status)
    End Sub

    <Fact>
    Public Sub Distance2goFromAircraftPosition()
        sim.aircraft("latitude") = "50.5"
        sim.aircraft("longitude") = "1.0"
        ' prosim polls before the FMS so that airDataRefs holds the new aircraft.latitude and
        ' aircraft.longitude when the FMS poll runs.
        mySYS.prosim.ServiceTask()
        mySYS.FMS.ServiceTask()
        Assert.Equal(80, mySYS.FMS.leg.distance2go())
        Assert.Equal(14, mySYS.FMS.leg.time2go())
    End Sub

    <Fact>
    Public Sub UnknownAirportGivesNoDistance()
        ' getCoordinates throws for a code missing from airports.csv, yet the poll is expected to
        ' stay OK with a zero leg distance and time.
        sim.fms("destination") = "ZZZZ"
        mySYS.FMS.ServiceTask()
        Assert.Equal(STATUS.OK, mySYS.FMS.Info.status)
        Assert.Equal(0, mySYS.FMS.leg.legDistance)
        Assert.Equal(0, mySYS.FMS.leg.legTime)
    End Sub

End Class
