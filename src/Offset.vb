''' <summary>
''' A Huffman code: X is the code and Y its length in bits.
''' </summary>
Friend Structure Offset
    Friend X As Integer
    Friend Y As Integer
End Structure
