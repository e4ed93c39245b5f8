' Stand-in for the VISA COM formatted I/O interfaces; the switching mainframe stand-in
' implements them for the raw SCPI commands it understands.
Namespace Ivi.Visa.Interop

    Public Interface IMessage
        Sub WriteString(data As String)
    End Interface

    Public Interface IFormattedIO488
        ReadOnly Property IO As IMessage
    End Interface

End Namespace
