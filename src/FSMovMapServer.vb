' Serves the user aircraft's position from a flight simulator, read through SimConnect, to one TCP
' client as short ASCII messages, together with any flight plan the simulator reports or the user
' imports. StartServer opens SimConnect, registers the data layout in initDataRequest and starts
' the listener. Timer1 then accepts a client and enables two more timers: Timer2 requests aircraft
' data and writes to the stream, and Timer3 polls for the active plan. SimConnect replies are
' dispatched from DefWndProc on the UI thread. There, OnRecvSimobjectDataBytype fills strSend,
' while the plan handlers and loaders fill strFpSend and fpSendsLeft. closeConnection stops the
' timers, sockets and SimConnect, and calls StartServer again when restart is True.
Imports System.Runtime.InteropServices
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml



Public Class FSMovMapServer

    ''' <summary>
    ''' Only the last address from the host lookup is kept here, and it is only displayed; the
    ''' listener is built from the port alone.
    ''' </summary>
    Public ServerIP As IPAddress
    Public addressCount As Integer
    Public h2 As Integer
    Public h3 As Integer
    Public h4 As Integer
    ''' <summary>
    ''' Number of further Timer2 ticks that will resend strFpSend; the file loaders set 2 and the
    ''' flight plan event handler sets 4.
    ''' </summary>
    Public fpSendsLeft As Byte = 0
    ''' <summary>
    ''' The five position fields hold the last frame as scaled and rounded for the message: latitude
    ''' and longitude in millionths of a degree, and heading, altitude and speed as whole numbers.
    ''' </summary>
    Public latitude As Double
    Public longitude As Double
    Public heading As Double
    Public altitude As Double
    Public speed As Double
    ''' <summary>
    ''' Has no declared type, so Start, Stop, Pending and AcceptTcpClient are bound at run time;
    ''' StartServer creates a new listener on each start.
    ''' </summary>
    Dim tcplistener
    ''' <summary>
    ''' 0 until Timer1 first finds no client pending, then 1, so "Waiting for connections..." is
    ''' logged once per start; closeConnection resets it to 0.
    ''' </summary>
    Public istatus As Integer = 0
    Dim client As TcpClient
    Dim stream As NetworkStream
    ''' <summary>
    ''' Previous value of strSend, set by the data handler; Timer2 writes strSend only when it
    ''' differs from this.
    ''' </summary>
    Public oldString As String
    Public hasSent As Boolean = False
    Public port As Integer
    Public fileName As String

    Private fsx_simconnect As SimConnect

    ''' <summary>
    ''' Latest position message, replaced on each data frame.
    ''' </summary>
    Private strSend As String
    ''' <summary>
    ''' Pending flight plan message; empty when nothing is to be sent, and cleared by Timer2 once
    ''' fpSendsLeft reaches zero.
    ''' </summary>
    Private strFpSend As String
    ''' <summary>
    ''' When True, closeConnection calls StartServer again after tearing everything down.
    ''' </summary>
    Private restart As Boolean
    ''' <summary>
    ''' Set True by the .rte loaders so position messages omit the GPS next waypoint; Timer1 sets it
    ''' back to False when it starts waiting.
    ''' </summary>
    Private mFpMode As Boolean


    ''' <summary>
    ''' Lists the local addresses for display and disables the stop and plan buttons until Timer1
    ''' enables them.
    ''' </summary>
    Private Sub MovMapServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        fsx_simconnect = Nothing
        Dim host As String = Dns.GetHostName()
        Dim localHostInfo As IPAddress() = Dns.GetHostByName(host).AddressList
        addressCount = localHostInfo.Length
        ListBox2.Items.Clear()
        If addressCount > 0 Then
            Dim i As Integer
            For i = 0 To addressCount - 1
                ServerIP = localHostInfo(i)
                ListBox2.Items.Add(ServerIP.ToString)
            Next

        Else 'addressCount > 0
            ListBox1.Items.Add("ERROR: Could not resolve ServerIP")
        End If
        ' Button2 is enabled by Timer1 when the server starts waiting, Button1 when a client
        ' connects.
        Button2.Enabled = False
        Button1.Enabled = False

    End Sub


    ''' <summary>
    ''' The order matters: the port text is parsed and a listener created, then SimConnect is opened
    ''' and its data layout registered, and only then is the listener started and Timer1 enabled.
    ''' CInt raises on text that is not a number. On either early exit the listener exists but was
    ''' never started.
    ''' </summary>
    Private Sub StartServer()
        port = CInt(TextBox3.Text)
        tcplistener = New TcpListener(port)
        ' A SimConnect object still present means the last session was not torn down;
        ' closeConnection clears it and, if restart is True, calls this method again.
        If (fsx_simconnect Is Nothing) Then
            Try
                'initialize simconnect passing in a sequence number and handle 
                fsx_simconnect = New SimConnect(" VB Managed Data Request", Me.Handle, WM_USER_SIMCONNECT, Nothing, 0)
                ' Call the initialize data request (this is required event if using events)
                initDataRequest()
            Catch ex As Exception
                'manage exceptions that are thrown by attempting to connect to the sim 
                ListBox1.Items.Add("Please start FSX first")
                ListBox1.SelectedIndex = ListBox1.Items.Count - 1

                ' The constructor throws when the simulator is not running; ButtonConnect stays
                ' enabled, so the user can try again.
                Exit Sub
            End Try
        Else 'confirm that it isn't already been initialized 
            ListBox1.Items.Add("Error - try again")
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1

            closeConnection()

            Exit Sub
        End If
        ' The addresses are looked up again so ListBox2 shows the current list at each start.
        Dim localHostInfo As IPAddress() = Dns.GetHostByName(Dns.GetHostName()).AddressList
        addressCount = localHostInfo.Length
        ListBox2.Items.Clear()
        If addressCount > 0 Then
            ListBox1.Items.Add("Starting Server...")
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            Dim i As Integer
            For i = 0 To addressCount - 1
                ServerIP = localHostInfo(i)
                ListBox2.Items.Add(ServerIP.ToString)
            Next
            ' Because the listener starts only after SimConnect opened, clients are accepted only
            ' while a SimConnect session exists.
            tcplistener.Start()
            Timer1.Enabled = True
        Else 'addressCount > 0
            ListBox1.Items.Add("ERROR: Could not resolve ServerIP")
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        End If

    End Sub

    Private Sub ButtonConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonConnect.Click
        StartServer()

    End Sub

    ''' <summary>
    ''' Request id passed with each data request in Timer2 and checked in the data handler before a
    ''' frame is decoded.
    ''' </summary>
    Public Enum DataRequests
        Request_1 = 1
    End Enum

    ''' <summary>
    ''' Client ids for the two subscribed flight plan events; FPACTIVE is reused as the request id
    ''' of the system state poll in Timer3.
    ''' </summary>
    Public Enum SimEVENTS
        FPACTIVATED = 0
        FPDEACTIVATED = 1
        FPACTIVE = 2
    End Enum

    ''' <summary>
    ''' Definition id that ties the AddToDataDefinition calls to the Struct1 layout.
    ''' </summary>
    Public Enum StructDefinitions
        Struct1 = 1
    End Enum

    'this is in managed structure 
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Public Structure Struct1
        ''' <summary>
        ''' Fields must keep the order and types of the AddToDataDefinition calls in
        ''' initDataRequest, packed without padding, because each frame is marshalled into this
        ''' layout in sequence. The two Boolean fields marshal as 4-byte values to match the INT32
        ''' items.
        ''' </summary>
        Public latitude As Double
        Public longitude As Double
        Public heading As Double
        Public altitude As Double
        Public ias As Double
        Public GPSActFp As Boolean
        ' 4-byte boolean value
        Public GPSDirTo As Boolean
        ' 4-byte boolean value
        Public GPSNextLat As Double
        Public GPSNextLon As Double
        ''' <summary>
        ''' 32 characters, to match the STRING32 item for the next waypoint ID.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public NavID As String
    End Structure

    ''' <summary>
    ''' Must run once on each new SimConnect object, right after it is created, because the
    ''' handlers, subscriptions and definitions belong to that object and are dropped when
    ''' closeConnection disposes it.
    ''' </summary>
    Private Sub initDataRequest()
        AddHandler fsx_simconnect.OnRecvOpen, AddressOf fsx_simconnect_OnRecvOpen
        AddHandler fsx_simconnect.OnRecvQuit, AddressOf fsx_simconnect_OnRecvQuit


        ' FlightPlanDeactivated arrives as a plain event and reaches FPEventHandler, while
        ' FlightPlanActivated carries a file name and reaches FileHandler.
        fsx_simconnect.SubscribeToSystemEvent(SimEVENTS.FPDEACTIVATED, "FlightPlanDeactivated")
        AddHandler fsx_simconnect.OnRecvEvent, AddressOf fsx_simconnect_FPEventHandler
        fsx_simconnect.SubscribeToSystemEvent(SimEVENTS.FPACTIVATED, "FlightPlanActivated")
        AddHandler fsx_simconnect.OnRecvEventFilename, AddressOf fsx_simconnect_FileHandler

        AddHandler fsx_simconnect.OnRecvException, AddressOf fsx_simconnect_OnRecvException
        ' define a data structure 

        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Latitude", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 1)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Longitude", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 2)
        ' Heading is requested in radians and turned into degrees in the data handler.
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "PLANE HEADING DEGREES TRUE", "radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 3)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "Plane Altitude", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 4)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "AIRSPEED INDICATED", "knots", SIMCONNECT_DATATYPE.FLOAT64, 0, 5)
        ' The two GPS flags are INT32 items read into the Boolean fields of Struct1.
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "GPS IS ACTIVE FLIGHT PLAN", "", SIMCONNECT_DATATYPE.INT32, 0, 6)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "GPS IS DIRECTTO FLIGHTPLAN", "", SIMCONNECT_DATATYPE.INT32, 0, 7)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "GPS WP NEXT LAT", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, 8)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "GPS WP NEXT LON", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, 9)
        fsx_simconnect.AddToDataDefinition(StructDefinitions.Struct1, "GPS WP NEXT ID", "", SIMCONNECT_DATATYPE.STRING32, 0.0F, 10)
        ' Registering the structure lets the data handler cast dwData(0) directly to Struct1.
        fsx_simconnect.RegisterDataDefineStruct(Of Struct1)(StructDefinitions.Struct1)
        ' Frames arrive only in reply to the one-off requests made by Timer2, not as a
        ' subscription.
        AddHandler fsx_simconnect.OnRecvSimobjectDataBytype, AddressOf fsx_simconnect_OnRecvSimobjectDataBytype
        AddHandler fsx_simconnect.OnRecvSystemState, AddressOf fsx_simconnect_OnRecvSystemState

    End Sub

    ''' <summary>
    ''' Stores the position for Timer2 as "<lat/lon/heading/altitude/speed>", latitude and longitude
    ''' as degrees times 1,000,000, heading in whole degrees, altitude in feet, speed in knots. While
    ''' the GPS flies a plan or a direct-to and no plan was imported from a file, the next waypoint
    ''' "[ID](lat/lon)" comes before ">". The previous message is kept in oldString.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSimobjectDataBytype(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
        ' Frames with another request id are ignored and leave strSend as it was.
        If data.dwRequestID = DataRequests.Request_1 Then
            Dim s1 As Struct1 = CType(data.dwData(0), Struct1)
            ' Example: 52.341667 degrees becomes 52341667 and formats as "052341667"; a southern
            ' -33.8675 becomes -33867500 and formats as "-033867500", one character longer.
            latitude = s1.latitude * 1000000.0
            longitude = s1.longitude * 1000000.0
            ' Example: 1.5708 radians gives 90; 6.2830 radians rounds to 360, which Mod 360 maps
            ' to 0, keeping the heading within 0 to 359.
            heading = Math.Round(s1.heading * 180 / Math.PI) Mod 360
            altitude = Math.Round(s1.altitude)
            speed = Math.Round(s1.ias)
            Dim strPos As String = "<" & latitude.ToString("000000000") & "/" & longitude.ToString("000000000") & "/" & heading & "/" & altitude & "/" & speed
            ' The waypoint suffix is added only when the GPS flies a plan or direct-to and mFpMode
            ' is False, so while an imported .rte plan is in force the message carries only the
            ' position.
            If (s1.GPSActFp Or s1.GPSDirTo) And Not mFpMode Then
                strPos = strPos & "[" & s1.NavID & "](" & (s1.GPSNextLat * 1000000.0).ToString("000000000") & "/" & (s1.GPSNextLon * 1000000.0).ToString("000000000") & ")"
            End If
            ' Because oldString takes the previous message on every frame, an aircraft that has
            ' not changed produces equal strings and Timer2 writes nothing.
            oldString = strSend
            strSend = strPos & ">"
        End If

    End Sub

    ''' <summary>
    ''' Any plain event from the subscriptions replaces the pending plan with "{0}", a plan of zero
    ''' points, repeated on the next four Timer2 ticks; mFpMode is left as it is.
    ''' </summary>
    Private Sub fsx_simconnect_FPEventHandler(ByVal sender As SimConnect, ByVal recEvent As SIMCONNECT_RECV_EVENT)
        strFpSend = "{0}"
        fpSendsLeft = 4

    End Sub

    ''' <summary>
    ''' Reply to the "FlightPlan" state request from Timer3; szString holds the path of the loaded
    ''' plan, and the comparison is True only for a non-empty path. Each non-empty reply reloads the
    ''' plan, logs again and resets the repeat count.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvSystemState(ByVal sender As SimConnect, ByVal recEvent As SIMCONNECT_RECV_SYSTEM_STATE)


        If (recEvent.szString > "") Then


            ListBox1.Items.Add("Flightplan loaded")
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            LoadPlan(recEvent.szString)


        End If

    End Sub

    ''' <summary>
    ''' Called on plan activation with the plan's path; a non-empty name is read by LoadPlan and
    ''' queued like a polled plan.
    ''' </summary>
    Private Sub fsx_simconnect_FileHandler(ByVal sender As SimConnect, ByVal recEvent As SIMCONNECT_RECV_EVENT_FILENAME)


        If (recEvent.szFileName > "") Then


            ListBox1.Items.Add("Flightplan activated")
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            LoadPlan(recEvent.szFileName)


        End If

    End Sub

    ''' <summary>
    ''' Appends to the log and selects the new entry so the list scrolls to it.
    ''' </summary>
    Private Sub AddToLog(ByVal obj)
        ListBox1.Items.Add(obj)
        ListBox1.SelectedIndex = ListBox1.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Asks the simulator for its current plan path; the answer comes back through DefWndProc to
    ''' OnRecvSystemState. Timer3 runs only while a client is connected.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        fsx_simconnect.RequestSystemState(SimEVENTS.FPACTIVE, "FlightPlan")
    End Sub

    ''' <summary>
    ''' Makes two passes over the lines. The first finds the departure and arrival IDs on the "H,"
    ''' line and counts "W," lines; the second builds the message. pointCount starts at 2 because
    ''' both airports frame the waypoints, so three "W," lines give "{5". The message is stored only
    ''' if both airports are found in allist.dat.
    ''' </summary>
    Private Sub LoadLDFp(ByVal strarray() As String)

        ' Any runtime error, such as a missing allist.dat or a line with too few commas, jumps to
        ' errhandler, which logs and leaves strFpSend unchanged.
        On Error GoTo errhandler

        Dim j, pointCount, i, f, ap1, ap2 As Integer
        Dim reader As System.IO.StreamReader

        Dim strFpString As String
        Dim strAptLine As String
        Dim strstartap As String
        Dim strendap As String
        Dim strstartapID As String
        Dim endLAT As String
        Dim startLAT As String
        Dim startLON As String
        Dim endLON As String


        ' "NF" stays as the ID when no "H," line exists, so the lookup in allist.dat then matches
        ' only a line reading "NF".
        strstartap = "NF"
        strendap = "NF"
        pointCount = 2

        For i = 0 To strarray.Length - 1

            If strarray(i) = "" Then

            Else
                ' The IDs are the second and third comma-separated fields, so "H,AAAA,BBBB,x"
                ' gives AAAA and BBBB; the line needs at least three commas.
                If strarray(i).StartsWith("H,") Then
                    'this line has departure and arrival
                    ap1 = strarray(i).IndexOf(",")
                    ap2 = strarray(i).IndexOf(",", ap1 + 1)
                    f = strarray(i).IndexOf(",", ap2 + 1)
                    strstartap = strarray(i).Substring(ap1 + 1, ap2 - ap1 - 1)
                    strendap = strarray(i).Substring(ap2 + 1, f - ap2 - 1)

                End If

                If strarray(i).StartsWith("W,") Then
                    pointCount = pointCount + 1

                End If
            End If
        Next i

        'open up allist to get airport coordinates 
        reader = System.IO.File.OpenText("allist.dat")
        ' allist.dat is opened from the working directory. After a line equal to an airport ID,
        ' the next two lines are taken as its latitude and longitude. If an ID occurs more
        ' than once, the last match wins.
        Do While reader.Peek <> -1
            strAptLine = reader.ReadLine()
            If strAptLine = strstartap Then
                startLAT = reader.ReadLine()
                startLON = reader.ReadLine()
            End If

            If strAptLine = strendap Then
                endLAT = reader.ReadLine()
                endLON = reader.ReadLine()
            End If

        Loop
        reader.Close()


        ' An unassigned String local is Nothing, which VB compares equal to "", so this also
        ' catches an airport ID that was never found.
        If startLAT = "" Then
            AddToLog("Departure airport not found in Airport List")
            Exit Sub

        End If
        If endLAT = "" Then
            AddToLog("Arrival airport not found in Airport List")
            Exit Sub
        End If

        ' The airport coordinates are copied from allist.dat unchanged, without the scaling and
        ' formatting applied to the waypoint fields.
        strFpString = "{" & pointCount.ToString & "[" & strstartap & "](" & startLAT & "/" & startLON & ")"


        ' Each "W," line supplies its ID from the second field and its latitude and longitude, in
        ' decimal degrees, from the fifth and sixth fields, so it needs at least six commas.
        ' Example: "W,WPT1,a,b,50.5,-8.25,c" adds "[WPT1](050500000/-008250000)".
        For j = 0 To strarray.Length - 1

            If strarray(j) = "" Then

            Else


                If strarray(j).StartsWith("W,") Then


                    ap1 = strarray(j).IndexOf(",")
                    ap2 = strarray(j).IndexOf(",", ap1 + 1)
                    f = strarray(j).IndexOf(",", ap2 + 1)
                    Dim l0 As Integer = strarray(j).IndexOf(",", f + 1)
                    Dim l1 As Integer = strarray(j).IndexOf(",", l0 + 1)
                    Dim l2 As Integer = strarray(j).IndexOf(",", l1 + 1)

                    strFpString = strFpString & "[" & strarray(j).Substring(ap1 + 1, ap2 - ap1 - 1) & "]"

                    Dim fp1 As Double = Double.Parse(strarray(j).Substring(l0 + 1, l1 - l0 - 1), System.Globalization.CultureInfo.InvariantCulture) * 1000000.0


                    strFpString = strFpString & "(" & fp1.ToString("000000000") & "/"


                    fp1 = Double.Parse(strarray(j).Substring(l1 + 1, l2 - l1 - 1), System.Globalization.CultureInfo.InvariantCulture) * 1000000.0

                    strFpString = strFpString & fp1.ToString("000000000") & ")"

                End If


            End If

        Next j
        strFpString = strFpString & "[" & strendap & "](" & endLAT & "/" & endLON & ")}"
        strFpSend = strFpString
        ' Import mode stops the data handler from appending the simulator's next waypoint while
        ' this plan is in force.
        mFpMode = True
        ' Sent on the next two Timer2 ticks, each time before the position.
        fpSendsLeft = 2
        AddToLog("Level-D flightplan loaded")
        Exit Sub

errhandler:
        AddToLog("Could not load Level-D flightplan")

    End Sub

    ''' <summary>
    ''' Reads all lines and hands any file with an "H," line to LoadLDFp. Otherwise it parses the
    ''' other .rte layout: the waypoint count on the third line, the first name on the fifth, and
    ''' coordinate lines starting "1 N" or "1 S". Any exception, an empty file included, ends in the
    ''' outer Catch and leaves strFpSend unchanged.
    ''' </summary>
    Private Sub LoadRTEPlan(ByVal fN As String)

        Dim strFpString As String
        Dim reader As System.IO.StreamReader
        Dim lnum, i As Integer
        Dim posBreak As Integer = 0
        Dim isLevelD As Boolean = False
        Dim strfplines() As String

        Try
            i = 0
            posBreak = 0
            isLevelD = False
            'count the lines and put them in the array 
            reader = System.IO.File.OpenText(fN)
            Do While reader.Peek <> -1
                i = i + 1

                ' Redimensioning to index i keeps one element past the lines read, so after the
                ' loop the array holds every line plus a trailing Nothing; the loops below stop at
                ' Length - 2, the last real line.
                ReDim Preserve strfplines(i)
                strfplines(i - 1) = reader.ReadLine()
                If strfplines(i - 1).StartsWith("H,") Then
                    isLevelD = True
                End If

            Loop
            reader.Close()

            If isLevelD Then
                LoadLDFp(strfplines)
                Exit Sub
            End If

            ' Counting the trailing element, a length below 5 means fewer than four lines were
            ' read.
            If strfplines.Length < 5 Then
                AddToLog("Broken flighplan not loaded")
                Exit Sub

            End If

            Try
                ' A third line that is not a whole number stops the import with error 1.
                lnum = Integer.Parse(strfplines(2), System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                AddToLog("Error 1 loading flightplan")
                Exit Sub
            End Try

            ' VB array bounds are upper indexes, so these hold lnum + 1 slots.
            Dim waypnames(lnum) As String
            Dim waypcoord(lnum) As String

            strFpString = "{" & lnum.ToString
            waypnames(0) = strfplines(4)
            i = 4

            Dim nb As Boolean = False
            Dim posC As Integer = 0

            ' Starts at the sixth line and stops at the first "1 N" or "1 S" line, which gives the
            ' first waypoint's coordinates; reaching the last line without one logs error 2.
            Do
                i = i + 1
                If strfplines(i).StartsWith("1 N") Or strfplines(i).StartsWith("1 S") Then
                    waypcoord(0) = strfplines(i)
                    Exit Do
                End If
            Loop Until i = strfplines.Length - 2

            If i = strfplines.Length - 2 Then
                AddToLog("Error 2 loading flightplan")
            End If

            ' A later coordinate line counts only after a blank line has been seen, so coordinate
            ' lines without a blank between them are skipped. The waypoint's name is four lines
            ' above, or three when that line is blank.
            Do
                i = i + 1
                If strfplines(i) = "" Then
                    nb = True
                End If
                'loading waypoint id
                If strfplines(i).StartsWith("1 N") And nb = True Or strfplines(i).StartsWith("1 S") And nb = True Then
                    nb = False
                    posC = posC + 1
                    waypcoord(posC) = strfplines(i)
                    If strfplines(i - 4) = "" Then
                        waypnames(posC) = strfplines(i - 3)
                    Else
                        waypnames(posC) = strfplines(i - 4)
                    End If
                    'removing brackets:
                    waypnames(posC) = waypnames(posC).Replace("(", "-")
                    ' Both parentheses become "-" so a name cannot add "(" or ")" to the
                    ' "(lat/lon)" parts of the message.
                    waypnames(posC) = waypnames(posC).Replace(")", "-")
                End If
            Loop Until i = strfplines.Length - 2

            Dim c As Integer
            Dim wlat As Double
            Dim wlon As Double
            Dim coordText As String
            Dim wposBreak As Integer
            Dim coord1 As Integer

            ' For each waypoint, the N or S part gives the latitude and the E or W part the
            ' longitude. Each branch cuts the line past its letter and a space, so later searches
            ' see only the rest. Text after the letter is parsed as decimal degrees, scaled by
            ' 1,000,000 and negated for S and W.
            For c = 0 To lnum - 1

                strFpString = strFpString & "[" & waypnames(c) & "]"

                'BÜCKEBURG 33 N 052 20.50 E 009 04.10
                'read North, East, ignore 33N since it's only an ID and not a valid airport ID for the server
                posBreak = waypcoord(c).IndexOf("N")
                If posBreak > -1 Then
                    'ignore everything up to and including N
                    waypcoord(c) = waypcoord(c).Substring(posBreak + 2)
                    coord1 = waypcoord(c).IndexOf(" ")
                    coordText = waypcoord(c).Substring(0, coord1 - 1)
                    wlat = Double.Parse(coordText, System.Globalization.CultureInfo.InvariantCulture) * 1000000
                    ' Assigning the Double to the Integer coord1 rounds it to whole millionths
                    ' before formatting.
                    coord1 = wlat

                    strFpString = strFpString & "(" & coord1.ToString("000000000") & "/"

                End If
                posBreak = waypcoord(c).IndexOf("S")
                If posBreak > -1 Then
                    'ignore everything up to and including S
                    waypcoord(c) = waypcoord(c).Substring(posBreak + 2)
                    wposBreak = waypcoord(c).IndexOf(" ")
                    coordText = waypcoord(c).Substring(0, wposBreak - 1)
                    wlat = Double.Parse(coordText, System.Globalization.CultureInfo.InvariantCulture) * -1000000
                    coord1 = wlat

                    strFpString = strFpString & "(" & coord1.ToString("000000000") & "/"

                End If


                posBreak = waypcoord(c).IndexOf("E")
                If posBreak > -1 Then
                    'ignore everything up to and including E
                    waypcoord(c) = waypcoord(c).Substring(posBreak + 2)

                    wposBreak = waypcoord(c).IndexOf(" ")
                    coordText = waypcoord(c).Substring(0, wposBreak - 1)
                    wlon = Double.Parse(coordText, System.Globalization.CultureInfo.InvariantCulture) * 1000000
                    coord1 = wlon

                    strFpString = strFpString & coord1.ToString("000000000") & ")"
                End If

                posBreak = waypcoord(c).IndexOf("W")
                If posBreak > -1 Then
                    'ignore everything up to and including W
                    waypcoord(c) = waypcoord(c).Substring(posBreak + 2)

                    wposBreak = waypcoord(c).IndexOf(" ")
                    coordText = waypcoord(c).Substring(0, wposBreak - 1)
                    wlon = Double.Parse(coordText, System.Globalization.CultureInfo.InvariantCulture) * -1000000
                    coord1 = wlon

                    strFpString = strFpString & coord1.ToString("000000000") & ")"
                End If


            Next c

            strFpString = strFpString & "}"
            If strFpString.Length < 3 Then
                strFpString = "{0["
            End If

            strFpSend = strFpString
            ' As in LoadLDFp, import mode suppresses the GPS next waypoint and the plan goes out
            ' on two ticks.
            mFpMode = True

            fpSendsLeft = 2
            AddToLog("PMDG flightplan loaded")
        Catch ex As Exception
            AddToLog("Failed to import flightplan")
        End Try

    End Sub 'LoadRTEPlan

    ''' <summary>
    ''' Reads an FSX .pln file. Each ATCWaypoint with child nodes gives its id attribute and its
    ''' WorldPosition text. A file that cannot be loaded or parsed is logged and not sent.
    ''' </summary>
    Private Sub LoadPlan(ByVal fileName As String)

        Try
            Dim document As XmlDocument = New XmlDocument()

            ' A missing file or invalid XML throws here and ends in the Catch with only a log
            ' entry.
            document.Load(fileName)

            Dim nodes As XmlNodeList
            nodes = document.SelectNodes("//ATCWaypoint")

            Dim p As XmlNode
            Dim i, wpcount, start, ende, latp1, lonp1 As Integer
            Dim latMinutes, latSeconds, lonMinutes, lonSeconds, wlonw As Double

            Dim strFpString As String 'initialize flightplan string
            Dim wplist() As String 'initialize array to store waypoints (IDs as string)
            Dim wpcoord() As String 'initialize array to store waypoints coordinates (as string)

            Dim pnode As XmlNode

            ' Arrays get Count + 1 slots, but only the first wpcount are filled because waypoints
            ' without child nodes are skipped; the header count in the message is nodes.Count as
            ' taken here.
            ReDim wplist(nodes.Count)
            ReDim wpcoord(nodes.Count)
            strFpString = "{" & nodes.Count.ToString
            wpcount = 0


            For Each p In nodes
                If p.HasChildNodes Then
                    wpcount = wpcount + 1
                    pnode = p.FirstChild

                    ' A waypoint without an id attribute makes Attributes("id") Nothing and
                    ' throws, ending the import in the Catch.
                    wplist(wpcount - 1) = p.Attributes("id").InnerText

                    ' When several WorldPosition children exist, the last one wins; a waypoint
                    ' with none leaves its slot Nothing, which makes the IndexOf below throw.
                    While Not IsNothing(pnode)
                        If (pnode.Name = "WorldPosition") Then
                            wpcoord(wpcount - 1) = pnode.InnerText
                        End If
                        pnode = pnode.NextSibling
                    End While
                End If 'p.HasChildNodes
            Next p

            ' Example: "N52° 20' 30.00",E9° 4' 6.00",+000100.00" gives 52 + 20/60 + 30/3600 =
            ' 52.341667, stored as 52341667, then 9 + 4/60 + 6/3600 = 9.068333, stored as 9068333,
            ' so the entry is "(052341667/009068333)".
            For i = 0 To wpcount - 1

                strFpString = strFpString & "[" & wplist(i) & "]"
                start = wpcoord(i).IndexOf("N") 'find Latitude North
                If start > -1 Then
                    latp1 = wpcoord(i).IndexOf("°")
                    lonp1 = wpcoord(i).IndexOf("'")
                    ende = wpcoord(i).IndexOf(Chr(34))

                    Dim s1 As String = wpcoord(i).Substring(start + 1, latp1 - start - 1)
                    Dim s2 As String = wpcoord(i).Substring(latp1 + 1, lonp1 - latp1 - 1)
                    Dim s3 As String = wpcoord(i).Substring(lonp1 + 1, ende - lonp1 - 1)
                    Dim degrees As Integer = Integer.Parse(s1, System.Globalization.CultureInfo.InvariantCulture)
                    latMinutes = Integer.Parse(s2, System.Globalization.CultureInfo.InvariantCulture) / 60
                    latSeconds = Double.Parse(s3, System.Globalization.CultureInfo.InvariantCulture) / 3600
                    ' latp1 is reused to hold the scaled value, and the Integer assignment rounds
                    ' it to whole millionths.
                    latp1 = (degrees + latMinutes + latSeconds) * 1000000

                    strFpString = strFpString & "(" & latp1.ToString("000000000") & "/"
                    ' Removing the latitude through its closing quote makes the next searches for
                    ' the degree, minute and second marks find the longitude's.
                    wpcoord(i) = wpcoord(i).Remove(start, ende - start + 1)

                End If

                start = wpcoord(i).IndexOf("S") 'find Latitude South
                If start > -1 Then
                    latp1 = wpcoord(i).IndexOf("°")
                    lonp1 = wpcoord(i).IndexOf("'")
                    ende = wpcoord(i).IndexOf(Chr(34))

                    Dim s1 As String = wpcoord(i).Substring(start + 1, latp1 - start - 1)
                    Dim s2 As String = wpcoord(i).Substring(latp1 + 1, lonp1 - latp1 - 1)
                    Dim s3 As String = wpcoord(i).Substring(lonp1 + 1, ende - lonp1 - 1)
                    Dim degrees As Integer = Integer.Parse(s1, System.Globalization.CultureInfo.InvariantCulture)
                    latMinutes = Integer.Parse(s2, System.Globalization.CultureInfo.InvariantCulture) / 60
                    latSeconds = Double.Parse(s3, System.Globalization.CultureInfo.InvariantCulture) / 3600
                    latp1 = (degrees + latMinutes + latSeconds) * -1000000

                    strFpString = strFpString & "(" & latp1.ToString("000000000") & "/"
                    wpcoord(i) = wpcoord(i).Remove(start, ende - start + 1)

                End If

                start = wpcoord(i).IndexOf("E") 'find Longitude East
                If start > -1 Then
                    latp1 = wpcoord(i).IndexOf("°")
                    lonp1 = wpcoord(i).IndexOf("'")
                    ende = wpcoord(i).IndexOf(Chr(34))

                    Dim s1 As String = wpcoord(i).Substring(start + 1, latp1 - start - 1)
                    Dim s2 As String = wpcoord(i).Substring(latp1 + 1, lonp1 - latp1 - 1)
                    Dim s3 As String = wpcoord(i).Substring(lonp1 + 1, ende - lonp1 - 1)
                    Dim degrees As Integer = Integer.Parse(s1, System.Globalization.CultureInfo.InvariantCulture)
                    lonMinutes = Integer.Parse(s2, System.Globalization.CultureInfo.InvariantCulture) / 60
                    lonSeconds = Double.Parse(s3, System.Globalization.CultureInfo.InvariantCulture) / 3600
                    lonp1 = (degrees + lonMinutes + lonSeconds) * 1000000

                    strFpString = strFpString & lonp1.ToString("000000000") & ")"

                End If

                start = wpcoord(i).IndexOf("W") 'find Longitude West
                If start > -1 Then
                    latp1 = wpcoord(i).IndexOf("°")
                    lonp1 = wpcoord(i).IndexOf("'")
                    ende = wpcoord(i).IndexOf(Chr(34))

                    Dim s1 As String = wpcoord(i).Substring(start + 1, latp1 - start - 1)
                    Dim s2 As String = wpcoord(i).Substring(latp1 + 1, lonp1 - latp1 - 1)
                    Dim s3 As String = wpcoord(i).Substring(lonp1 + 1, ende - lonp1 - 1)
                    Dim degrees As Integer = Integer.Parse(s1, System.Globalization.CultureInfo.InvariantCulture)
                    lonMinutes = Integer.Parse(s2, System.Globalization.CultureInfo.InvariantCulture) / 60
                    lonSeconds = Double.Parse(s3, System.Globalization.CultureInfo.InvariantCulture) / 3600
                    ' wlonw is a Double, so the format string rounds it to a whole number.
                    wlonw = (degrees + lonMinutes + lonSeconds) * -1000000

                    strFpString = strFpString & wlonw.ToString("000000000") & ")"

                End If
            Next i

            strFpString = strFpString & "}"
            If strFpString.Length < 3 Then
                strFpString = "{0["
            End If


            strFpSend = strFpString


            ' mFpMode is not changed here, so whether position messages carry the GPS next
            ' waypoint depends on earlier .rte imports.
            fpSendsLeft = 2
        Catch ex As Exception
            AddToLog("Failed to import flightplan")
        End Try


    End Sub


    Private Sub fsx_simconnect_OnRecvOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)

    End Sub

    ''' <summary>
    ''' restart is set False so the teardown does not try to reopen SimConnect while the simulator
    ''' is gone.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        ListBox1.Items.Add("FSX has exited")
        ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        restart = False
        closeConnection()

    End Sub

    ''' <summary>
    ''' The exception code is only logged; the session continues.
    ''' </summary>
    Private Sub fsx_simconnect_OnRecvException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        ListBox1.Items.Add("Exception received: " + data.dwException.ToString)
        ListBox1.SelectedIndex = ListBox1.Items.Count - 1

    End Sub

    Private Sub FSMovMapServer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        ' restart is set False so closing the window does not start a new server.
        restart = False
        closeConnection()

    End Sub

    'close the simlink connection
    Private Sub closeConnection()

        ' The listener is stopped whether or not Timer1 has set istatus to 1, and the accepted
        ' client is closed with its stream.
        If Not tcplistener Is Nothing Then
            tcplistener.Stop()
        End If
        If Not client Is Nothing Then client.Close()
        oldString = ""
        istatus = 0
        ' The timers stop before SimConnect is disposed, so Timer2 and Timer3 do not call into it
        ' afterwards.
        Timer1.Enabled = False
        Timer2.Enabled = False
        Timer3.Enabled = False
        If Not fsx_simconnect Is Nothing Then
            ' Setting the field to Nothing lets StartServer's Is Nothing test open a new session
            ' instead of reporting an error.
            fsx_simconnect.Dispose()
            fsx_simconnect = Nothing
        End If
        ListBox1.Items.Add("Connection closed")
        ListBox1.SelectedIndex = ListBox1.Items.Count - 1
        ' restart is set True after socket errors and False on the stop button, simulator exit or
        ' window close.
        ' When True, the server, SimConnect included, starts over at once.
        If restart Then
            ' StartServer builds a new listener on the port in TextBox3 and a new SimConnect
            ' session; if SimConnect fails to open, it logs and stops there.
            StartServer()
        Else
            ButtonConnect.Enabled = True
            Button2.Enabled = False
            Button1.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' WM_USER is &amp;H400, so this is WM_USER + 2; it must match the value passed to the
    ''' SimConnect constructor.
    ''' </summary>
    Private Const WM_USER_SIMCONNECT As Integer = &H402
    ''' <summary>
    ''' SimConnect posts this message when data is waiting, and ReceiveMessage then raises the
    ''' registered handlers here on the UI thread, which is why they can update the list boxes
    ''' directly. Exceptions raised during dispatch are caught without logging.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        Try
            If (m.Msg = WM_USER_SIMCONNECT) Then
                If fsx_simconnect Is Nothing Then
                    Return
                End If

                fsx_simconnect.ReceiveMessage()

            Else
                MyBase.DefWndProc(m)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Polls once a second, and while no client waits it marks the server as waiting only once.
    ''' Timer1 keeps running after a client connects, so a later connection closes and replaces
    ''' client and stream, and only the newest client receives data.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick


        ' Checking Pending first keeps the blocking AcceptTcpClient from stalling the UI thread
        ' when no client waits.
        If tcplistener.Pending = False Then
            If istatus = 0 Then
                ListBox1.Items.Add("Waiting for connections...")
                ListBox1.SelectedIndex = ListBox1.Items.Count - 1
                ButtonConnect.Enabled = False
                Button2.Enabled = True
                istatus = 1
                ' This runs only on the first idle tick after a start, so import mode from an
                ' earlier session ends here.
                mFpMode = False
            End If

            Exit Sub

        End If
        If Not client Is Nothing Then client.Close()
        client = tcplistener.AcceptTcpClient
        stream = client.GetStream


        Try
            If (stream.CanRead) Then

                ListBox1.Items.Add("Client connected")
                ListBox1.SelectedIndex = ListBox1.Items.Count - 1
                stream.Flush()
                oldString = ""
                Button1.Enabled = True
                ' Timer2 and Timer3 start only once a client connects, so no data is requested and
                ' no plan is polled while nobody listens.
                Timer2.Enabled = True
                Timer3.Enabled = True

            End If

        Catch ex As Exception
            ListBox1.Items.Add("Connection lost while connecting! " + ex.ToString)
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            restart = True
            closeConnection()

        End Try

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        restart = False
        closeConnection()

    End Sub

    ''' <summary>
    ''' Each tick requests one frame. The reply is dispatched through DefWndProc only after this
    ''' handler returns, so the write below sends the message built from an earlier tick's request.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        'handle writing out the message to the client
        Try
            ' Radius 0 with the USER type asks only for the user aircraft.
            fsx_simconnect.RequestDataOnSimObjectType(DataRequests.Request_1, StructDefinitions.Struct1, 0, SIMCONNECT_SIMOBJECT_TYPE.USER)

        Catch ex As Exception
            ListBox1.Items.Add("Error reading FSX data: " + ex.ToString)
            ' A failed request skips the write for this tick but keeps the connection.
            Exit Sub
        End Try

        Try

            ' A stream that cannot be written is only logged; the connection stays open and the
            ' next tick tries again.
            If (stream.CanWrite) Then
                ' fpSendsLeft counts how many more ticks repeat the plan: 2 after a file import, 4
                ' after a flight plan event. The plan goes out before the position within the same
                ' tick.
                If strFpSend > "" Then
                    ' ASCII encoding turns any character outside ASCII, such as an accented
                    ' waypoint name, into "?".
                    Dim sendBytesFp As [Byte]() = Encoding.ASCII.GetBytes(strFpSend)
                    stream.Write(sendBytesFp, 0, sendBytesFp.Length)
                    fpSendsLeft = fpSendsLeft - 1
                    If fpSendsLeft < 1 Then
                        strFpSend = ""
                        stream.Flush()
                    End If
                End If

                ' In the first session, before any frame has arrived, strSend is Nothing, which VB
                ' compares equal to the "" in oldString, so nothing is written yet.
                If oldString <> strSend Then

                    Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(strSend)
                    stream.Write(sendBytes, 0, sendBytes.Length)
                    stream.Flush()

                End If



            Else

                ListBox1.Items.Add("No connection!")
                ListBox1.SelectedIndex = ListBox1.Items.Count - 1

            End If


        Catch ex As Exception
            ListBox1.Items.Add("Connection lost while connected! " + ex.ToString)
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1
            ' A write failure restarts the whole server, SimConnect included, and the client must
            ' connect again.
            restart = True
            closeConnection()

        End Try

    End Sub
    ''' <summary>
    ''' Hands the address to the shell, which opens it in the default browser.
    ''' </summary>
    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click
        System.Diagnostics.Process.Start("http://www.movmap.example")
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' The filter only limits what the dialog shows; the chosen file's extension, compared
        ' without regard to case, decides which loader runs.
        OpenFileDialog1.Filter = "All files (*.*)|*.*|FSX Flightplan (*.pln)|*.pln|PMDG/Level-D Flightplan (*.rte)|*.rte"
        OpenFileDialog1.Title = "Please choose a flightplan..."
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            fileName = OpenFileDialog1.FileName

            If fileName.EndsWith(".rte", StringComparison.InvariantCultureIgnoreCase) Then
                LoadRTEPlan(fileName)
            ElseIf fileName.EndsWith(".pln", StringComparison.InvariantCultureIgnoreCase) Then
                LoadPlan(fileName)
            Else
                ListBox1.Items.Add("No suitable flightplan loaded")
            End If
        End If
    End Sub

End Class
