Public Class InflateTests
    ' A stored, a fixed and a dynamic block (venc.py sfd); matches in the last two reach back
    ' into the blocks before them, a match overlaps itself ("again, " 13 bytes at 7), and the
    ' dynamic block's code lengths repeat (symbol 16).
    Private Shared ReadOnly MixedBlocks As Byte() = {2, 171, 47, 116, 104, 101, 32, 113, 117, 105, 99, 107, 32, 98, 114, 111, 119, 110, 32, 102, 111, 120, 32, 106, 117, 109, 112, 115, 59, 32, 116, 104, 101, 32, 113, 117, 105, 99, 107, 138, 36, 149, 151, 136, 67, 6, 144, 106, 121, 181, 2, 0, 128, 0, 0, 184, 138, 1, 60, 3, 216, 70, 242, 20, 209, 111, 122, 65, 146, 46, 221, 37, 16, 21, 115, 124, 48, 68, 86, 15, 45}
    Private Const MixedText As String = "the quick brown fox jumps; the quick brown fox naps; the quick brown fox jumps again, again, again: vwxyz."

    <Fact>
    Public Sub DecompressesStoredFixedAndDynamicBlocks()
        Dim output As New System.IO.MemoryStream()
        Inflate.Decompress(New System.IO.MemoryStream(MixedBlocks), output)
        Assert.Equal(MixedText, System.Text.Encoding.ASCII.GetString(output.ToArray()))

        output = New System.IO.MemoryStream()
        Inflate.Decompress(New OneByteStream(MixedBlocks), output)
        Assert.Equal(MixedText, System.Text.Encoding.ASCII.GetString(output.ToArray()))
    End Sub

    ' Returns at most one byte a Read, as a network stream may.
    Private NotInheritable Class OneByteStream
        Inherits System.IO.MemoryStream

        Public Sub New(ByVal data As Byte())
            MyBase.New(data)
        End Sub

        Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            Return MyBase.Read(buffer, offset, Math.Min(count, 1))
        End Function
    End Class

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

    <Fact>
    Public Sub ReadsInSmallPiecesAcrossMatches()
        Dim inflater As New Inflate.InflateStream(New System.IO.MemoryStream(MixedBlocks))
        Dim buffer(6) As Byte
        Dim output As New System.IO.MemoryStream()
        Assert.Equal(0, inflater.Read(buffer, 0, 0))
        Do
            Dim count As Integer = inflater.Read(buffer, 0, buffer.Length)
            If count = 0 Then
                Exit Do
            End If
            output.Write(buffer, 0, count)
        Loop
        Assert.Equal(MixedText, System.Text.Encoding.ASCII.GetString(output.ToArray()))
        Assert.Equal(0, inflater.Read(buffer, 0, buffer.Length))
    End Sub

    <Fact>
    Public Sub SkipAndDrain()
        Dim inflater As New Inflate.InflateStream(New System.IO.MemoryStream(MixedBlocks))
        Dim buffer(9) As Byte
        Assert.True(inflater.Skip(40))
        Assert.Equal(10, inflater.Read(buffer, 0, 10))
        Assert.Equal(MixedText.Substring(40, 10), System.Text.Encoding.ASCII.GetString(buffer))
        Assert.False(inflater.Skip(MixedText.Length))

        ' 1300 times "a" in a fixed block (venc.py f), more than one read of Drain takes.
        inflater = New Inflate.InflateStream(New System.IO.MemoryStream(New Byte() {155, 56, 10, 70, 193, 40, 24, 5, 163, 0, 14, 0}))
        inflater.Drain()
        Assert.Equal(0, inflater.Read(buffer, 0, 10))
    End Sub
End Class
