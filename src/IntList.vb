''' <summary>
''' Growable integer list whose Add writes into a 16-slot array, doubling it when full (16 to 32),
''' and returns the new item's index. The indexer reads that array unchecked, so indexes from Count
''' up to capacity return zero, while ToArray copies only Count items.
''' </summary>
Friend Class IntList
  Private _items(15) As Integer
  Private _count As Integer

  Public ReadOnly Property Count() As Integer
    Get
      Return _count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal index As Integer) As Integer
    Get
      Return _items(index)
    End Get
  End Property

  Public Sub New()
  End Sub

  Public Function Add(ByVal value As Integer) As Integer
    If (_count = _items.Length) Then
      Dim larger(_count * 2 - 1) As Integer
      Array.Copy(_items, larger, _count)
      _items = larger
    End If
    _items(_count) = value
    Dim index As Integer = _count
    _count += 1
    Return index
  End Function

  Public Function ToArray() As Integer()
    Dim result(_count - 1) As Integer
    Array.Copy(_items, result, _count)
    Return result
  End Function
End Class
