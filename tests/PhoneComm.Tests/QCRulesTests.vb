''' <summary>
''' Checks CommQC's frame rules without a port: CRC, escaping and reply validation. A frame is the
''' payload, then two CRC bytes, then 7E, so the CRC of 4B0F0000 is BB60 and the full frame is
''' 4B0F0000BB607E. Escaping turns 7D into 7D5D and 7E into 7D5E, so 017D7E02 becomes 017D5D7D5E02
''' and back again, while a 7D followed by any other byte stays. A NORMAL reply fails without its
''' closing 7E, with a leading 13, 14, 15 or 18, or with a wrong CRC. On success HexOut drops a
''' matching opcode (giving 0F0000) but keeps one that differs. RAW replies come back unescaped with
''' their 7E, and DIAGMODE replies pass or fail by content.
''' </summary>
Public Class QCRulesTests

    Private ReadOnly QC As CommQC = ModuleGlobalVariables.CommQC

    Private Function Crc(ByVal HexIn As String) As String
        Dim out As String = Nothing
        QC.CalculateCRC(HexIn, out, False)
        Return out
    End Function

    <Fact>
    Public Sub CRCMatchesKnownFrames()
        Assert.Equal("78F0", Crc("00"))
        Assert.Equal("BB60", Crc("4B0F0000"))
        Assert.Equal("143A", Crc("0C"))
    End Sub

    <Fact>
    Public Sub EscapingRoundTripsAndLeavesOtherSevenDPairs()
        Dim escaped As String = Nothing, plain As String = Nothing
        QC.Convert_To_Escape("017D7E02", escaped)
        Assert.Equal("017D5D7D5E02", escaped)
        QC.Convert_From_Escape(escaped, plain)
        Assert.Equal("017D7E02", plain)
        QC.Convert_From_Escape("7D0102", plain)
        Assert.Equal("7D0102", plain)
    End Sub

    <Fact>
    Public Sub ValidationChecksFrameCRCAndOpcode()
        Dim out As String = Nothing
        Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("NORMAL", "4B", "", "4B0F0000BB60", out))
        For Each lead As String In New String() {"13", "14", "15", "18"}
            Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("NORMAL", "4B", "", lead & "4B0F0000BB607E", out))
        Next
        Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("NORMAL", "4B", "", "4B0F0000BB617E", out))
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, QC.ValidateCmdQC("NORMAL", "4B", "", "4B0F0000BB607E", out))
        Assert.Equal("0F0000", out)
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, QC.ValidateCmdQC("NORMAL", "26", "", "4B0F0000BB607E", out))
        Assert.Equal("4B0F0000", out)
    End Sub

    <Fact>
    Public Sub RawAndDiagModeRepliesAreCheckedByContent()
        Dim out As String = Nothing
        Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("RAW", "", "4B0F", "134B0F7E", out))
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, QC.ValidateCmdQC("RAW", "", "4B0F", "4B7D5E7E", out))
        Assert.Equal("4B7E7E", out)
        Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("RAW", "", "4B0F", "0102", out))
        Assert.Equal(CommQC.TCStatusQC.TCSuccess_DataQC, QC.ValidateCmdQC("DIAGMODE", "", "4154245143444D470D", "4154245143440D0A4F4B", out))
        Assert.Equal(CommQC.TCStatusQC.Fail_ValidateCmdQC, QC.ValidateCmdQC("DIAGMODE", "", "4154245143444D470D", "4552524F52", out))
    End Sub

End Class
