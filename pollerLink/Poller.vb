' Connects device polling drivers to a MySQL database named poller. Init opens the connection and
' starts a PollerInterface2 driver, and each driver raises its add, remove and response events
' back into AddDevice, RemoveDevice and ReceivedResponse here. The two device handlers pick a
' driver from the version string the device reports: below 3.0 goes to PollerInterface, anything
' else to PollerInterface2. ReceivedResponse turns the device uid into a row id in poller.devices,
' creating the row if needed, then stores the response in poller.responses. Callers hear of each
' change through the three delegate fields, and Destroy stops both drivers and closes the
' connection.
Imports MySql.Data.MySqlClient

Public Class Poller
    ''' <summary>
    ''' Driver for devices reporting a version below 3.0; it stays Nothing until AddDevice sees such
    ''' a device.
    ''' </summary>
    Public PInterface As PollerInterface
    ''' <summary>
    ''' Driver for version 3.0 and above; Init creates it, and AddDevice creates it again if a
    ''' below-3.0 device had destroyed it.
    ''' </summary>
    Public PInterface2 As PollerInterface2
    ''' <summary>
    ''' One connection shared by every query in ReceivedResponse; Init opens it and SetIP reopens
    ''' it.
    ''' </summary>
    Public conn As New MySqlConnection


    ''' <summary>
    ''' The delegates take no arguments, so holders learn that something changed but not which
    ''' device; each is checked for Nothing before being called, so any may be left unset.
    ''' </summary>
    Public Delegate Sub AddDeviceHandler()
    Public DeviceAdded As AddDeviceHandler
    Public Delegate Sub RemoveDeviceHandler()
    Public DeviceRemoved As RemoveDeviceHandler
    Public Delegate Sub ReceivedResponseHandler()
    Public ResponseReceived As ReceivedResponseHandler

    ''' <summary>
    ''' AddDevice increments this before any of its early returns and RemoveDevice decrements it, so
    ''' ignored calls still count; only Init resets it.
    ''' </summary>
    Public NumDevices As Integer

    Public Sub Init(ByVal address As String)
        NumDevices = 0
        ' The address is joined into the string unchanged as the server part.
        conn.ConnectionString = "server=" + address + ";uid=root;pwd=YOUR_PASSWORD;database=poller;"
        Try
            ' When Open throws a MySqlException, Init carries on and still starts the driver;
            ' later queries then fail into the catch in ReceivedResponse.
            conn.Open()
        Catch ex As MySqlException

        End Try

        PInterface = Nothing

        PInterface2 = New PollerInterface2

        If IsNothing(PInterface2) Then
        End If

        ' Handlers are attached before Init so that events the driver raises while starting
        ' already reach this class.
        AddHandler PInterface2.AddDeviceEvent, AddressOf Me.AddDevice
        AddHandler PInterface2.RemoveDeviceEvent, AddressOf Me.RemoveDevice
        AddHandler PInterface2.ReceivedResponseEvent, AddressOf Me.ReceivedResponse

        PInterface2.Init()
    End Sub

    Public Sub SetIP(ByVal ipAddress As String)
        ' The connection is closed first so the new string takes effect on the next Open.
        conn.Close()
        conn.ConnectionString = "server=" + ipAddress + ";uid=root;pwd=YOUR_PASSWORD;database=poller;"
        Try
            conn.Open()
        Catch ex As MySqlException

        End Try
    End Sub
        
    ''' <summary>
    ''' Each driver is stopped before it is destroyed, and its field is set to Nothing so later
    ''' calls skip it.
    ''' </summary>
    Public Sub Destroy()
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

    Private Sub AddDevice(ByVal ID As String, ByVal Version As String)
        ' A version such as "0.9" is read as "4.7", so it takes the 3.0-and-above path.
        If (Version.StartsWith("0.")) Then
            Version = "4.7"
        End If

        NumDevices = NumDevices + 1

        Dim ver As Double
        Try
            ' Text that cannot be converted, for example "abc", also falls back to 4.7; "2.5"
            ' gives 2.5 and takes the below-3.0 path.
            ver = Convert.ToDouble(Version)
        Catch ex As Exception
            Version = "4.7"
            ver = Convert.ToDouble(Version)
        End Try

        'Shut Down Other Polling If Not Needed
        If Not IsNothing(PInterface) Then
            ' A polling PInterface stays in place for a 3.0+ device, and the call returns without
            ' raising DeviceAdded; a below-3.0 device replaces it, and a PInterface that is not
            ' polling is always torn down.
            If PInterface.IsPolling Then
                If ver < 3.0 Then
                    PInterface.StopPolling()
                    PInterface.Destroy()
                    PInterface = Nothing
                Else
                    'Ignore this call
                    Return
                End If
            Else
                'Shut Down
                PInterface.StopPolling()
                PInterface.Destroy()
                PInterface = Nothing
            End If
        End If

        If Not IsNothing(PInterface2) Then
            ' A polling PInterface2 makes a below-3.0 device be ignored; for 3.0+ it is only
            ' stopped, and the StartPolling call further down resumes it.
            If PInterface2.IsPolling Then
                If ver < 3.0 Then
                    'Ignore this call
                    Return
                Else
                    PInterface2.StopPolling()
                End If
            End If
        End If

        If ver < 3.0 Then
            'Begin Startup Version 2
            ' A driver that an earlier device below 3.0 already replaced is gone.
            If Not IsNothing(PInterface2) Then
                PInterface2.Destroy()
                PInterface2 = Nothing
            End If

            PInterface = New PollerInterface

            If IsNothing(PInterface) Then
                Return
            End If

            ' As in Init, handlers are attached before Init and StartPolling so no event is
            ' missed.
            AddHandler PInterface.AddDeviceEvent, AddressOf Me.AddDevice
            AddHandler PInterface.RemoveDeviceEvent, AddressOf Me.RemoveDevice
            AddHandler PInterface.ReceivedResponseEvent, AddressOf Me.ReceivedResponse

            PInterface.Init()
            PInterface.StartPolling()

            ' If StartPolling did not leave the driver polling, it is dropped and DeviceAdded is
            ' not raised.
            If PInterface.IsPolling = False Then
                PInterface.Destroy()
                PInterface = Nothing
                Return
            End If
        Else
            'Begin Startup Version 3
            If IsNothing(PInterface2) Then

                PInterface2 = New PollerInterface2

                If IsNothing(PInterface2) Then
                    Return
                End If

                AddHandler PInterface2.AddDeviceEvent, AddressOf Me.AddDevice
                AddHandler PInterface2.RemoveDeviceEvent, AddressOf Me.RemoveDevice
                AddHandler PInterface2.ReceivedResponseEvent, AddressOf Me.ReceivedResponse

                PInterface2.Init()
            End If

            ' This runs whether the driver was just created or already existed.
            PInterface2.StartPolling()

            If PInterface2.IsPolling = False Then
                Return
            End If
        End If

        ' Reached only when the chosen driver is polling.
        If Not IsNothing(DeviceAdded) Then
            DeviceAdded()
        End If
    End Sub


    Private Sub RemoveDevice(ByVal ID As String, ByVal Version As String)
        If (Version.StartsWith("0.")) Then
            Version = "4.7"
        End If

        ' The count drops even when the checks below end the call early.
        NumDevices = NumDevices - 1

        Dim ver As Double

        Try
            ver = Convert.ToDouble(Version)
        Catch ex As Exception
            Version = "4.7"
            ver = Convert.ToDouble(Version)
        End Try
        'Shut Down Other Polling If Not Needed
        If Not IsNothing(PInterface) Then
            ' The same keep-or-replace rule as in AddDevice, keyed on the departing device's
            ' version.
            If PInterface.IsPolling Then
                If ver < 3.0 Then
                    PInterface.StopPolling()
                    PInterface.Destroy()
                    PInterface = Nothing
                Else
                    'Ignore Call
                    Return
                End If
            Else
                'Shut Down
                PInterface.StopPolling()
                PInterface.Destroy()
                PInterface = Nothing
            End If
        End If

        ' AndAlso keeps IsPolling from being read on Nothing.
        If Not IsNothing(PInterface2) AndAlso PInterface2.IsPolling Then
            If ver < 3.0 Then
                'Ignore Call
                Return
            Else
                'Shut Down
                PInterface2.StopPolling()
                ' Polling goes on for the receivers still attached; with none, it does not start.
                PInterface2.StartPolling()
            End If
        End If

        If Not IsNothing(DeviceRemoved) Then
            DeviceRemoved()
        End If
    End Sub

    Private Sub ReceivedResponse(ByVal ID As String, ByVal Version As String, ByVal Response As String)
        ' The uid is passed as a parameter, so the ID text is never placed into the SQL itself.
        Dim comm As String = "select id from `poller`.`devices` where `uid`=@uid"
        Dim reader As MySqlDataReader
        Dim found As Boolean = False
        Dim command As MySqlCommand
        Dim devID As Int32
        Dim count As Int32 = 0

        command = New MySqlCommand(comm, conn)
        command.Parameters.AddWithValue("@uid", ID)
        reader = Nothing

        Try
            reader = command.ExecuteReader
            ' When several rows match, devID keeps the id from the last row read.
            While reader.Read
                devID = reader.GetInt32(0)
                found = True
                count = count + 1
            End While
            If count > 1 Then
                'Multiple IDs
            End If
            ' The reader is closed before the next command, because the connection allows only one
            ' open reader at a time.
            reader.Close()

            If Not found Then
                'Build new device ID
                command = New MySqlCommand("insert into poller.devices (uid, notes) values (@uid, 'Auto Generated')", conn)
                command.Parameters.AddWithValue("@uid", ID)
                reader = command.ExecuteReader
                reader.Close()

                command = New MySqlCommand(comm, conn)
                command.Parameters.AddWithValue("@uid", ID)
                reader = command.ExecuteReader
                count = 0
                found = False
                While reader.Read
                    devID = reader.GetInt32(0)
                    found = True
                    count = count + 1
                End While
                ' If the row still cannot be found, nothing is stored and ResponseReceived is not
                ' raised.
                If Not found Then
                    reader.Close()
                    'Something Went Wrong
                    Return
                End If
                If count > 1 Then
                    'Multiple IDs
                End If
                reader.Close()
            End If

            comm = "insert into poller.responses (`device_id`, `value`) values (@deviceId, @value)"
            command = New MySqlCommand(comm, conn)
            ' The response row points to the device through devID.
            command.Parameters.AddWithValue("@deviceId", Convert.ToString(devID))
            command.Parameters.AddWithValue("@value", Response)
            reader = command.ExecuteReader
            reader.Close()


        Catch ex As Exception
            ' Any database error ends the recording here, and ResponseReceived is not raised, as
            ' the response was not stored.
            If Not IsNothing(reader) Then
                reader.Close()
            End If
            Return
        End Try

        ' Raised only after the response row has been inserted.
        If Not IsNothing(ResponseReceived) Then
            ResponseReceived()
        End If
    End Sub
End Class
