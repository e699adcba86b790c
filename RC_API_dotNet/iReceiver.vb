''' <summary>
''' Defines what a receiver must provide: read-only identity and state properties, a settable
''' channel, and methods that open or close the device and either start polling in one of three ways
''' or end it, each returning a Boolean. Results come back through five events that pass the sending
''' receiver by reference; all of them except PacketError also carry a device ID.
''' </summary>
Friend Interface iReceiver

#Region "Properties"

    ReadOnly Property SerialNumber As String
    ReadOnly Property Version As String
    ReadOnly Property Type As String
    ReadOnly Property Description As String
    ReadOnly Property IsOpen As Boolean
    ReadOnly Property USBSerialNumber As String
    ReadOnly Property UserArea As String
    Property Channel As String

#End Region

#Region "Methods"

    Function Open() As Boolean
    Function Close() As Boolean
    Function StartPolling() As Boolean
    Function StartCorrectPolling(ByVal Valid As String) As Boolean
    Function StartUserDataPolling() As Boolean
    Function EndPolling() As Boolean

#End Region

#Region "Events"

    Event Response(ByRef Sender As iReceiver, ByVal DeviceId As String, ByVal Response As String)
    Event Feedback(ByRef Sender As iReceiver, ByVal DeviceId As String, ByVal Response As String)
    Event TestData(ByRef Sender As iReceiver, ByVal DeviceId As String, ByVal Control As String, ByVal Data() As String)
    Event UserData(ByRef Sender As iReceiver, ByVal DeviceId As String, ByVal Control As String, ByVal FName As String, ByVal LName As String, ByVal UserData As String)
    Event PacketError(ByRef Sender As iReceiver, ByVal Data As String)

#End Region

End Interface
