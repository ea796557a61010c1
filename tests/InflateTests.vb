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

    <Fact>
    Public Sub ReadLargerThanWindowKeepsTheLastStoredBytes()
        ' A 40000-byte stored block, then a last fixed block with one match of 258 bytes at
        ' distance 30000 (venc.py s:40000,f).
        Dim data(39999) As Byte
        Call New Random(5).NextBytes(data)
        Dim length As Integer = data.Length Xor 12175
        Dim stream As New System.IO.MemoryStream()
        stream.Write({2, CByte(length And 255), CByte(length >> 8)}, 0, 3)
        stream.Write(data, 0, data.Length)
        stream.Write({59, 122, 95, 42, 0}, 0, 5)
        stream.Position = 0

        Dim buffer(69999) As Byte
        Dim inflater As New Inflate.InflateStream(stream)
        Assert.Equal(40258, inflater.Read(buffer, 0, buffer.Length))
        Assert.Equal(data, buffer.Take(40000).ToArray())
        Assert.Equal(data.Skip(10000).Take(258).ToArray(), buffer.Skip(40000).Take(258).ToArray())
    End Sub
End Class
