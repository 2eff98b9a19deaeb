''' <summary>
''' Holds the program's shared parts and runs it. Main reads config before init builds prosim, ACARS
''' and FMS in that order, so prosim's first poll finds no FMS. Each input line then either resets
''' the FMS on "reset" or prints its status and its distance and time to go, until input ends.
''' </summary>
Public Module mySYS

    Public config As clsConfig
    Public log As New clsLog
    Public prosim As clsProSim
    Public ACARS As clsACARS
    Public FMS As clsFMS

    ''' <summary>
    ''' Creates the program's parts in the order clsFMS.New needs them, once config is read.
    ''' </summary>
    Public Sub init()
        prosim = New clsProSim
        ACARS = New clsACARS
        FMS = New clsFMS
    End Sub

    Sub Main()
        config = New clsConfig
        init()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            If line.Trim() = "reset" Then
                FMS.resetFMS()
            Else
                Console.WriteLine(FMS.Info.lblStatus())
                Console.WriteLine("{0} NM / {1} MIN", FMS.leg.distance2go(), FMS.leg.time2go())
            End If
            line = Console.ReadLine()
        End While
    End Sub

End Module
