' Configures a multimeter through its driver for fast DC voltage sampling with a pre-trigger
' buffer, starts acquisition, and, on real hardware, polls until readings accumulate, fetches them
' and prints ten readings on each side of the trigger point. The order matters: initialize,
' configure, Initiate, then poll the reading count and Fetch. Any driver exception is printed, and
' the session is closed afterwards either way.
Option Strict On

Imports Agilent.Agilent34410.Interop
Module Module1

    Sub Main()
        Dim dmm As New Agilent34410Class()
        Dim initOptions As String
        Dim data() As Double
        ' preTrigAmt is also the index of the first post-trigger reading, and startIndex is
        ' the first pre-trigger index printed.
        Dim count, upper, preTrigAmt, startIndex, index As Int32

        'Example 4 - Logging multiple readings while using a Pre-Trigger delay


        Try
            'Initialize the driver
            'Initialize(VisaAddr, IdQuery, Reset, OptionsString)
            initOptions = "Cache=true, InterchangeCheck=false, QueryInstrStatus=false, " _
             & "RangeCheck=true, RecordCoercions=false, Simulate=true, " _
             & "DriverSetup= Model=34411A"
            ' The options string requests simulation with range checking on; the False and True
            ' arguments skip the identity query and reset the instrument.
            dmm.Initialize("TCPIP0::203.0.113.10::inst0::INSTR", False, True, initOptions)

            ' clear the status system
            dmm.Status.Clear()

            ' print a little information about the driver
            ' get identity properties
            Console.WriteLine("  Driver Initialized")
            Console.WriteLine("Revision:    " + dmm.Identity.Revision)
            Console.WriteLine("Vendor:      " + dmm.Identity.Vendor)
            Console.WriteLine("Description: " + dmm.Identity.Description)
            Console.WriteLine("Model:       " + dmm.Identity.InstrumentModel)
            Console.WriteLine("FirmwareRev: " + dmm.Identity.InstrumentFirmwareRevision)
            Console.WriteLine()

            ' Configure Measuremnt and Trigger system
            dmm.Voltage.DCVoltage.Configure(1, Agilent34410ResolutionEnum.Agilent34410ResolutionEnum_0_00000001_5_DIG)
            dmm.Voltage.DCVoltage.AutoZero = Agilent34410AutoZeroEnum.Agilent34410AutoZeroEnum_ONCE
            ' A very small NPLC keeps each reading short so the 2000-sample buffer fills quickly.
            dmm.Voltage.DCVoltage.NPLC = 0.001
            dmm.Trigger.TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceEnum_INTERNAL
            dmm.Trigger.TriggerCount = 1
            ' The trigger fires at 0.8 V on a rising edge, so the printed readings should cross
            ' that level near the trigger index.
            dmm.Trigger.TriggerLevel = 0.8
            dmm.Trigger.TriggerSlope = Agilent34410TriggerSlopeEnum.Agilent34410TriggerSlopeEnum_RISING
            dmm.Trigger.TriggerDelay = 0


            'Set up the pre-trigger function
            '2000 readings, with 1000 readings acquired before the trigger
            '(number of readings before trigger should be between 0 and num_samples-1). 
            'if pre is 0, the trigger is armed upon receipt of Init and Fetch is necessary
            'to get readings. If pre > 0, the first reading in buffer is taken immediately
            'after Init command, and the trigger waits for the level.
            dmm.Trigger.SampleCount = 2000        'number of samples per trigger
            ' PreTriggerCount must lie between 0 and SampleCount-1; 1000 of 2000 places the
            ' trigger point mid-buffer.
            dmm.Trigger.PreTriggerCount = 1000      'number of readings before trigger

            dmm.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410DataFormatEnum_REAL_32

            ' Initiate
            dmm.Measurement.Initiate()

            ' This mirrors the Simulate option passed to Initialize, so with Simulate=true the
            ' Else branch is what runs.
            If dmm.DriverOperation.Simulate = False Then
                ' wait for the sample count to be complete
                'This will also wait for the trigger...but may never see the threshold triggered at 0.8 Volts

                'SampleCount is the value stored in the hardware, and PreTriggerCount 
                'is a simulated parameter only available in the .NET driver for simulation
                'but parameters can also just be added here for any function

                count = 0
                Do
                    ' Busy-waits with no delay or timeout until the instrument reports more than
                    ' 999 stored readings.
                    count = dmm.Measurement.ReadingCount()
                Loop While count <= 999

                'read back the data
                data = dmm.Measurement.Fetch()
                upper = 0
                preTrigAmt = 0
                index = 0

                'with an 1000 sample buffer and 1000 in pre trigger
                'mode, the first post trigger index will be 1000 (at the last pre-trigger reading)    
                upper = data.GetUpperBound(0)
                ' With 2000 readings, upper is 1999 and preTrigAmt is 1000, because indices 0 to
                ' 999 hold the pre-trigger readings and index 1000 is the first post-trigger one.
                preTrigAmt = upper - 999
                ' With preTrigAmt 1000, startIndex becomes 990, so indices 990 to 999
                ' print; fewer than ten pre-trigger indices start at 0 instead.
                If preTrigAmt > 9 Then
                    startIndex = preTrigAmt - 10
                Else
                    startIndex = 0
                End If

                'Just print the last few pre-trigger readings, and the first 10 post trigger readings
                Console.WriteLine(Chr(10) + "----Last few pre-trigger readings follow:")
                For index = startIndex To preTrigAmt - 1
                    Console.WriteLine("Array index: {0} = {1}", index, data(index))
                Next

                Console.WriteLine("----First 10 Post-Trigger readings follow:")
                ' For preTrigAmt 1000 this prints indices 1000 to 1009.
                For index = preTrigAmt To preTrigAmt + 9
                    Console.WriteLine("Array index: {0} = {1}", index, data(index))
                Next

                Console.WriteLine("")
                Console.WriteLine("Note that the trigger level may have been satisfied earlier")
                Console.WriteLine("or later in the data than expected, but should be within")
                Console.WriteLine("1% of range (0.01 V on 1 Volt range).")

            Else
                Console.WriteLine("Takes measurement with Instrument only")
            End If
        Catch ex As Exception
            ' Failures anywhere in the block, including Initialize, end up here, and execution
            ' still reaches Close.
            Console.WriteLine(ex.Message)
        End Try

        ' close the dmm
        dmm.Close()

        ' Waiting for Enter keeps the console window open to read the output.
        Console.WriteLine("Done - Press Enter to Exit")
        Console.ReadLine()

    End Sub

End Module
