''' <summary>
''' Holds two HuffmanNode2 references, First and Second, together in one object.
''' </summary>
Friend NotInheritable Class HuffmanPair
  Friend First As HuffmanNode2
  Friend Second As HuffmanNode2

  Public Sub New()
  End Sub
End Class
