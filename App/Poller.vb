' Poller keeps a MySQL connection to the `poller` database and hosts one of two receiver drivers:
' PInterface for devices reporting a version below 3, and PInterface2 for the rest. Init opens the
' connection, creates PInterface2, wires its three events to the private handlers and initialises
' it. AddDevice and RemoveDevice parse the reported version, update NumDevices, stop, tear down,
' create or restart drivers, then invoke the caller's DeviceAdded or DeviceRemoved delegate.
' ReceivedResponse finds or creates a device row by uid, inserts the response row, then invokes
' ResponseReceived. Destroy stops and releases both drivers and closes the connection.
Imports RC_API_dotNet
Imports com.garbeno.responsecardsdk


Public Class Poller
    ''' <summary>
    ''' Holds the older driver only while a device reporting a version below 3 is being served;
    ''' otherwise it is Nothing.
    ''' </summary>
    Public PInterface As PollerInterface
    Public PInterface2 As PollerInterface2
    ''' <summary>
    ''' Every query in ReceivedResponse runs on this one connection. When Open throws a
    ''' MySqlException, Init and SetIP return normally and leave it unopened.
    ''' </summary>
    Public conn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Callers assign these. Each is invoked with no arguments after its event is handled, and is
    ''' skipped when Nothing.
    ''' </summary>
    Public DeviceAdded As AddDeviceHandler
    Public DeviceRemoved As RemoveDeviceHandler
    Public ResponseReceived As ReceivedResponseHandler
    ''' <summary>
    ''' AddDevice adds one and RemoveDevice subtracts one before any skip. Only Init resets it to
    ''' zero.
    ''' </summary>
    Public NumDevices As Integer

    Public Sub Init(ByVal address As String)
        NumDevices = 0
        ' The address becomes the server part of the connection string. The rest is fixed.
        conn.ConnectionString = "server=" + address + ";uid=root;pwd=YOUR_PASSWORD;database=poller;"
        Try
            conn.Open()
        Catch myerror As MySql.Data.MySqlClient.MySqlException
        End Try
        ' Init always starts on the newer driver. PInterface stays Nothing until AddDevice sees a
        ' version below 3.
        PInterface = Nothing
        PInterface2 = New PollerInterface2
        'Instance the pollerInterface    
        If IsNothing(PInterface2) Then
        End If
        'Instance Event callbacks 


        AddHandler PInterface2.AddDeviceEvent, AddressOf AddDevice
        AddHandler PInterface2.RemoveDeviceEvent, AddressOf RemoveDevice
        AddHandler PInterface2.ReceivedResponseEvent, AddressOf ReceivedResponse

        ' The handlers are attached before Init, so device events the driver raises from then on
        ' reach AddDevice, RemoveDevice and ReceivedResponse.
        PInterface2.Init()

    End Sub

    Public Sub SetIP(ByVal ipAddress As String)
        ' Closing first lets the connection string be replaced. The reopen goes to the new server.
        conn.Close()
        conn.ConnectionString = "server=" + ipAddress + ";uid=root;pwd=YOUR_PASSWORD;database=poller;"
        Try
            conn.Open()
        Catch myerror As MySql.Data.MySqlClient.MySqlException
        End Try
    End Sub

    ''' <summary>
    ''' Each driver is stopped before Destroy and then set to Nothing, so a repeated call skips it.
    ''' </summary>
    Public Sub Destroy()
        'shutdown
        If Not IsNothing(PInterface2) Then
            PInterface2.StopPolling()
            PInterface2.Destroy()
            PInterface2 = Nothing
        End If
        If Not IsNothing(PInterface) Then
            PInterface.StopPolling()
            PInterface.Destroy()
            PInterface = Nothing
        End If
        conn.Close()
    End Sub


    'Here we add event Handler to the interface
    'this is where we check to see what AP versions there are.
    Private Sub AddDevice(ByVal ID As String, ByVal Version As String)
        Dim ver As Double
        If (Version.StartsWith("0.")) Then
            Version = "4.7"
        End If
        NumDevices = NumDevices + 1
        Try
            ver = Convert.ToDouble(Version)
        Catch ex As Exception
            Version = "4.7"
            ver = Convert.ToDouble(Version)
        End Try

        'need to shutdown if thte wrong version is running
        If Not IsNothing(PInterface) Then
            If PInterface.IsPolling Then
                If ver < 3 Then
                    PInterface.StopPolling()
                    PInterface.Destroy()
                    PInterface = Nothing
                Else
                    GoTo skipEvent
                End If
            Else
                PInterface.StopPolling()
                PInterface.Destroy()
                PInterface = Nothing
            End If
        End If

        ' For an old device the newer driver keeps running and the event is skipped. For a newer
        ' device it is stopped so that StartPolling further down restarts it.
        If Not IsNothing(PInterface2) Then
            If PInterface2.IsPolling Then
                If ver < 3 Then
                    GoTo skipEvent
                Else
                    PInterface2.StopPolling()

                End If
            End If
        End If

        ' A version below 3 selects the older driver and a version of 3 or more selects the newer
        ' one.
        If ver < 3 Then

            ' Only one driver runs at a time, so the newer one is torn down before the older one
            ' is created, unless an earlier older device already did so.
            If Not IsNothing(PInterface2) Then
                PInterface2.Destroy()
                PInterface2 = Nothing
            End If

            PInterface = New PollerInterface

            'Instance the pollerInterface    

            If IsNothing(PInterface) Then
                GoTo skipEvent
            End If

            AddHandler PInterface.AddDeviceEvent, AddressOf AddDevice
            AddHandler PInterface.RemoveDeviceEvent, AddressOf RemoveDevice
            AddHandler PInterface.ReceivedResponseEvent, AddressOf ReceivedResponse

            PInterface.Init()

            PInterface.StartPolling()

            ' If polling did not start, the new driver is released and DeviceAdded is not raised.
            If Not PInterface.IsPolling Then
                PInterface.Destroy()
                PInterface = Nothing
                GoTo skipEvent
            End If
        Else

            ' The newer driver is recreated only when an earlier old device destroyed it. An
            ' existing instance is reused.
            If IsNothing(PInterface2) Then
                PInterface2 = New PollerInterface2

                'Instance the pollerInterface    
                If IsNothing(PInterface2) Then
                    GoTo skipEvent
                End If

                AddHandler PInterface2.AddDeviceEvent, AddressOf AddDevice
                AddHandler PInterface2.RemoveDeviceEvent, AddressOf RemoveDevice
                AddHandler PInterface2.ReceivedResponseEvent, AddressOf ReceivedResponse

                PInterface2.Init()
            End If

            PInterface2.StartPolling()

            ' When polling fails here, the instance is kept but DeviceAdded is not raised.
            If Not PInterface2.IsPolling Then
                GoTo skipEvent
            End If

        End If
        If Not IsNothing(DeviceAdded) Then
            DeviceAdded.Invoke()
        End If
skipEvent:
    End Sub

    ''' <summary>
    ''' Parses versions like AddDevice and treats the older driver the same way, but it never
    ''' creates a driver.
    ''' </summary>
    Private Sub RemoveDevice(ByVal ID As String, ByVal Version As String)


        If Version.StartsWith("0.") Then
            Version = "4.7"
        End If

        NumDevices = NumDevices - 1

        Dim ver As Double
        Try
            ver = Convert.ToDouble(Version)
        Catch ex As Exception
            Version = "4.7"
            ver = Convert.ToDouble(Version)
        End Try
        'need to shutdown if thte wrong version is running
        If Not IsNothing(PInterface) Then
            If PInterface.IsPolling Then
                If ver < 3 Then
                    PInterface.StopPolling()

                    PInterface.Destroy()
                    PInterface = Nothing
                Else
                    GoTo skipEvent
                End If
            Else

                PInterface.StopPolling()

                PInterface.Destroy()
                PInterface = Nothing
            End If
        End If

        ' AndAlso keeps IsPolling from being read on a Nothing driver.
        If Not IsNothing(PInterface2) AndAlso PInterface2.IsPolling Then
            If ver < 3 Then
                GoTo skipEvent
            Else
                PInterface2.StopPolling()
                ' The receivers still attached go on polling; with none, polling does not start.
                PInterface2.StartPolling()
            End If
        End If


        If Not IsNothing(DeviceRemoved) Then
            DeviceRemoved.Invoke()
        End If
skipEvent:
    End Sub

    'Here we recieved a responseafter we have added it to the  database get the device ID
    'from the database based on these data. Then add the value of the response
    Private Sub ReceivedResponse(ByVal ID As String, ByVal Version As String, ByVal Response As String)
        ' The uid is passed as a parameter, not concatenated into the SQL.
        Dim sqlstring As String = "select id from `poller`.`devices` where `uid`=@uid"
        Dim myreader As MySql.Data.MySqlClient.MySqlDataReader
        Dim Found As Boolean = False
        Dim MysqlCMD As MySql.Data.MySqlClient.MySqlCommand
        Dim dev_ID As Integer
        Dim cnt As Integer = 0

        MysqlCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstring, conn)
        MysqlCMD.Parameters.AddWithValue("@uid", ID)
        myreader = Nothing
        Try
            myreader = MysqlCMD.ExecuteReader()
            ' When several rows match, dev_ID ends up as the id of the last row read.
            While myreader.Read
                dev_ID = myreader.GetInt32(0)
                Found = True
                cnt = cnt + 1
            End While

            If cnt > 1 Then
            End If

            myreader.Close()

            If Not Found Then
                ' The insert runs through ExecuteReader with the reader closed at once. The same
                ' uid is then selected again to read back the id assigned to the new row.
                sqlstring = "insert into poller.devices (uid, notes) values (@uid, 'Auto Generated')"
                MysqlCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstring, conn)
                MysqlCMD.Parameters.AddWithValue("@uid", ID)
                myreader = MysqlCMD.ExecuteReader
                myreader.Close()


                sqlstring = "select id from `poller`.`devices` where `uid`=@uid"
                MysqlCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstring, conn)
                MysqlCMD.Parameters.AddWithValue("@uid", ID)
                myreader = MysqlCMD.ExecuteReader()
                cnt = 0
                Found = False

                While myreader.Read
                    dev_ID = myreader.GetInt32(0)
                    Found = True
                    cnt = cnt + 1
                End While

                ' If the row still cannot be found, nothing is inserted and ResponseReceived is
                ' not raised.
                If Not Found Then
                    myreader.Close()
                    Return
                Else

                    If cnt > 1 Then
                    End If

                    myreader.Close()
                End If
            End If

            sqlstring = "insert into poller.responses (`device_id`, `value`) values (@device_id, @value)"
            MysqlCMD = New MySql.Data.MySqlClient.MySqlCommand(sqlstring, conn)
            ' The device id is sent as a string parameter.
            MysqlCMD.Parameters.AddWithValue("@device_id", Convert.ToString(dev_ID))
            MysqlCMD.Parameters.AddWithValue("@value", Response)
            myreader = MysqlCMD.ExecuteReader()
            myreader.Close()
        Catch myerror As Exception
            ' myreader is Nothing only if the first ExecuteReader failed, so the check keeps Close
            ' from being called on Nothing.
            If Not IsNothing(myreader) Then
                myreader.Close()
            End If
            ' The response was not stored, so ResponseReceived is not raised.
            Return
        End Try

        If Not IsNothing(ResponseReceived) Then
            ResponseReceived.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' All three delegates take no arguments, so subscribers learn only that an event happened, not
    ''' its ID, version or response.
    ''' </summary>
    Public Delegate Sub AddDeviceHandler()
    Public Delegate Sub ReceivedResponseHandler()
    Public Delegate Sub RemoveDeviceHandler()

End Class
