' Stand-in for the vendor's IVI-COM drivers: the option string that both drivers' Initialize
' takes. No connection is opened; the resource string is only kept.
Friend Class DriverOptions
    Public ReadOnly Resource As String
    Public Simulate As Boolean
    Public RangeCheck As Boolean = True
    Public Model As String

    ' Reads "Name=value" items separated by commas; DriverSetup holds "Model=..." in its value,
    ' and spaces may stand on either side of each "=".
    Public Sub New(resource As String, options As String, defaultModel As String)
        Me.Resource = resource
        Model = defaultModel
        For Each item In options.Split(","c)
            Dim pair = item.Split("="c, 2)
            Dim value = pair(1).Trim()
            Select Case pair(0).Trim()
                Case "Simulate"
                    Simulate = Boolean.Parse(value)
                Case "RangeCheck"
                    RangeCheck = Boolean.Parse(value)
                Case "DriverSetup"
                    Dim setup = value.Split("="c, 2)
                    If setup(0).Trim() = "Model" Then Model = setup(1).Trim()
            End Select
        Next
    End Sub
End Class
