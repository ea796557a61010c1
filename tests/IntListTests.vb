Public Class IntListTests
    <Fact>
    Public Sub KeepsEveryValuePastItsFirstSlots()
        Dim list As New IntList()
        Assert.Empty(list.ToArray())
        For i As Integer = 0 To 39
            Assert.Equal(i, list.Add(i * 3))
        Next
        Assert.Equal(Enumerable.Range(0, 40).Select(Function(i) i * 3).ToArray(), list.ToArray())
    End Sub
End Class
