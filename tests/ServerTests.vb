''' <summary>
''' Drives the server form through a Harness to check the start and stop buttons, the client
''' connection and the position message streamed to the client. Each test writes the simulator state
''' file, presses start and connects, then waits on the log or on the received text. The position
''' message is &lt;lat/lon/heading/altitude/airspeed&gt;, and the next GPS waypoint can follow it as
''' [id](lat/lon).
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub ListsAddressesAndAsksForTheSimulatorWhenItIsNotRunning()
        Using h As New Harness
            ' Clearing the variable after the Harness is built makes the SimConnect constructor
            ' throw, as when the simulator is not running, so the start button must stay enabled.
            Environment.SetEnvironmentVariable("SIMCONNECT_STATE", Nothing)
            For Each address As Net.IPAddress In Net.Dns.GetHostByName(Net.Dns.GetHostName()).AddressList
                Assert.Contains(address.ToString, h.Form.ListBox2.Items.Cast(Of String))
            Next
            h.Form.ButtonConnect.PerformClick()
            Assert.True(h.Logged("Please start FSX first"))
            Assert.True(h.Form.ButtonConnect.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClientReceivesThePositionFromTheSimulator()
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            h.WaitFor(Function() h.Received.Contains(">"))
            ' 52.5 becomes 052500000 and -9.25 becomes -009250000; heading 1.5708 radians gives 90
            ' degrees, and altitude 3500.4 and airspeed 120.6 are rounded to 3500 and 121.
            Assert.Equal("<052500000/-009250000/90/3500/121>", h.Received)
        End Using
    End Sub

    <Fact>
    Public Sub NextWaypointIsSentWhileTheGpsFliesAndNoFilePlanIsImported()
        Using h As New Harness
            Dim waypoint As String() = {"GPS WP NEXT LAT=53.5", "GPS WP NEXT LON=10.25", "GPS WP NEXT ID=HAM"}
            h.State(Harness.Position.Concat(waypoint).Concat({"GPS IS ACTIVE FLIGHT PLAN=1"}).ToArray)
            h.Connect()
            h.WaitFor(Function() h.Received.Contains(">"))
            Assert.Equal("<052500000/-009250000/90/3500/121[HAM](053500000/010250000)>", h.Received)

            ' A direct-to still sends the waypoint; the new altitude lets the wait tell the new
            ' message from the first.
            h.State(Harness.Position.Concat(waypoint).Concat({"GPS IS DIRECTTO FLIGHTPLAN=1", "Plane Altitude=3600"}).ToArray)
            h.WaitFor(Function() h.Received.EndsWith("<052500000/-009250000/90/3600/121[HAM](053500000/010250000)>"))

            h.LoadFile("LoadRTEPlan", h.Write("a.rte", FilePlanTests.Pmdg))
            h.State(Harness.Position.Concat(waypoint).Concat({"GPS IS DIRECTTO FLIGHTPLAN=1", "Plane Altitude=3700"}).ToArray)
            h.WaitFor(Function() h.Received.Contains("/3700/"))
            ' Once a file plan has been imported, the same direct-to state sends the position
            ' without the waypoint.
            Assert.Contains("<052500000/-009250000/90/3700/121>", h.Received)
        End Using
    End Sub

    <Fact>
    Public Sub StopButtonClosesTheConnection()
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            h.Form.Button2.PerformClick()
            Assert.True(h.Logged("Connection closed"))
            Assert.True(h.Form.ButtonConnect.Enabled)
            Assert.False(h.Form.Button2.Enabled)
            Assert.False(h.Form.Button1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ServerWaitsAgainWhenTheClientGoesAway()
        Using h As New Harness
            h.State(Harness.Position)
            h.Connect()
            h.WaitFor(Function() h.Received.Contains(">"))
            ' A zero linger time makes Close reset the connection at once, and the altitude change
            ' then gives the server a new position to send over it.
            h.Client.LingerState = New LingerOption(True, 0)
            h.Client.Close()
            h.Client = Nothing
            h.State(Harness.Position.Concat({"Plane Altitude=4000"}).ToArray)
            h.WaitFor(Function() h.Logged("Connection lost while connected!"))
            h.WaitFor(Function() h.Form.ListBox1.Items.Cast(Of Object).Count(Function(item) item.Equals("Waiting for connections...")) = 2)
        End Using
    End Sub
End Class
