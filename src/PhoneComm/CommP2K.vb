Namespace PhoneComm
''' <summary>
''' The P2K link's status codes, shared by the serial functions and CommLegacy. They carry the same
''' values as the TCStatusP2K of ClassCommObex and ClassCommBoot.
''' </summary>
Public Class CommP2K

    Public Enum TCStatusP2K
        NoErrorP2K = 0
        GenericSuccessP2K = 1

        SerialPortNotOpenP2K = -1
        Fail_SendSerialP2K = -2
        Fail_ReceiveSerialP2K = -3
        Fail_ValidateCmdP2K = -4
        Fail_NoOKResponse = -5
        Fail_NotEnoughReturnData = -6
        Fail_SequenceTagMismatch = -7

        Pass_SendSerialP2K = 2
        Pass_ReceiveSerialp2k = 3

        TCSuccess_NoDataP2K = 6
        TCSuccess_DataP2K = 8

        TCSuccess_DataPresentBitNotSet = 9
        TCSuccess_FailBitSet = 10

        UnknownErrorP2K = -999
    End Enum

End Class
End Namespace
