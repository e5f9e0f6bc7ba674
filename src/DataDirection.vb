''' <summary>
''' Which way a SerialDataPacket went. Every value other than Transmit is shown as received
''' data.
''' </summary>
Public Enum DataDirection
    Transmit
    Receive
End Enum
