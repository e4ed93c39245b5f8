' Stand-in for the vendor's IVI-COM driver of the 34410 multimeter family and for the meter
' itself: it declares only what the example programs call and plays the instrument in-process.
' No connection is opened; the resource string is only kept.
Namespace Agilent.Agilent34410.Interop

    Public Enum Agilent34410ResolutionEnum
        Agilent34410ResolutionDefault = 0
        Agilent34410ResolutionEnum34410Digits = 1
        Agilent34410ResolutionEnum_0_00000001_5_DIG = 2
    End Enum

    Public Enum Agilent34410AutoZeroEnum
        Agilent34410AutoZeroEnum_ONCE = 2
        Agilent34410AutoZeroEnumOnce = 2
    End Enum

    Public Enum Agilent34410AutoRangeEnum
        Agilent34410AutoRangeON = 1
    End Enum

    Public Enum Agilent34410TriggerSourceEnum
        Agilent34410TriggerSourceEnum_IMMEDIATE = 0
        Agilent34410TriggerSourceEXT = 1
        Agilent34410TriggerSourceExternal = 1
        Agilent34410TriggerSourceEnum_INTERNAL = 2
    End Enum

    Public Enum Agilent34410TriggerSlopeEnum
        Agilent34410TriggerSlopeEnum_RISING = 0
        Agilent34410TriggerSlopeEnumPositive = 0
    End Enum

    Public Enum Agilent34410DataFormatEnum
        Agilent34410FormatASCii = 0
        Agilent34410DataFormatEnum_REAL_32 = 1
        Agilent34410DataFormatPackedSingle = 1
        Agilent34410FormatDouble = 2
    End Enum

    Public Enum Agilent34410MemoryTypeEnum
        Agilent34410MemoryTypeReading = 0
        Agilent34410MemoryTypeMinimum = 0
    End Enum

    Public Enum Agilent34410MeasurementFunctionEnum
        Agilent34410MeasurementFunctionFourWireResistance = 2
    End Enum

    <ComImport, Guid("ef11cd74-027b-4129-bf88-297a9188f738"), CoClass(GetType(Agilent34410Class))>
    Public Interface Agilent34410
        Inherits IAgilent34410
    End Interface

    Public Interface IAgilent34410
        Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
        Sub Close()
        ReadOnly Property Identity As IAgilent34410Identity
        ReadOnly Property Status As IAgilent34410Status
        ReadOnly Property DriverOperation As IAgilent34410DriverOperation
        ReadOnly Property System As IAgilent34410System
        ReadOnly Property Measurement As IAgilent34410Measurement
        ReadOnly Property Trigger As IAgilent34410Trigger
        ReadOnly Property DataFormat As IAgilent34410DataFormat
        ReadOnly Property Voltage As IAgilent34410Voltage
        ReadOnly Property Resistance As IAgilent34410Resistance
        ReadOnly Property FResistance As IAgilent34410FResistance
    End Interface

    Public Interface IAgilent34410Identity
        ReadOnly Property Revision As String
        ReadOnly Property Vendor As String
        ReadOnly Property Description As String
        ReadOnly Property InstrumentModel As String
        ReadOnly Property InstrumentFirmwareRevision As String
    End Interface

    Public Interface IAgilent34410Status
        Sub Clear()
    End Interface

    Public Interface IAgilent34410DriverOperation
        ReadOnly Property Simulate As Boolean
    End Interface

    Public Interface IAgilent34410System
        Sub WaitForOperationComplete(MaxTimeMilliseconds As Integer)
    End Interface

    ' A COM interface, so that C# reads ReadingCount as an indexed property.
    <ComImport, Guid("3f298337-2cfe-4163-8233-bf5f58b7a38f")>
    Public Interface IAgilent34410Measurement
        Sub Initiate()
        Function Fetch() As Double()
        Function RemoveReadings(Count As Integer) As Double()
        ReadOnly Property ReadingCount(Optional MemoryType As Agilent34410MemoryTypeEnum = Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeReading) As Integer
        Property MeasurementFunction As Agilent34410MeasurementFunctionEnum
    End Interface

    Public Interface IAgilent34410Trigger
        Property TriggerSource As Agilent34410TriggerSourceEnum
        Property TriggerCount As Integer
        Property TriggerLevel As Double
        Property TriggerSlope As Agilent34410TriggerSlopeEnum
        Property TriggerDelay As Double
        Property SampleCount As Integer
        Property PreTriggerCount As Integer
    End Interface

    Public Interface IAgilent34410DataFormat
        Property DataFormat As Agilent34410DataFormatEnum
    End Interface

    Public Interface IAgilent34410Voltage
        ReadOnly Property DCVoltage As IAgilent34410DCVoltage
    End Interface

    Public Interface IAgilent34410DCVoltage
        Sub Configure(Range As Double, Resolution As Agilent34410ResolutionEnum)
        Property AutoZero As Agilent34410AutoZeroEnum
        Property NPLC As Double
    End Interface

    Public Interface IAgilent34410Resistance
        Sub Configure(Range As Double, Resolution As Agilent34410ResolutionEnum)
    End Interface

    Public Interface IAgilent34410FResistance
        Property AutoRange As Agilent34410AutoRangeEnum
    End Interface

    ' The driver and the meter in one object: each driver interface that the programs reach
    ' through a property of IAgilent34410 is implemented here and handed out as Me.
    Public Class Agilent34410Class
        Implements Agilent34410, IAgilent34410Identity, IAgilent34410Status, IAgilent34410DriverOperation,
            IAgilent34410System, IAgilent34410Measurement, IAgilent34410Trigger, IAgilent34410DataFormat,
            IAgilent34410Voltage, IAgilent34410DCVoltage, IAgilent34410Resistance, IAgilent34410FResistance

        Private Const DCVoltageFunction As Agilent34410MeasurementFunctionEnum = 0
        Private Const ResistanceFunction As Agilent34410MeasurementFunctionEnum = 1
        ' Volts between two DC voltage samples, and the leads' ohms that only two-wire adds.
        Private Const VoltageStep As Double = 0.001
        Private Const LeadResistance As Double = 0.5

        Private mOptions As DriverOptions
        Private ReadOnly mMemory As New List(Of Double)
        Private mRange As Double
        Private mResolution As Agilent34410ResolutionEnum
        Private mPreTriggerCount As Integer

        Public Sub New()
            Reset()
        End Sub

        Private Sub Reset()
            MeasurementFunction = DCVoltageFunction
            mRange = 10
            mResolution = Agilent34410ResolutionEnum.Agilent34410ResolutionDefault
            AutoZero = Nothing
            NPLC = 10
            AutoRange = Agilent34410AutoRangeEnum.Agilent34410AutoRangeON
            TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceEnum_IMMEDIATE
            TriggerCount = 1
            TriggerLevel = 0
            TriggerSlope = Agilent34410TriggerSlopeEnum.Agilent34410TriggerSlopeEnumPositive
            TriggerDelay = 0
            SampleCount = 1
            mPreTriggerCount = 0
            FormatSetting = Agilent34410DataFormatEnum.Agilent34410FormatASCii
            mMemory.Clear()
        End Sub

        ''' <summary>
        ''' IdQuery is ignored here, where an IVI driver would read and check the instrument's
        ''' identity; Reset restores only the stub's own settings, and the model comes from the
        ''' option string instead of from a meter.
        ''' </summary>
        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String) Implements IAgilent34410.Initialize
            mOptions = New DriverOptions(ResourceName, OptionString, "34410A")
            If Reset Then Me.Reset()
        End Sub

        Public Sub Close() Implements IAgilent34410.Close
            mOptions = Nothing
        End Sub

        Public ReadOnly Property Identity As IAgilent34410Identity Implements IAgilent34410.Identity
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Status As IAgilent34410Status Implements IAgilent34410.Status
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DriverOperation As IAgilent34410DriverOperation Implements IAgilent34410.DriverOperation
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property System As IAgilent34410System Implements IAgilent34410.System
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Measurement As IAgilent34410Measurement Implements IAgilent34410.Measurement
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Trigger As IAgilent34410Trigger Implements IAgilent34410.Trigger
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DataFormat As IAgilent34410DataFormat Implements IAgilent34410.DataFormat
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Voltage As IAgilent34410Voltage Implements IAgilent34410.Voltage
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Resistance As IAgilent34410Resistance Implements IAgilent34410.Resistance
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property FResistance As IAgilent34410FResistance Implements IAgilent34410.FResistance
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The identity strings are fixed stub text, not the revision and vendor of the real driver
        ''' or the model and firmware read from an instrument.
        ''' </summary>
        Private ReadOnly Property Revision As String Implements IAgilent34410Identity.Revision
            Get
                Return "1.0 (stand-in driver)"
            End Get
        End Property

        Private ReadOnly Property Vendor As String Implements IAgilent34410Identity.Vendor
            Get
                Return "Stand-in"
            End Get
        End Property

        Private ReadOnly Property Description As String Implements IAgilent34410Identity.Description
            Get
                Return "Stand-in for the 34410 family multimeter driver"
            End Get
        End Property

        Private ReadOnly Property InstrumentModel As String Implements IAgilent34410Identity.InstrumentModel
            Get
                Return mOptions.Model
            End Get
        End Property

        Private ReadOnly Property InstrumentFirmwareRevision As String Implements IAgilent34410Identity.InstrumentFirmwareRevision
            Get
                Return "stand-in"
            End Get
        End Property

        ' The stand-in keeps no error queue, so there is nothing to clear.
        Private Sub Clear() Implements IAgilent34410Status.Clear
        End Sub

        Private ReadOnly Property Simulate As Boolean Implements IAgilent34410DriverOperation.Simulate
            Get
                Return mOptions.Simulate
            End Get
        End Property

        ' Initiate takes every reading at once, so the operation is always complete.
        Private Sub WaitForOperationComplete(MaxTimeMilliseconds As Integer) Implements IAgilent34410System.WaitForOperationComplete
        End Sub

        ' Clears reading memory and takes TriggerCount x SampleCount readings, as if every trigger
        ' had arrived.
        Private Sub Initiate() Implements IAgilent34410Measurement.Initiate
            mMemory.Clear()
            For n = 0 To TriggerCount * SampleCount - 1
                mMemory.Add(Reading(n))
            Next
        End Sub

        ' DC voltage: each trigger's samples cross TriggerLevel in the slope's direction at index
        ' PreTriggerCount, except that an immediate trigger fires with the first reading, before
        ' the crossing. Resistance: a distinct value for each reading of a scan.
        Private Function Reading(n As Integer) As Double
            ' Unlike a real meter, nothing is measured: each reading is computed from its index
            ' and the trigger settings, while mRange, mResolution, NPLC, AutoZero and TriggerDelay
            ' are only stored and change no reading.
            Select Case MeasurementFunction
                Case DCVoltageFunction
                    Dim direction = If(TriggerSlope = Agilent34410TriggerSlopeEnum.Agilent34410TriggerSlopeEnumPositive, 1, -1)
                    Dim crossing = If(TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceEnum_IMMEDIATE, SampleCount, mPreTriggerCount)
                    Return TriggerLevel + direction * VoltageStep * (n Mod SampleCount - crossing + 0.5)
                Case ResistanceFunction
                    Return 100 * (n + 1) + LeadResistance
                Case Else
                    Return 100 * (n + 1)
            End Select
        End Function

        ' The 32-bit format hands readings over at single precision.
        Private Function Transfer(readings As IEnumerable(Of Double)) As Double()
            If FormatSetting = Agilent34410DataFormatEnum.Agilent34410DataFormatPackedSingle Then
                Return readings.Select(Function(r) CDbl(CSng(r))).ToArray()
            End If
            Return readings.ToArray()
        End Function

        Private Function Fetch() As Double() Implements IAgilent34410Measurement.Fetch
            Return Transfer(mMemory)
        End Function

        Private Function RemoveReadings(Count As Integer) As Double() Implements IAgilent34410Measurement.RemoveReadings
            Dim oldest = Transfer(mMemory.Take(Count))
            mMemory.RemoveRange(0, Count)
            Return oldest
        End Function

        Private ReadOnly Property ReadingCount(Optional MemoryType As Agilent34410MemoryTypeEnum = Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeReading) As Integer Implements IAgilent34410Measurement.ReadingCount
            Get
                Return mMemory.Count
            End Get
        End Property

        Private Property MeasurementFunction As Agilent34410MeasurementFunctionEnum Implements IAgilent34410Measurement.MeasurementFunction
        Private Property TriggerSource As Agilent34410TriggerSourceEnum Implements IAgilent34410Trigger.TriggerSource
        Private Property TriggerCount As Integer Implements IAgilent34410Trigger.TriggerCount
        Private Property TriggerLevel As Double Implements IAgilent34410Trigger.TriggerLevel
        Private Property TriggerSlope As Agilent34410TriggerSlopeEnum Implements IAgilent34410Trigger.TriggerSlope
        Private Property TriggerDelay As Double Implements IAgilent34410Trigger.TriggerDelay

        Private Property SampleCount As Integer Implements IAgilent34410Trigger.SampleCount

        ' With range checking on, the pre-trigger count must lie between 0 and SampleCount-1.
        Private Property PreTriggerCount As Integer Implements IAgilent34410Trigger.PreTriggerCount
            Get
                Return mPreTriggerCount
            End Get
            Set(value As Integer)
                If mOptions.RangeCheck AndAlso (value < 0 OrElse value > SampleCount - 1) Then
                    Throw New COMException(String.Format("PreTriggerCount {0} is out of range: it must lie between 0 and {1} (SampleCount-1)", value, SampleCount - 1))
                End If
                mPreTriggerCount = value
            End Set
        End Property

        Private Property FormatSetting As Agilent34410DataFormatEnum Implements IAgilent34410DataFormat.DataFormat

        Private ReadOnly Property DCVoltage As IAgilent34410DCVoltage Implements IAgilent34410Voltage.DCVoltage
            Get
                Return Me
            End Get
        End Property

        Private Sub ConfigureDCVoltage(Range As Double, Resolution As Agilent34410ResolutionEnum) Implements IAgilent34410DCVoltage.Configure
            MeasurementFunction = DCVoltageFunction
            mRange = Range
            mResolution = Resolution
        End Sub

        Private Property AutoZero As Agilent34410AutoZeroEnum Implements IAgilent34410DCVoltage.AutoZero
        Private Property NPLC As Double Implements IAgilent34410DCVoltage.NPLC

        Private Sub ConfigureResistance(Range As Double, Resolution As Agilent34410ResolutionEnum) Implements IAgilent34410Resistance.Configure
            MeasurementFunction = ResistanceFunction
            mRange = Range
            mResolution = Resolution
        End Sub

        Private Property AutoRange As Agilent34410AutoRangeEnum Implements IAgilent34410FResistance.AutoRange

    End Class

End Namespace
