Namespace SMS
    Public NotInheritable Class SMSLogActions
        Private Sub New()
        End Sub

        ''' <summary>Status of an SMS profile (SMD suspend flag: blank, C or S).</summary>
        Public Enum enuAfterSMSStatus As Byte
            [Default]
            Closed
            Suspended
        End Enum
    End Class

    ''' <summary>Serial speeds offered for the GSM modem.</summary>
    Public Enum ComBaudRate
        B2400 = 2400
        B4800 = 4800
        B9600 = 9600
        B19200 = 19200
        B38400 = 38400
        B57600 = 57600
        B115200 = 115200
    End Enum
End Namespace
