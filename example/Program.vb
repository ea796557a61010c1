' Decompresses the file named by the first argument into the file named by the second.
Module Program
    Sub Main(ByVal args As String())
        Using input As System.IO.Stream = System.IO.File.OpenRead(args(0)),
              output As System.IO.Stream = System.IO.File.Create(args(1))
            Inflate.Decompress(input, output)
        End Using
    End Sub
End Module
