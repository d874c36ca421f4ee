<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The form as the program creates it (My.Application's OnCreateMainForm), shown and pumped on
''' the test's thread, with the SimConnect stand-in reading a state file in a temporary folder and
''' a TcpClient on loopback collecting what the server sends.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Shared ReadOnly Position As String() = {"Plane Latitude=52.5", "Plane Longitude=-9.25", "PLANE HEADING DEGREES TRUE=1.5708", "Plane Altitude=3500.4", "AIRSPEED INDICATED=120.6"}
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Public ReadOnly Form As FSMovMapServer
    Public Client As TcpClient
    Public Received As String = ""

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("SIMCONNECT_STATE", IO.Path.Combine(Folder, "state.txt"))
        Dim app As Object = Activator.CreateInstance(GetType(FSMovMapServer).Assembly.GetType("FsMovMapServer.My.MyApplication"))
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Form = app.GetType().GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app)
        Form.Show()
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Form.TextBox3.Text = CType(probe.LocalEndpoint, Net.IPEndPoint).Port.ToString
        probe.Stop()
    End Sub

    ''' <summary>Writes a file in the temporary folder and returns its path.</summary>
    Public Function Write(ByVal name As String, ByVal ParamArray lines As String()) As String
        Dim path As String = IO.Path.Combine(Folder, name)
        IO.File.WriteAllLines(path, lines)
        Return path
    End Function

    Public Sub State(ByVal ParamArray lines As String())
        Write("state.txt", lines)
    End Sub

    ''' <summary>Presses start and connects a client once the server waits for one.</summary>
    Public Sub Connect()
        Form.ButtonConnect.PerformClick()
        WaitFor(Function() Logged("Waiting for connections..."))
        Client = New TcpClient("127.0.0.1", CInt(Form.TextBox3.Text))
        WaitFor(Function() Logged("Client connected"))
    End Sub

    Public Function Logged(ByVal line As String) As Boolean
        Return Form.ListBox1.Items.Cast(Of Object).Any(Function(item) item.ToString.StartsWith(line))
    End Function

    ''' <summary>Pumps the form's messages and reads the client until the condition holds.</summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(20)
        Do Until condition()
            Assert.True(Now < deadline, "Timed out. Log: " & String.Join(" | ", Form.ListBox1.Items.Cast(Of Object)) & " Received: " & Received)
            Application.DoEvents()
            If Client IsNot Nothing AndAlso Client.Available > 0 Then
                Dim buffer(Client.Available - 1) As Byte
                Client.GetStream.Read(buffer, 0, buffer.Length)
                Received &= Text.Encoding.ASCII.GetString(buffer)
            End If
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Calls one of the form's private loaders, as Button1_Click does.</summary>
    Public Sub LoadFile(ByVal loader As String, ByVal path As String)
        GetType(FSMovMapServer).GetMethod(loader, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {path})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Client IsNot Nothing Then
            Client.Close()
        End If
        Form.Close()
        Environment.SetEnvironmentVariable("SIMCONNECT_STATE", Nothing)
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
