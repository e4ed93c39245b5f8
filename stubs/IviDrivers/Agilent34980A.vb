' Stand-in for the vendor's IVI-COM driver of the 34980A switching mainframe and for the
' mainframe itself: it declares only what Example1 calls and plays the instrument in-process.
' No connection is opened; the resource string is only kept.
Namespace Agilent.Agilent34980A.Interop

    <ComImport, Guid("8900dee8-111f-4a9d-bbab-2bc618282541"), CoClass(GetType(Agilent34980AClass))>
    Public Interface Agilent34980A
        Inherits IAgilent34980A2
    End Interface

    Public Interface IAgilent34980A2
        Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
        Sub Close()
        ReadOnly Property Status As IAgilent34980AStatus
        ReadOnly Property System As IAgilent34980ASystem
        ReadOnly Property Route As IAgilent34980ARoute
        ReadOnly Property Scan As IAgilent34980AScan
        ReadOnly Property Measurement As IAgilent34980AMeasurement
    End Interface

    Public Interface IAgilent34980AStatus
        Sub Clear()
    End Interface

    Public Interface IAgilent34980ASystem
        ReadOnly Property DMMInstalled As Boolean
        Property DMMEnabled As Boolean
        ReadOnly Property IO As Object
        Sub WaitForOperationComplete(MaxTimeMilliseconds As Integer)
    End Interface

    Public Interface IAgilent34980ARoute
        Sub Close(ChannelList As String)
        Property FWire(ChannelList As String) As Boolean
    End Interface

    Public Interface IAgilent34980AScan
        Property ScanList As String
    End Interface

    Public Interface IAgilent34980AMeasurement
        Sub Initiate()
    End Interface

    ' The driver and the mainframe in one object: each driver interface that the program reaches
    ' through a property of IAgilent34980A2, and the VISA I/O behind System.IO, is handed out as Me.
    Public Class Agilent34980AClass
        Implements Agilent34980A, IAgilent34980AStatus, IAgilent34980ASystem, IAgilent34980ARoute,
            IAgilent34980AScan, IAgilent34980AMeasurement, IFormattedIO488, IMessage

        Private mOptions As DriverOptions
        Private ReadOnly mClosed As New HashSet(Of Integer)
        Private ReadOnly mFourWire As New HashSet(Of Integer)
        Private mAdvanceSource As String

        Public Sub New()
            Reset()
        End Sub

        Private Sub Reset()
            DMMEnabled = True
            mClosed.Clear()
            mFourWire.Clear()
            ScanList = ""
            mAdvanceSource = "IMM"
        End Sub

        ' Expands a channel list such as "3001:3010" or "2807,2810" into channel numbers.
        Private Shared Iterator Function Channels(list As String) As IEnumerable(Of Integer)
            For Each part In list.Split(","c)
                Dim ends = part.Split(":"c)
                For channel = CInt(ends(0)) To CInt(ends(ends.Length - 1))
                    Yield channel
                Next
            Next
        End Function

        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String) Implements IAgilent34980A2.Initialize
            mOptions = New DriverOptions(ResourceName, OptionString, "34980A")
            If Reset Then Me.Reset()
        End Sub

        Public Sub Close() Implements IAgilent34980A2.Close
            mOptions = Nothing
        End Sub

        Public ReadOnly Property Status As IAgilent34980AStatus Implements IAgilent34980A2.Status
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property System As IAgilent34980ASystem Implements IAgilent34980A2.System
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Route As IAgilent34980ARoute Implements IAgilent34980A2.Route
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Scan As IAgilent34980AScan Implements IAgilent34980A2.Scan
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Measurement As IAgilent34980AMeasurement Implements IAgilent34980A2.Measurement
            Get
                Return Me
            End Get
        End Property

        ' The stand-in keeps no error queue, so there is nothing to clear.
        Private Sub Clear() Implements IAgilent34980AStatus.Clear
        End Sub

        ' The stand-in mainframe carries its internal multimeter.
        Private ReadOnly Property DMMInstalled As Boolean Implements IAgilent34980ASystem.DMMInstalled
            Get
                Return True
            End Get
        End Property

        Private Property DMMEnabled As Boolean Implements IAgilent34980ASystem.DMMEnabled

        Private ReadOnly Property IO As Object Implements IAgilent34980ASystem.IO
            Get
                Return Me
            End Get
        End Property

        ' A scan runs to its end inside Initiate, so the operation is always complete.
        Private Sub WaitForOperationComplete(MaxTimeMilliseconds As Integer) Implements IAgilent34980ASystem.WaitForOperationComplete
        End Sub

        Private Sub CloseChannels(ChannelList As String) Implements IAgilent34980ARoute.Close
            mClosed.UnionWith(Channels(ChannelList))
        End Sub

        Private Property FWire(ChannelList As String) As Boolean Implements IAgilent34980ARoute.FWire
            Get
                Return Channels(ChannelList).All(AddressOf mFourWire.Contains)
            End Get
            Set(value As Boolean)
                If value Then
                    mFourWire.UnionWith(Channels(ChannelList))
                Else
                    mFourWire.ExceptWith(Channels(ChannelList))
                End If
            End Set
        End Property

        Private Property ScanList As String Implements IAgilent34980AScan.ScanList

        ' Runs the scan: the channels of the scan list are opened first, then each is closed in
        ' turn for its measurement and opened again before the next.
        Private Sub Initiate() Implements IAgilent34980AMeasurement.Initiate
            mClosed.ExceptWith(Channels(ScanList))
        End Sub

        Private ReadOnly Property MessageIO As IMessage Implements IFormattedIO488.IO
            Get
                Return Me
            End Get
        End Property

        ' Takes the one raw SCPI command the program sends, which sets the channel advance source.
        Private Sub WriteString(data As String) Implements IMessage.WriteString
            Dim parts = data.Trim().Split(" "c, 2)
            If parts.Length <> 2 OrElse parts(0).ToUpperInvariant() <> "ROUT:CHAN:ADV:SOUR" Then
                Throw New COMException("Undefined command: " & data)
            End If
            mAdvanceSource = parts(1).Trim()
        End Sub

    End Class

End Namespace
