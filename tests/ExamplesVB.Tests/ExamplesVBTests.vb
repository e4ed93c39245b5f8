' Runs the two VB programs' Main as a user does, with Enter supplied, and reads what they print;
' then Example1's waitForData against the stand-in multimeter.
Public Class ExamplesVBTests

    Private Shared Function Program(name As String) As Type
        ' The True argument makes a missing program assembly or type throw instead of giving
        ' Nothing.
        Return Type.GetType(name & ".Module1, " & name, True)
    End Function

    Private Shared Function Run(name As String) As String()
        Dim output As New StringWriter()
        Dim oldIn = Console.In, oldOut = Console.Out
        ' An empty reader ends input at once, so a program's read for Enter returns instead of
        ' blocking the test.
        Console.SetIn(New StringReader(""))
        Console.SetOut(output)
        Try
            Program(name).GetMethod("Main").Invoke(Nothing, Nothing)
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
        ' Splitting on line feeds leaves an empty last item when the output ends with a newline,
        ' which Example4's test expects.
        Return output.ToString().Replace(vbCr, "").Split(vbLf)
    End Function

    <Fact>
    Public Sub Example1PrintsThreeScansOfTenReadings()
        Dim lines = Run("Example1VB")
        Assert.Equal("  Driver Initialized", lines(0))
        Assert.Equal("Model:       34410A", lines(4))
        Dim at = 0
        For Each title In {"First Scan Results", "Second Scan Results", "Third Scan Results"}
            ' Each search starts at the previous title, so the three titles must appear in order;
            ' a missing one gives -1 and fails the check.
            at = Array.IndexOf(lines, title, at)
            Assert.True(at > 0, title)
            Dim readings = lines.Skip(at + 1).Take(10).Select(AddressOf Double.Parse)
            Assert.Equal(10, readings.Distinct().Count())
        Next
        Assert.DoesNotContain(lines, Function(line) line.StartsWith("ERROR"))
        ' The last title's ten readings fill at+1 to at+10, so the closing line is at+11.
        Assert.Equal("Done - Press Enter to Exit", lines(at + 11))
    End Sub

    <Fact>
    Public Sub Example4PassesItsModelToTheDriverAndSimulates()
        Dim lines = Run("Example4VB")
        Assert.Equal("Model:       34411A", lines(4))
        Assert.Equal({"Takes measurement with Instrument only", "Done - Press Enter to Exit", ""}, lines.Skip(7))
    End Sub

    ' Only exactly howMany readings in memory count, and a poll that never sees them gives up.
    <Fact>
    Public Sub WaitForDataWantsExactlyHowManyReadings()
        Dim waitForData = Program("Example1VB").GetMethod("waitForData", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim dmm As Agilent34410 = New Agilent34410()
        dmm.Initialize("", False, True, "Simulate=true")
        Dim wait = Function(howMany As Integer) CBool(waitForData.Invoke(Nothing, New Object() {dmm, howMany, 2000}))
        ' Reset leaves reading memory empty, so ten readings never appear and only a request for
        ' zero matches.
        Assert.False(wait(10))
        Assert.True(wait(0))
        dmm.Trigger.TriggerCount = 10
        dmm.Measurement.Initiate()
        Assert.True(wait(10))
        ' With SampleCount still 1, this leaves 12 readings, which must not count as 10.
        dmm.Trigger.TriggerCount = 12
        dmm.Measurement.Initiate()
        Assert.False(wait(10))
    End Sub

End Class
