''' <summary>
''' Binary tree node holding a leaf flag, a 16-bit symbol and two child links.
''' </summary>
Friend NotInheritable Class HuffmanNode2
  Friend IsLeaf As Boolean
  Friend Symbol As UShort
  Friend Left As HuffmanNode2
  Friend Right As HuffmanNode2

  Public Sub New()
  End Sub
End Class
