' Stand-in for the simulator's managed SimConnect library (Microsoft.FlightSimulator.SimConnect),
' which needs the running simulator on Windows. Its simulator is the text file named by the
' environment variable SIMCONNECT_STATE: lines Name=Value, names compared without regard to case,
' read afresh at every request. Only what FSMovMapServer calls is here.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Global.Microsoft.FlightSimulator.SimConnect

    ''' <summary>
    ''' Without a state file this throws InvalidOperationException, while the real library throws a
    ''' COMException when it cannot reach the simulator; hEventHandle and ConfigIndex are ignored
    ''' here.
    ''' </summary>
    Public Enum SIMCONNECT_DATATYPE
        INT32
        FLOAT64
        STRING32
    End Enum

    Public Enum SIMCONNECT_SIMOBJECT_TYPE
        USER
    End Enum

    Public Enum SIMCONNECT_EXCEPTION
        DATA_ERROR
    End Enum

    Public Class SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_OPEN
        Inherits SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_EVENT
        Inherits SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_EVENT_FILENAME
        Inherits SIMCONNECT_RECV_EVENT
        Public szFileName As String
    End Class

    Public Class SIMCONNECT_RECV_EXCEPTION
        Inherits SIMCONNECT_RECV
        Public dwException As SIMCONNECT_EXCEPTION
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwData As Object()
    End Class

    Public Class SIMCONNECT_RECV_SYSTEM_STATE
        Inherits SIMCONNECT_RECV
        Public szString As String
    End Class

    Public Delegate Sub RecvHandler(Of T)(ByVal sender As SimConnect, ByVal data As T)

    Public Class SimConnect
        Implements IDisposable

        Public Event OnRecvOpen As RecvHandler(Of SIMCONNECT_RECV_OPEN)
        Public Event OnRecvQuit As RecvHandler(Of SIMCONNECT_RECV)
        Public Event OnRecvEvent As RecvHandler(Of SIMCONNECT_RECV_EVENT)
        Public Event OnRecvEventFilename As RecvHandler(Of SIMCONNECT_RECV_EVENT_FILENAME)
        Public Event OnRecvException As RecvHandler(Of SIMCONNECT_RECV_EXCEPTION)
        Public Event OnRecvSimobjectDataBytype As RecvHandler(Of SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
        Public Event OnRecvSystemState As RecvHandler(Of SIMCONNECT_RECV_SYSTEM_STATE)

        Private ReadOnly window As IntPtr
        Private ReadOnly messageId As Integer
        Private ReadOnly answers As New Queue(Of Action)
        Private ReadOnly events As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly definitions As New Dictionary(Of Object, List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE)))
        Private ReadOnly structures As New Dictionary(Of Object, Type)
        Private Shared ReadOnly wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        Private opened As Boolean
        Private quit As Boolean

        Public Sub New(ByVal name As String, ByVal hWnd As IntPtr, ByVal UserEventWin32 As Integer, ByVal hEventHandle As Threading.WaitHandle, ByVal ConfigIndex As Integer)
            If StatePath() Is Nothing Then
                Throw New InvalidOperationException("The simulator is not running.")
            End If
            window = hWnd
            messageId = UserEventWin32
        End Sub

        Private Shared Function StatePath() As String
            Dim path As String = Environment.GetEnvironmentVariable("SIMCONNECT_STATE")
            If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then
                Return Nothing
            End If
            Return path
        End Function

        ''' <summary>
        ''' Remembers an event; its value in the state file is Nothing until a line raises it.
        ''' </summary>
        Public Sub SubscribeToSystemEvent(ByVal EventID As [Enum], ByVal SystemEventName As String)
            ' EventID is dropped, and the event later raised carries no id, unlike the real
            ' SIMCONNECT_RECV_EVENT, whose uEventID tells the handler which subscribed event
            ' fired.
            events(SystemEventName) = Nothing
        End Sub

        ''' <summary>
        ''' UnitsName, fEpsilon and DatumID are ignored, so values reach the structure exactly as
        ''' written in the state file, while the real library converts each datum into the named
        ''' units.
        ''' </summary>
        Public Sub AddToDataDefinition(ByVal DefineID As [Enum], ByVal DatumName As String, ByVal UnitsName As String, ByVal DatumType As SIMCONNECT_DATATYPE, ByVal fEpsilon As Single, ByVal DatumID As UInteger)
            If Not definitions.ContainsKey(DefineID) Then
                definitions(DefineID) = New List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE))
            End If
            definitions(DefineID).Add(New KeyValuePair(Of String, SIMCONNECT_DATATYPE)(DatumName, DatumType))
        End Sub

        Public Sub RegisterDataDefineStruct(Of T)(ByVal dwID As [Enum])
            structures(dwID) = GetType(T)
        End Sub

        ''' <summary>
        ''' Packs the definition's datums from the state file in the order they were added and
        ''' answers with that record read back as the registered structure.
        ''' </summary>
        Public Sub RequestDataOnSimObjectType(ByVal RequestID As [Enum], ByVal DefineID As [Enum], ByVal dwRadiusMeters As UInteger, ByVal type As SIMCONNECT_SIMOBJECT_TYPE)
            Dim state As Dictionary(Of String, String) = ReadState()
            If state Is Nothing Then
                Return
            End If
            Dim record As New List(Of Byte)
            For Each datum As KeyValuePair(Of String, SIMCONNECT_DATATYPE) In definitions(DefineID)
                Dim value As String = Nothing
                state.TryGetValue(datum.Key, value)
                Try
                    Select Case datum.Value
                        Case SIMCONNECT_DATATYPE.FLOAT64
                            record.AddRange(BitConverter.GetBytes(If(value = "", 0.0, Double.Parse(value, Globalization.CultureInfo.InvariantCulture))))
                        Case SIMCONNECT_DATATYPE.INT32
                            record.AddRange(BitConverter.GetBytes(If(value = "", 0, Integer.Parse(value, Globalization.CultureInfo.InvariantCulture))))
                        Case SIMCONNECT_DATATYPE.STRING32
                            Dim chars(31) As Byte
                            Dim ansi As Byte() = Text.Encoding.Default.GetBytes(If(value, ""))
                            Array.Copy(ansi, chars, Math.Min(ansi.Length, 31))
                            record.AddRange(chars)
                    End Select
                Catch ex As FormatException
                    Post(Sub() RaiseEvent OnRecvException(Me, New SIMCONNECT_RECV_EXCEPTION With {.dwException = SIMCONNECT_EXCEPTION.DATA_ERROR}))
                    Return
                End Try
            Next
            Dim memory As IntPtr = Marshal.AllocHGlobal(record.Count)
            Try
                Marshal.Copy(record.ToArray(), 0, memory, record.Count)
                Dim answer As New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {
                    .dwRequestID = Convert.ToUInt32(RequestID),
                    .dwData = New Object() {Marshal.PtrToStructure(memory, structures(DefineID))}}
                Post(Sub() RaiseEvent OnRecvSimobjectDataBytype(Me, answer))
            Finally
                Marshal.FreeHGlobal(memory)
            End Try
        End Sub

        Public Sub RequestSystemState(ByVal RequestID As [Enum], ByVal szState As String)
            Dim state As Dictionary(Of String, String) = ReadState()
            If state Is Nothing Then
                Return
            End If
            Dim value As String = Nothing
            state.TryGetValue(szState, value)
            Dim answer As New SIMCONNECT_RECV_SYSTEM_STATE With {.szString = If(value, "")}
            Post(Sub() RaiseEvent OnRecvSystemState(Me, answer))
        End Sub

        ''' <summary>
        ''' Reads the state file, queueing Open with the first answer, Quit once when the file is
        ''' gone (then Nothing is returned), and each subscribed event whose line appeared or
        ''' changed.
        ''' </summary>
        Private Function ReadState() As Dictionary(Of String, String)
            Dim path As String = StatePath()
            If path Is Nothing Then
                If Not quit Then
                    quit = True
                    Post(Sub() RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV))
                End If
                Return Nothing
            End If
            Dim state As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In IO.File.ReadAllLines(path)
                Dim equals As Integer = line.IndexOf("="c)
                If equals > 0 Then
                    state(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
                End If
            Next
            If Not opened Then
                opened = True
                Post(Sub() RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN))
            End If
            For Each name As String In New List(Of String)(events.Keys)
                Dim value As String = Nothing
                state.TryGetValue(name, value)
                If value IsNot Nothing AndAlso value <> events(name) Then
                    If name.Equals("FlightPlanActivated", StringComparison.OrdinalIgnoreCase) Then
                        Post(Sub() RaiseEvent OnRecvEventFilename(Me, New SIMCONNECT_RECV_EVENT_FILENAME With {.szFileName = value}))
                    Else
                        Post(Sub() RaiseEvent OnRecvEvent(Me, New SIMCONNECT_RECV_EVENT))
                    End If
                End If
                events(name) = value
            Next
            Return state
        End Function

        ''' <summary>
        ''' Queues an answer and delivers the message id to the window, whose DefWndProc then calls
        ''' ReceiveMessage on the UI thread.
        ''' </summary>
        Private Sub Post(ByVal raise As Action)
            answers.Enqueue(raise)
            Dim target As Control = Control.FromHandle(window)
            target.BeginInvoke(New Action(Sub() wndProc.Invoke(target, New Object() {Message.Create(window, messageId, IntPtr.Zero, IntPtr.Zero)})))
        End Sub

        Public Sub ReceiveMessage()
            If answers.Count > 0 Then
                answers.Dequeue()()
            End If
        End Sub

        ''' <summary>
        ''' Only drops queued answers, while the real Dispose also closes the connection to the
        ''' simulator.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            answers.Clear()
        End Sub
    End Class

End Namespace
