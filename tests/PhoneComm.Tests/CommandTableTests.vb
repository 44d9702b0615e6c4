<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CommandTableTests

    <Fact>
    Public Sub QCTableLoadsRowsUpToEOFAndSkipsSEQ()
        Dim qc As New CommQC
        Dim keys As New List(Of String)
        ' The list enumerates in table order, so comparing the key array checks both which rows
        ' loaded and their order: loading stops at the EOF row and SEQ rows are left out.
        For Each c As ClassTestCommand In qc.QCCommandList
            keys.Add(c.name)
        Next
        Assert.Equal(New String() {"VERSION_INFO", "ESN", "STATUS", "NV_READ", "NV_WRITE", "EXT_BUILD_ID", "DIAGMODE", "RAWDATA"}, keys.ToArray())
        Assert.Equal("00", qc.QCCommandList("VERSION_INFO").opcode)
        Assert.Equal("4154245143444D470D", qc.QCCommandList("DIAGMODE").opcode)
        ' RAWDATA has an empty opcode, while DIAGMODE's is a whole hex string that goes out as it
        ' stands.
        Assert.Equal("", qc.QCCommandList("RAWDATA").opcode)
        Assert.Equal("2", qc.QCCommandList("NV_READ").command_explanation)
        Assert.Equal(5, qc.QCCommandList("NV_READ").timeout)
        Assert.Equal(30, qc.QCCommandList("NV_WRITE").timeout)
        Assert.Equal(-1, qc.QCCommandList("ESN").timeout)
    End Sub

End Class
