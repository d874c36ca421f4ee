''' <summary>
''' Checks that flight plan files in three formats become the plan message the server sends its
''' client, and that broken input is logged instead. PlanSent starts a Harness with a position in
''' the state file and connects. It then hands the file to one of the form's private loaders by name
''' and cuts the first {...} out of what the client received. In the message the leading number
''' counts the waypoints, and each waypoint gives its id and its latitude/longitude in millionths of
''' a degree, signed and padded to nine digits.
''' </summary>
Public Class FilePlanTests

    Public Shared ReadOnly Pln As String() = {
        "<?xml version=""1.0"" encoding=""UTF-8""?>",
        "<SimBase.Document Type=""AceXML"" version=""1,0""><FlightPlan.FlightPlan>",
        "<ATCWaypoint id=""NE1""><WorldPosition>N52° 20' 30.00"",E9° 4' 10.00"",+000000.00</WorldPosition></ATCWaypoint>",
        "<ATCWaypoint id=""SW1""><WorldPosition>S33° 56' 46.00"",W70° 47' 8.00"",+000000.00</WorldPosition></ATCWaypoint>",
        "</FlightPlan.FlightPlan></SimBase.Document>"}
    ''' <summary>
    ''' N52° 20' 30" is 52 + 20/60 + 30/3600 = 52.341667 degrees, sent as 052341667; southern and
    ''' western positions come out negative, so S33° 56' 46" gives -033946111.
    ''' </summary>
    Public Const PlnMessage As String = "{2[NE1](052341667/009069444)[SW1](-033946111/-070785556)}"

    Public Shared ReadOnly Pmdg As String() = {"PMDG RTE", "", "2", "", "EDDF", "1", "DIRECT", "1 N 50.033333° E 8.570556° 364", "", "EDDH", "1", "DIRECT", "1 N 53.630389° E 9.988228° 53", ""}

    Private Shared Function PlanSent(ByVal loader As String, ByVal name As String, ByVal lines As String()) As String
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            h.LoadFile(loader, h.Write(name, lines))
            h.WaitFor(Function() h.Received.Contains("}"))
            Return h.Received.Substring(h.Received.IndexOf("{"), h.Received.IndexOf("}") - h.Received.IndexOf("{") + 1)
        End Using
    End Function

    <Fact>
    Public Sub PlnFileGivesThePlanMessage()
        Assert.Equal(PlnMessage, PlanSent("LoadPlan", "a.pln", Pln))

        Using h As New Harness
            ' Only the first three lines are kept, so the XML elements are left unclosed and the
            ' loader is expected to log the failure rather than send a plan.
            h.LoadFile("LoadPlan", h.Write("b.pln", Pln.Take(3).ToArray))
            Assert.True(h.Logged("Failed to import flightplan"))
        End Using
    End Sub

    <Fact>
    Public Sub PmdgRouteGivesThePlanMessage()
        Assert.Equal("{2[EDDF](050033333/008570556)[EDDH](053630389/009988228)}", PlanSent("LoadRTEPlan", "a.rte", Pmdg))
    End Sub

    <Fact>
    Public Sub LevelDRouteTakesItsAirportsFromTheAirportList()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' The four waypoints are the departure and arrival named on the H line, placed first and
        ' last with the coordinates the PMDG test also shows for them, and the two W lines between
        ' them.
        Assert.Equal("{4[EDDF](050033333/008570556)[WRB](050500000/008750000)[HAM](053500000/010250000)[EDDH](053630389/009988228)}",
                     PlanSent("LoadRTEPlan", "a.rte", {"H,EDDF,EDDH,0", "W,WRB,x,y,50.5,8.75,z", "W,HAM,x,y,53.5,10.25,z"}))

        Using h As New Harness
            h.LoadFile("LoadRTEPlan", h.Write("b.rte", "H,EDDF,ZZZZ,0", "W,WRB,x,y,50.5,8.75,z"))
            Assert.True(h.Logged("Arrival airport not found in Airport List"))
        End Using
    End Sub
End Class
