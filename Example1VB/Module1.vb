' Runs three externally triggered resistance scans over the channels in the scan list, using a
' bench multimeter and a switching mainframe through their IVI-COM drivers. For each scan the
' multimeter is armed with Initiate before the mainframe starts scanning, so each channel advance
' finds it already waiting for a trigger. The second and third scans switch to four-wire mode and
' poll reading memory through waitForData before removing exactly ten readings. A failed poll
' jumps to DoneEarly, and an exception prints its message, so both drivers are closed either way.
Imports Agilent.Agilent34410.Interop
Imports Agilent.Agilent34980A.Interop

Module Module1

   Sub Main()

      Dim dmm As Agilent34410
      Dim mainframe As IAgilent34980A2
      ' Set scan list
      Const scanListString As String = "3001:3010"
      Dim initOptions As String
      Dim vals() As Double
      Dim i, trigCount As Integer
      Dim sVals() As Double
      Dim rVals() As Double

      dmm = New Agilent34410()
      mainframe = New Agilent34980A()

      Try
         ' Simulate=true makes both drivers run without hardware; the raw SCPI write below and the
         ' second-scan error message are skipped in that mode.
         initOptions = "Cache=true, InterchangeCheck=false, QueryInstrStatus=false, RangeCheck=true, RecordCoercions=false, Simulate=true"

         dmm.Initialize("TCPIP0::dmm.example::inst0::INSTR", _
                        False, True, _
                        initOptions)
         dmm.Status.Clear()
         mainframe.Initialize("TCPIP0::203.0.113.10::inst0::INSTR", _
                              False, True, _
                              initOptions)
         mainframe.Status.Clear()

         Console.WriteLine("  Driver Initialized")
         Console.WriteLine("Revision:    " + dmm.Identity.Revision)
         Console.WriteLine("Vendor:      " + dmm.Identity.Vendor)
         Console.WriteLine("Description: " + dmm.Identity.Description)
         Console.WriteLine("Model:       " + dmm.Identity.InstrumentModel)
         Console.WriteLine("FirmwareRev: " + dmm.Identity.InstrumentFirmwareRevision)
         Console.WriteLine()


         ' Turn off mainframe's internal DMM
         If mainframe.System.DMMInstalled Then
            mainframe.System.DMMEnabled = False
         End If

         ' Setup for a resistance scan with external trigger
         mainframe.Route.Close("2807")
         dmm.Resistance.Configure(-1, Agilent34410ResolutionEnum.Agilent34410ResolutionDefault)
         dmm.Trigger.TriggerSource = Agilent34410TriggerSourceEnum.Agilent34410TriggerSourceEXT
         ' Ten triggers match the ten channels 3001 to 3010, and the later waitForData and
         ' RemoveReadings calls also expect ten.
         dmm.Trigger.TriggerCount = 10

         ' Put the DMM on a "READ" command
         dmm.Measurement.Initiate()
         trigCount = dmm.Trigger.TriggerCount
         mainframe.Scan.ScanList = scanListString

         ' Trigger the DMM
         If (Not dmm.DriverOperation.Simulate) Then
            ' The raw SCPI command has no driver property here, so it is sent through the VISA
            ' formatted I/O interface obtained by casting mainframe.System.IO.
            CType(mainframe.System.IO, Ivi.Visa.Interop.IFormattedIO488).IO.WriteString("ROUT:CHAN:ADV:SOUR EXT")
         End If
         ' The scan starts only after the multimeter was initiated above, so the multimeter is
         ' already waiting for the external triggers.
         mainframe.Measurement.Initiate()
         mainframe.System.WaitForOperationComplete(3000)

         ' Fetch and print the readings
         vals = dmm.Measurement.Fetch
         Console.WriteLine(vbNewLine & "First Scan Results")
         For i = 0 To vals.Length - 1
            Console.WriteLine("{0}", vals(i))
         Next

         ' Setup for a four wire resistance scan, changing mode on then the DMM kicks off another scan when triggered
         mainframe.Route.FWire(scanListString) = True
         ' Four-wire pairing on the scan list and four-wire mode on the multimeter are both set
         ' before the next Initiate.
         dmm.Measurement.MeasurementFunction = Agilent34410MeasurementFunctionEnum.Agilent34410MeasurementFunctionFourWireResistance
         dmm.FResistance.AutoRange = Agilent34410AutoRangeEnum.Agilent34410AutoRangeON

         ' Put the DMM on a "READ" command
         dmm.Measurement.Initiate()
         trigCount = dmm.Trigger.TriggerCount
         ' Trigger the DMM
         mainframe.Measurement.Initiate()

         mainframe.System.WaitForOperationComplete(3000)

         ' ASCII here and Double for the third scan; RemoveReadings returns a Double array in both
         ' cases.
         dmm.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410FormatASCii

         ' RemoveReadings takes the ten readings out of memory, so the third scan's count starts
         ' again from zero.
         If (waitForData(dmm, 10, 2000)) Then ' poll up to 2000 times for the readings
            ' Fetch and print the readings
            sVals = dmm.Measurement.RemoveReadings(10)


            Console.WriteLine(vbNewLine & "Second Scan Results")
            For i = 0 To sVals.Length - 1
               Console.WriteLine("{0}", sVals(i))
            Next
         Else
            ' In simulation the message is suppressed, but the jump to DoneEarly still skips the
            ' third scan.
            If (Not dmm.DriverOperation.Simulate) Then
               Console.WriteLine("ERROR: 2nd Group: 10 readings did not become available!!  Exiting.")
            End If

            ' DoneEarly lies inside the Try, so both drivers are still closed below.
            GoTo DoneEarly
         End If

         dmm.System.WaitForOperationComplete(3)

         ' Now put the DMM on a "READ" command
         dmm.Measurement.Initiate()
         trigCount = dmm.Trigger.TriggerCount

         ' Trigger the DMM
         mainframe.Measurement.Initiate()
         mainframe.System.WaitForOperationComplete(3000)

         dmm.DataFormat.DataFormat = Agilent34410DataFormatEnum.Agilent34410FormatDouble

         If (waitForData(dmm, 10, 2000)) Then ' poll up to 2000 times for the readings
            ' Fetch and print the readings
            rVals = dmm.Measurement.RemoveReadings(10)

            Console.WriteLine(vbNewLine & "Third Scan Results")
            For i = 0 To rVals.Length - 1
               Console.WriteLine("{0}", rVals(i))
            Next
         Else
            Console.WriteLine("ERROR: 3rd Group: 10 readings did not become available!!  Exiting.")
            GoTo DoneEarly
         End If

DoneEarly:
      Catch ex As Exception
         Console.WriteLine(ex.Message)
      End Try

      dmm.Close()
      mainframe.Close()

      Console.WriteLine("Done - Press Enter to Exit")
      Console.ReadLine()


   End Sub

   ''' <summary>
   ''' Queries ReadingCount with no delay between polls until it reaches howMany. The try check
   ''' comes after each query, so with numTrys 2000 the 2001st result is dropped and False is
   ''' returned. With howMany 0 the loop never runs and True is returned at once.
   ''' </summary>
   Private Function waitForData(ByVal driver As IAgilent34410, ByVal howMany As Integer, ByVal numTrys As Integer) As Boolean

      Dim readingCount As Integer = 0
      Dim trys As Integer = 0

      Do While readingCount < howMany
         readingCount = driver.Measurement.ReadingCount(Agilent34410MemoryTypeEnum.Agilent34410MemoryTypeReading)
         trys += 1
         If (trys > numTrys) Then
            Return False
         End If
      Loop
      ' An overshoot also fails; for example, 12 readings against howMany 10 returns False.
      If readingCount <> howMany Then
         Return False
      End If
      Return True

   End Function

End Module
