Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports com.codeminders.hidapi
Imports com.garbeno.responsecardsdk.internal
Imports com.garbeno.responsecardsdk.receiver
Imports MySql.Data.MySqlClient

''' <summary>
''' Test set-up behind the SDK's licence check, and looks into the database that tests/db.sh starts.
''' </summary>
Friend Module SdkSim
    Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>
    ''' Makes the SDK's one ReceiverManager as its constructor does, less the licence check and the
    ''' refresh timer, over the simulated receivers that kinds names; PollerInterface2.Init then gets it.
    ''' </summary>
    Function Manager(ByVal kinds As String) As ReceiverManager
        Dim m As ReceiverManager = FormatterServices.GetUninitializedObject(GetType(ReceiverManager))
        Dim t As Type = GetType(AbstractReceiverManager)
        t.GetField("timer", Hidden).SetValue(m, New java.util.Timer)
        t.GetField("attachedReceivers", Hidden).SetValue(m, New java.util.HashMap)
        t.GetField("receiverUids", Hidden).SetValue(m, New java.util.ArrayList)
        t.GetField("hidManager", Hidden).SetValue(m, HIDManager.getInstance())
        GetType(ReceiverManager).GetField("instance", Hidden).SetValue(Nothing, m)
        Refresh(kinds)
        Return m
    End Function

    ''' <summary>Plugs in and pulls out simulated receivers and lets the manager see it, as its timer would.</summary>
    Sub Refresh(ByVal kinds As String)
        Environment.SetEnvironmentVariable("SIM_RECEIVERS", kinds)
        Try
            GetType(AbstractReceiverManager).GetMethod("refreshAttachedReceivers", Hidden).Invoke(Instance(), Nothing)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    Function Instance() As ReceiverManager
        Return GetType(ReceiverManager).GetField("instance", Hidden).GetValue(Nothing)
    End Function

    Function Member(ByVal o As Object, ByVal name As String) As Object
        Return o.GetType().GetProperty(name, Hidden).GetValue(o)
    End Function

    Function Field(ByVal o As Object, ByVal name As String) As Object
        Return o.GetType().GetField(name, Hidden).GetValue(o)
    End Function

    Function Count(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using c As New MySqlConnection("server=127.0.0.1;uid=root;pwd=YOUR_PASSWORD;database=poller;")
            c.Open()
            Dim cmd As New MySqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@" & i, values(i))
            Next
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>A keypad id that no earlier run has used.</summary>
    Function NewKeypad() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
    End Function

    ''' <summary>Waits up to 10 s for done.</summary>
    Function WaitUntil(ByVal done As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not done() AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        End While
        Return done()
    End Function
End Module
