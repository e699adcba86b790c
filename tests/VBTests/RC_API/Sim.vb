Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports DalveRix
Imports RC_API_dotNet

''' <summary>
''' The simulated receivers (stubs/win32) and a way past the licence checks that makes no key.
''' </summary>
Friend Module Sim

    ''' <summary>
    ''' Chooses the simulated receivers, with a fresh keypad input file and sent-frame log.
    ''' </summary>
    Public Sub Simulate(ByVal Kinds As String)
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", Kinds)
        Environment.SetEnvironmentVariable("KEYPAD_INPUT", Path.GetTempFileName())
        Environment.SetEnvironmentVariable("SIM_SENT", Path.GetTempFileName())
    End Sub

    Public Sub Press(ByVal ParamArray Lines() As String)
        File.AppendAllText(Environment.GetEnvironmentVariable("KEYPAD_INPUT"), String.Join(vbLf, Lines) & vbLf)
    End Sub

    Public Function Sent() As String
        Return File.ReadAllText(Environment.GetEnvironmentVariable("SIM_SENT"))
    End Function

    ''' <summary>
    ''' How often Frame ("serial hex") is in the sent-frame log, once it is there AtLeast times or
    ''' the time is up. A polling receiver plays keypad lines at once, so a test that changes the
    ''' mode waits for the new one's commands before it presses.
    ''' </summary>
    Public Function SentCount(ByVal Frame As String, Optional ByVal AtLeast As Integer = 0) As Integer
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Dim n As Integer = Sent().Split(ChrW(10)).Count(Function(l) l = Frame)
            If n >= AtLeast OrElse sw.ElapsedMilliseconds > 5000 Then Return n
            Threading.Thread.Sleep(20)
        Loop
    End Function

    ''' <summary>
    ''' Text as hex bytes, as SIM_SENT writes them and keypad lines take them (with a space).
    ''' </summary>
    Public Function Hex(ByVal Text As String, Optional ByVal Separator As String = "") As String
        Return String.Join(Separator, Text.Select(Function(c) AscW(c).ToString("X2")))
    End Function

    Public Sub Add(ByVal Items As List(Of String), ByVal ParamArray Parts() As Object)
        SyncLock Items
            Items.Add(String.Join("|", Parts))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The items once there are Count of them, or what came within the time.
    ''' </summary>
    Public Function WaitFor(Of T)(ByVal Items As List(Of T), ByVal Count As Integer, Optional ByVal Milliseconds As Integer = 5000) As List(Of T)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < Milliseconds
            SyncLock Items
                If Items.Count >= Count Then Exit Do
            End SyncLock
            Threading.Thread.Sleep(20)
        Loop
        SyncLock Items
            Return New List(Of T)(Items)
        End SyncLock
    End Function

    ''' <summary>
    ''' Poll's public constructor checks no key; HIDDevice.Initialize refuses every value, so its
    ''' HID receivers come from a HIDDevice that was not initialized. The HID stand-in pads
    ''' texts with spaces: responses are taken without them.
    ''' </summary>
    Public Function NewPoll(Optional ByVal Responses As List(Of String) = Nothing) As Poll
        Dim p As New Poll("Test", "")
        Dim devices As HIDDevices = GetType(Poll).GetField("_oHIDDevices", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p)
        devices.oHID = New HIDDevice()
        devices.Initialize()
        If Responses IsNot Nothing Then
            AddHandler p.Response, Sub(r, d, a) Add(Responses, r & " " & d & " " & a.TrimEnd())
        End If
        Return p
    End Function

    ''' <summary>
    ''' TestingPoll's constructor checks the key, so the test object is made without running it:
    ''' the collections its initializers make, a HIDDevice that was not initialized and a
    ''' running timer, and then the receivers that InitializeHID finds.
    ''' </summary>
    Public Function NewTestingPoll() As TestingPoll
        Dim t As TestingPoll = FormatterServices.GetUninitializedObject(GetType(TestingPoll))
        Const flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        For Each f As FieldInfo In GetType(TestingPoll).GetFields(flags).Where(Function(x) x.FieldType.IsGenericType)
            f.SetValue(t, Activator.CreateInstance(f.FieldType))
        Next
        GetType(TestingPoll).GetProperty("oDevices", flags).SetValue(t, New HIDDevice())
        Dim timer As New Timers.Timer(1)
        GetType(TestingPoll).GetProperty("oTimer", flags).SetValue(t, timer)
        timer.Start()
        GetType(TestingPoll).GetMethod("InitializeHID", flags).Invoke(t, Nothing)
        Return t
    End Function

End Module
