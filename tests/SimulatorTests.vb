''' <summary>
''' Checks how the server reacts to what the simulator reports through the state file: a current
''' flight plan, a plan activated or deactivated by event, the simulator going away and a datum that
''' cannot be read. Each test writes the state before or after connecting and then waits on the log
''' or on the client's received text.
''' </summary>
Public Class SimulatorTests

    <Fact>
    Public Sub CurrentFlightPlanIsLoadedAndSent()
        Using h As New Harness
            h.State(Harness.Position.Concat({"FlightPlan=" & h.Write("a.pln", FilePlanTests.Pln)}).ToArray)
            h.Connect()
            h.WaitFor(Function() h.Logged("Flightplan loaded") AndAlso h.Received.Contains("}"))
            Assert.Contains(FilePlanTests.PlnMessage, h.Received)
        End Using
    End Sub

    <Fact>
    Public Sub ActivatedFlightPlanIsSent()
        Using h As New Harness
            ' A subscribed event starts as Nothing, so the line's first read counts as a change
            ' and raises the filename event with this path.
            h.State(Harness.Position.Concat({"FlightPlanActivated=" & h.Write("a.pln", FilePlanTests.Pln)}).ToArray)
            h.Connect()
            h.WaitFor(Function() h.Logged("Flightplan activated") AndAlso h.Received.Contains("}"))
            Assert.Contains(FilePlanTests.PlnMessage, h.Received)
        End Using
    End Sub

    <Fact>
    Public Sub DeactivatedFlightPlanSendsAnEmptyPlan()
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            ' Written after connecting, so the FlightPlanDeactivated line newly appears and raises
            ' the event; the empty plan it leads to is {0}.
            h.State(Harness.Position.Concat({"FlightPlanDeactivated=1"}).ToArray)
            h.WaitFor(Function() h.Received.Contains("{0}"))
        End Using
    End Sub

    <Fact>
    Public Sub SimulatorExitClosesTheConnection()
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            ' With the state file gone, the next read reports that the simulator quit.
            IO.File.Delete(IO.Path.Combine(h.Folder, "state.txt"))
            h.WaitFor(Function() h.Logged("Connection closed"))
            Assert.True(h.Logged("FSX has exited"))
            Assert.True(h.Form.ButtonConnect.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SimulatorExceptionIsLogged()
        Using h As New Harness
            ' "high" cannot be parsed as a number, so the data request is answered with a
            ' DATA_ERROR exception instead of a position.
            h.State(Harness.Position.Concat({"Plane Altitude=high"}).ToArray)
            h.Connect()
            h.WaitFor(Function() h.Logged("Exception received: "))
        End Using
    End Sub
End Class
