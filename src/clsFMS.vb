' Polls the ProSim737 XML interface for the FMS route page and turns each reply into an FMSLeg of
' origin, destination, flight number, route and cruise level. Each service tick runs ServiceTask,
' which calls getFMS and then moves Info between FAIL, WARN and OK. Gate monitor events fire only
' when that status changes or the leg changes. The ACARS current flight is filled from the first
' configured leg. FMSLeg also estimates leg distance and duration from airport coordinates, and
' the remaining distance from the aircraft position.
Option Compare Text

Imports System.Xml

Public Class clsFMS
    Inherits ProSimUtilsCore.ProSimUtilsService


    ''' <summary>
    ''' The leg last accepted by doFMSTask. It is replaced only when the status is not OK or the
    ''' origin, destination or flight number differ.
    ''' </summary>
    Public leg As FMSLeg
    ''' <summary>
    ''' Updated only when the XML reply has a tailnumber element, so a reply without one keeps the
    ''' previous value.
    ''' </summary>
    Public TailNumber As String = ""
    ''' <summary>
    ''' Shared status for the service. Its message holds either the leg summary or the reason the
    ''' FMS is not usable.
    ''' </summary>
    Public Info As _INFO = Nothing

#Region "ProSimUtilsService"
    Private Shared logTitle As String = "FMS"
    Public Sub New()


        ' Starts as FAIL, so the first failed poll does not fire a RESET, while the first good
        ' poll takes the OK path and fires INIT.
        Info.status = STATUS.FAIL

        leg = New FMSLeg
        Me.load(logTitle, 5)

        ' The service timer is started only if the ProSim connection has not already failed.
        If mySYS.prosim.Info.status <> STATUS.FAIL Then Me.start()


    End Sub


#End Region


#Region "Data functions"

    ''' <summary>
    ''' Reads the FMS leg and the tail number from the simulator's XML interface.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Function getFMS() As FMSLeg
        Dim url As String = "http://" & mySYS.config.hv("ProSim737.IPAddress") & ":" & mySYS.config.hv("ProSim737.Port") & "/xml?query=fms"
        Try
            Dim xmlDoc = New XmlDocument()
            ' With no resolver, the document does not fetch DTDs or other external resources named
            ' in the reply.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(url)


            Dim origin, dest, flightNo, route, cruiseLevel As String
            Dim xmlNodeList As XmlNodeList

            xmlNodeList = xmlDoc.GetElementsByTagName("origin")
            ' A missing origin, destination, flightNumber or cruiseLevel element makes the indexed
            ' item Nothing. Reading it throws, so the whole poll returns Nothing.
            origin = xmlNodeList(0).InnerXml


            xmlNodeList = xmlDoc.GetElementsByTagName("destination")
            dest = xmlNodeList(0).InnerXml

            xmlNodeList = xmlDoc.GetElementsByTagName("flightNumber")
            flightNo = xmlNodeList(0).InnerXml

            xmlNodeList = xmlDoc.GetElementsByTagName("tailnumber")
            If xmlNodeList.Count > 0 Then TailNumber = xmlNodeList(0).InnerXml

            xmlNodeList = xmlDoc.GetElementsByTagName("cruiseLevel")
            ' The text is in feet and is divided by 100 to give a flight level, for example
            ' "23000" becomes "230". Empty text, a level not yet entered, stays empty. Other
            ' non-numeric text throws, and getFMS then returns Nothing.
            cruiseLevel = xmlNodeList(0).InnerText
            ' <cruiseLevel type="integer" unit="ft">230</cruiseLevel>
            If cruiseLevel <> "" Then cruiseLevel = cruiseLevel / 100


            xmlNodeList = xmlDoc.GetElementsByTagName("flightplan")
            route = ""
            If xmlNodeList.Count > 0 Then
                route = xmlNodeList(0).InnerXml.Trim


                ' DZAA CEV DAGD6A DAGDO
                ' we also need to remove the origin and destination from the flight plan
                ' The origin's characters are dropped when the first token is the origin. For
                ' origin DZAA, "DZAA CEV DAGD6A DAGDO" becomes "CEV DAGD6A DAGDO". Option Compare
                ' Text makes the match case-insensitive.
                If route.Split(" "c)(0) = origin Then route = route.Substring(origin.Length).Trim

                ' FOR DZAA BMT BMTD6A BMTDO
                ' we also need to remove the final destination from the end of the route.
                If route.Length >= 4 AndAlso route.Substring(route.Length - 4) = dest Then route = Strings.Left(route, route.Length - 4).Trim


            End If


            Dim nextleg As New FMSLeg
            ' The calculate flag is False, so distance and time are not computed on every poll.
            ' doFMSTask calls init only when it accepts a new leg.
            nextleg.set(origin, dest, flightNo, route, cruiseLevel, False)

            ' update the log/route information
            If mySYS.prosim.Info.status <> STATUS.FAIL Then
                ' The flight record is filled from nextleg once it is configured, and only while
                ' isLoaded is false, so it is written once per flight.
                With mySYS.ACARS.currentFlight
                    If Not .isLoaded AndAlso nextleg.isOK Then
                        .Origin = nextleg.origin
                        .Destination = nextleg.Destination
                        .FlightNumber = nextleg.FlightNumber
                        .TailNumber = mySYS.FMS.TailNumber
                        .Route = nextleg.Route

                        .isLoaded = True
                    End If
                End With
            End If

            Return nextleg

        Catch ex As Exception
            ' A failed request or a malformed reply ends up here. doFMSTask treats the Nothing
            ' result as NOT CONNECTED.
            mySYS.log.addlog("Could not load: " & url & vbCrLf & ex.ToString(), clsLog.Level.ERROR, logTitle)
            Return Nothing
        End Try


    End Function

    Sub resetFMS()

        ' Sends the resetFms query to the same host and port that getFMS polls.
        getHTML(String.Format("http://{0}:{1}/xml?query=resetFms", mySYS.config.hv("ProSim737.IPAddress"), mySYS.config.hv("ProSim737.Port")), True)

    End Sub

#End Region

#Region "service timer task"

    Public Overrides Sub ServiceTask()
        ' When the simulator is not running, the service stops itself through disconnectFMS.
        If mySYS.prosim.isRunning Then
            doFMSTask()
        Else
            disconnectFMS()
        End If
    End Sub

    Sub doFMSTask()

        Try

            Dim nextleg As FMSLeg = getFMS()
            ' Each branch fires its gate event only on the transition into FAIL or WARN, so
            ' repeated bad polls do not send RESET again on every tick.
            If IsNothing(nextleg) Then
                If Info.status <> STATUS.FAIL Then
                    Info.status = STATUS.FAIL
                    Info.message = "NOT CONNECTED"
                    clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.RESET)
                End If
                Exit Sub
            End If

            ' The RTE page is treated as configured only when origin, destination and flight
            ' number are all non-empty. The route may still be empty.
            If Not nextleg.isOK Then
                If Info.status <> STATUS.WARN Then
                    Info.status = STATUS.WARN
                    Info.message = "RTE PAGE" & vbCrLf & "NOT CONFIGURED"
                    clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.RESET)
                End If
                Exit Sub
            End If

            ' isEquals compares only origin, destination and flight number. Changes to the route
            ' or cruise level alone do not re-initialise the leg or fire INIT.
            If Info.status <> STATUS.OK Or Not Me.leg.isEquals(nextleg) Then
                Me.leg = nextleg
                ' init must run before updateInfoMessage, because the debug log there reads
                ' legDistance and legTime.
                Me.leg.init()
                Me.updateInfoMessage(leg.origin, leg.Destination, leg.FlightNumber, TailNumber)
                clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.INIT)
            End If
            Info.status = STATUS.OK
            Exit Sub

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString(), clsLog.Level.FATAL, logTitle)
            ' An exception here sets FAIL but keeps the old message and fires no RESET.
            Info.status = STATUS.FAIL
        End Try

    End Sub

    Sub disconnectFMS()
        Me.Info.status = STATUS.FAIL
        Me.Info.message = "PROSIM NOT RUNNING"
        clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.RESET)
        ' Stops the service timer. connectFMS is the matching path that resets the gate monitor
        ' and starts it again.
        Me.stop()
    End Sub
    Sub connectFMS()
        clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.RESET)
        Me.start()
    End Sub

#End Region

#Region "info class"
    ''' <summary>
    ''' The TailNumber parameter shadows the field of the same name. doFMSTask passes the field in.
    ''' </summary>
    Private Sub updateInfoMessage(ByVal Origin As String, ByVal Dest As String, ByVal FlightNumber As String, ByVal TailNumber As String)


        mySYS.log.addlog("Origin: [" & Origin & "] Dest: [" & Dest & "] FlightNo: [" & FlightNumber & "] TailNumber: [" & TailNumber & "]", clsLog.Level.INFO, logTitle)
        mySYS.log.addlog(String.Format("Distance [{0} NM] Time [{1} MIN ({2})]", leg.legDistance, leg.legTime, myUtils.TimeUtils.dhms(leg.legTime)), clsLog.Level.DEBUG, logTitle)

        Dim msg As String = ""
        msg &= "Origin: " & Origin & vbCrLf
        msg &= "Dest: " & Dest & vbCrLf
        msg &= "FlightNo: " & FlightNumber & vbCrLf
        ' The message has four lines, and the last one has no trailing line break.
        msg &= "TailNumber: " & TailNumber

        Info.message = msg

    End Sub


    Structure _INFO
        Public status As mdlUtils.STATUS
        Public message As String
        ''' <summary>
        ''' Appending to an empty string turns a Nothing message into "" rather than Nothing.
        ''' </summary>
        Public Function lblStatus() As String
            Try
                Dim str = ""
                str &= Me.message
                Return str
            Catch ex As Exception
                handleException(ex, logTitle, "info.lblStatus")
                Return "ERROR"

            End Try
        End Function
    End Structure

#End Region

#Region "FMS leg class"

    ''' <summary>
    ''' Holds one flight leg. set and reset fill and clear the text fields. init derives the leg
    ''' distance and then the duration, and distance2go must run before time2go to refresh the
    ''' remaining distance.
    ''' </summary>
    Public Class FMSLeg

        Private Event statusChanged()

        Private _origin As String = ""
        Private _destination As String = ""
        Private _flightNumber As String = ""
        Private _route As String = ""
        Private _cruiseLevel As String = ""
        Private _legdistance As Integer
        Private _legtime As Integer
        ''' <summary>
        ''' Written only by distance2go, and read by time2go.
        ''' </summary>
        Private _distance2go As Integer

        Public ReadOnly Property origin As String
            Get
                Return _origin
            End Get
        End Property
        Public ReadOnly Property Destination As String
            Get
                Return _destination
            End Get
        End Property


        Public ReadOnly Property FlightNumber As String
            Get
                Return _flightNumber
            End Get
        End Property

        Public ReadOnly Property Route As String
            Get
                Return _route
            End Get
        End Property

        Public ReadOnly Property CruiseLevel As String
            Get
                Return _cruiseLevel
            End Get
        End Property

        Public ReadOnly Property legDistance As Integer
            Get
                Return _legdistance
            End Get
        End Property

        Public ReadOnly Property legTime As Integer
            Get
                Return _legtime
            End Get
        End Property

        Sub New()

        End Sub

        Public Sub [set](ByVal Origin As String,
                                ByVal Destination As String,
                                ByVal FlightNumber As String,
                                ByVal Route As String,
                                ByVal CruiseLevel As String,
                        Optional ByVal calculate As Boolean = False)
            ' Clearing first means that set leaves no value from an earlier leg in the text
            ' fields, the leg distance or the remaining distance.
            Me.reset()
            _origin = Origin
            _destination = Destination
            _flightNumber = FlightNumber
            _route = Route
            _cruiseLevel = CruiseLevel
            If calculate Then Me.init()
        End Sub

        Public Sub reset()

            _origin = ""
            _destination = ""
            _flightNumber = ""
            _route = ""
            _cruiseLevel = ""
            ' Nothing assigned to an Integer stores 0.
            _legdistance = Nothing
            _distance2go = 0
        End Sub

        ''' <summary>
        ''' this function will calculate the distance and the duration of the leg
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub init()

            ' calculate distance and time of the flight
            Me.calculate()
            Me.calculateDuration()

        End Sub

        ''' <summary>
        ''' This function will calculate the Flight duration approximatively and set the _legtime value
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub calculateDuration()

            Try
                Dim cweight = 0
                Dim minutes, speed As Integer

                ' Uses 400 kt for legs over 200 NM and 350 kt otherwise. For example, 500 NM / 400
                ' = 1.25 h, which gives 60 + 15 = 75 minutes. 100 NM / 350 = 0.286 h, which gives
                ' 0 + CInt(17.1) = 17 minutes.
                If _legdistance > 200 Then speed = 400 Else speed = 350

                Dim AvgTime = _legdistance / speed
                minutes = CInt(System.Math.Truncate(AvgTime) * 60)
                ' The fractional hour is converted to minutes and rounded by CInt, so the result
                ' is whole minutes.
                minutes = minutes + CInt((AvgTime - System.Math.Truncate(AvgTime)) * 60)
                ' cweight is always 0 here, so the stored time is just the computed minutes.
                Me._legtime = minutes + cweight

            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog.Level.DEBUG, logTitle)
                Me._legtime = 0
            End Try

        End Sub

        Public Function time2go() As Integer
            Try
                Dim minutes, speed As Integer
                ' The speed is chosen from the whole leg distance, not the remaining distance, so
                ' the same speed is used for the whole flight.
                If _legdistance > 200 Then speed = 400 Else speed = 350

                ' Uses the value cached by the last distance2go call. The estimate is only as
                ' current as that call.
                Dim AvgTime = Me._distance2go / speed
                minutes = CInt(System.Math.Truncate(AvgTime) * 60)
                minutes = minutes + CInt((AvgTime - System.Math.Truncate(AvgTime)) * 60)
                Return minutes
            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog.Level.DEBUG, logTitle)
                ' Nothing returned as Integer gives 0.
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' This function will calculate the distance in NM between origin and dest airports
        ''' and store the result into _legdistance
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub calculate()

            Try
                Dim d As myUtils.GeoUtils.Coordinates
                Dim dist As Integer
                Dim o As myUtils.GeoUtils.Coordinates = myUtils.GeoUtils.getCoordinates(Me.origin)
                d = myUtils.GeoUtils.getCoordinates(Me.Destination)


                ' The great-circle distance is rounded to whole nautical miles. If either airport
                ' lookup fails, the catch sets the distance to 0, which later gives a duration of
                ' 0.
                dist = CInt(myUtils.GeoUtils.distance(o.lat, o.lon, d.lat, d.lon, myUtils.GeoUtils.DistanceUnit.NM))
                Me._legdistance = dist
            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog.Level.DEBUG, logTitle)
                Me._legdistance = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Return the distance + adjustment as int value
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function distance2go() As Integer
            Dim dest As myUtils.GeoUtils.Coordinates
            Dim dist As Integer
            Try

                ' With no destination, the distance is measured to latitude 0, longitude 0.
                If Me.Destination = "" Then
                    dest = Nothing
                    dest.lat = 0
                    dest.lon = 0
                Else
                    dest = myUtils.GeoUtils.getCoordinates(Me.Destination)
                End If


                ' The aircraft position is read from the ProSim data refs for latitude and
                ' longitude on each call.
                dist = CInt(myUtils.GeoUtils.distance(mySYS.prosim.airDataRefs("aircraft.latitude").value, mySYS.prosim.airDataRefs("aircraft.longitude").value, dest.lat, dest.lon, myUtils.GeoUtils.DistanceUnit.NM))

                Me._distance2go = dist

                Return Me._distance2go
            Catch ex As Exception
                ' On any failure, the cached remaining distance and the return value both become
                ' 0.
                Me._distance2go = Nothing
                Return Me._distance2go
            End Try
        End Function
        ''' <summary>
        ''' this function compare on object with another and return true if all the properties are identicals
        ''' </summary>
        ''' <param name="leg">the leg to compare</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function isEquals(ByRef leg As FMSLeg) As Boolean
            Try

                ' Equality is the concatenated origin, destination and flight number. Under Option
                ' Compare Text the match is case-insensitive. A Nothing argument throws and
                ' returns False.
                If leg.ToString = Me.ToString Then Return True
                Return False

            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog.Level.DEBUG, logTitle)
                Return False
            End Try
        End Function
        Public Function isOK() As Boolean

            ' Uses Or, so all three fields are tested. Any empty field means the leg is not
            ' configured.
            If Me._origin = "" Or Me._destination = "" Or Me.FlightNumber = "" Then
                Return False
            End If
            Return True
        End Function
        Public Overrides Function ToString() As String
            ' Serves as the leg's identity for isEquals.
            Return _origin & _destination & _flightNumber
        End Function

    End Class

#End Region

End Class
