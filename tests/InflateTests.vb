Public Class InflateTests
    Private Shared Function Decompress(ByVal data As Byte()) As Byte()
        Dim output As New System.IO.MemoryStream()
        Inflate.Decompress(New System.IO.MemoryStream(data), output)
        Return output.ToArray()
    End Function

    ' A stored, a fixed and a dynamic block (venc.py sfd); matches in the last two reach back
    ' into the blocks before them.
    Private Shared ReadOnly MixedBlocks As Byte() = {2, 146, 47, 116, 104, 101, 32, 113, 117, 105, 99, 107, 32, 98, 114, 111, 119, 110, 32, 102, 111, 120, 32, 106, 117, 109, 112, 115, 59, 32, 116, 104, 138, 41, 149, 151, 8, 151, 1, 100, 91, 142, 137, 0, 0, 0, 8, 0, 86, 145, 64, 39, 147, 179, 232, 63, 42, 32, 192, 63, 4, 89, 41, 7}
    Private Const MixedText As String = "the quick brown fox jumps; the quick brown fox naps; the quick brown fox jumps again."

    <Fact>
    Public Sub DecompressesStoredFixedAndDynamicBlocks()
        Assert.Equal(MixedText, System.Text.Encoding.ASCII.GetString(Decompress(MixedBlocks)))
    End Sub
End Class
