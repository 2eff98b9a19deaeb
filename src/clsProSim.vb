''' <summary>
''' The connection to the simulator: polls its XML gateway with query=aircraft.
''' </summary>
Public Class clsProSim
    Inherits ProSimUtilsCore.ProSimUtilsService

    Public Class DataRef
        Public value As Double
    End Class

    Public isRunning As Boolean
    Public Info As clsFMS._INFO
    ''' <summary>
    ''' Keys are "aircraft." plus each element name; entries are overwritten on each poll but never
    ''' removed.
    ''' </summary>
    Public airDataRefs As New Dictionary(Of String, DataRef)

    Public Sub New()
        Me.load("ProSim", 5)
        ' Polls once before the timer starts, so isRunning and Info.status are set without waiting
        ' 5 seconds.
        ServiceTask()
        Me.start()
    End Sub

    Public Overrides Sub ServiceTask()
        ' The earlier state lets connectFMS run only when a poll finds the simulator back after it
        ' was down.
        Dim wasRunning = isRunning
        Try
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load("http://" & mySYS.config.hv("ProSim737.IPAddress") & ":" & mySYS.config.hv("ProSim737.Port") & "/xml?query=aircraft")
            For Each node As Xml.XmlNode In xmlDoc.GetElementsByTagName("answer")(0).ChildNodes
                airDataRefs("aircraft." & node.Name) = New DataRef With {.value = Val(node.InnerText)}
            Next
            isRunning = True
            Info.status = STATUS.OK
        Catch ex As Exception
            isRunning = False
            Info.status = STATUS.FAIL
        End Try
        ' On the first poll from New, mySYS.FMS is still Nothing, because init creates it after
        ' this object.
        If isRunning And Not wasRunning And mySYS.FMS IsNot Nothing Then mySYS.FMS.connectFMS()
    End Sub

End Class
