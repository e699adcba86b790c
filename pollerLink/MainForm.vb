''' <summary>
''' The main window: the database address, and the device and response counts of a running Poller.
''' </summary>
Public Class MainForm
    Inherits Form

    Public WithEvents Address As New TextBox With {.Text = "127.0.0.1", .Width = 200}
    Public Counts As New Label With {.Top = 30, .AutoSize = True}
    Public ThePoller As New Poller
    Public Responses As Integer

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Text = "pollerLink"
        Controls.AddRange({Address, Counts})
        ThePoller.DeviceAdded = AddressOf ShowCounts
        ThePoller.DeviceRemoved = AddressOf ShowCounts
        ThePoller.ResponseReceived = AddressOf CountResponse
        ThePoller.Init(Address.Text)
        ShowCounts()
        MyBase.OnLoad(e)
    End Sub

    ' Poller calls back from driver threads, so the label is updated on the window's own thread.
    Sub ShowCounts()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ShowCounts))
            Return
        End If
        Counts.Text = "Devices: " & ThePoller.NumDevices & "   Responses: " & Responses
    End Sub

    Sub CountResponse()
        Threading.Interlocked.Increment(Responses)
        ShowCounts()
    End Sub

    Private Sub Address_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Address.TextChanged
        ThePoller.SetIP(Address.Text)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ThePoller.Destroy()
        MyBase.OnFormClosed(e)
    End Sub
End Class
