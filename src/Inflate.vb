Option Strict Off
Option Explicit On

#Region "Tree"

Friend Class IntBuffer
    Private _items(15) As Integer
    Private _count As Integer

    '''-------------------------------------------------------------------------
    ''' <summary>
    ''' Returns the value at a given index into the array
    ''' </summary>
    '''-------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal index As Integer) As Integer
        Get
            Return _items(index)
        End Get
    End Property

    '''-------------------------------------------------------------------------
    ''' <summary>
    ''' Number of values in the list
    ''' </summary>
    '''-------------------------------------------------------------------------
    ReadOnly Property Count() As Integer
        Get
            Return _count
        End Get
    End Property

    Public Function Add(ByVal value As Integer) As Integer
        If (_count = _items.Length) Then
            Dim grown(_count * 2 - 1) As Integer
            Array.Copy(_items, 0, grown, 0, _count)
            _items = grown
        End If

        _items(_count) = value
        _count += 1
        Return _count - 1
    End Function

    '''-------------------------------------------------------------------------
    ''' <summary>
    ''' Get the complete list as an array
    ''' </summary>
    '''-------------------------------------------------------------------------
    Public Function ToArray() As Integer()
        Dim result(_count - 1) As Integer
        Array.Copy(_items, 0, result, 0, _count)
        Return result
    End Function
End Class
#End Region

#Region "Inflater"

Friend NotInheritable Class HuffmanNode
    Friend IsLeaf As Boolean
    Friend Symbol As UShort
    Friend Left As HuffmanNode
    Friend Right As HuffmanNode
End Class

Friend NotInheritable Class CodeTrees
    Friend Literals As HuffmanNode
    Friend Distances As HuffmanNode
End Class

' Decompresses a stream of compressed blocks
Friend NotInheritable Class Inflate

    Public Shared Sub Decompress(ByVal input As System.IO.Stream, ByVal output As System.IO.Stream)
        Dim buffer(4095) As Byte
        Dim inflater As Inflate.InflateStream
        inflater = New Inflate.InflateStream(input)
        Do
            Dim count As Integer
            count = inflater.Read(buffer, 0, buffer.Length)
            If count <= 0 Then
                Exit Do
            End If
            output.Write(buffer, 0, count)
        Loop
    End Sub

    ''' <summary>
    ''' Create an inflater.
    ''' </summary>
    Public Sub New()
    End Sub

    Public NotInheritable Class InflateStream
        ' Input source stream
        Private _input As Inflate.BitReader
        Private _trees As CodeTrees
        Private _lastBlock As Boolean
        Private _storedRemaining As Integer
        Private _blockStart As Long
        Private _blockEnd As Long
        Private _finished As Boolean
        Private _pendingLength As Integer
        Private _blockDone As Boolean

        ''' ---------------------------------------------------------------------------------------------
        ''' <summary>
        ''' output window - 32k
        ''' </summary>
        ''' ---------------------------------------------------------------------------------------------
        Private _window As Inflate.OutputWindow = New Inflate.OutputWindow(32769)

        Private _blockType As Integer = -1

        Private _distance As Integer = -1

        Public Sub New(ByVal input As System.IO.Stream)
            _input = New Inflate.BitReader(input)
        End Sub

        ''' ----------------------------------------------------------------------
        ''' <summary>
        ''' Read uncompressed data into the buffer.
        ''' </summary>
        ''' <param name="buffer">Read buffer</param>
        ''' <param name="offset">Offset where writing starts</param>
        ''' <param name="count">Maximum number of bytes to read</param>
        ''' -----------------------------------------------------------------------
        Public Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            If count = 0 Then
                Return 0
            End If
            If _finished Then
                Return 0
            End If
            Dim total As Integer = 0
            Do While total < count
                Do While _blockType < 0 AndAlso Not _finished
                    _finished = Not ReadBlockHeader()
                Loop
                If _finished Then
                    Exit Do
                End If
                Dim bytesRead As Integer
                bytesRead = InflateBlock(buffer, offset + total, count - total)
                If bytesRead <= 0 Then
                    _blockType = -1
                Else
                    total += bytesRead
                End If
            Loop
            Return total
        End Function

        Private Function ReadBlockHeader() As Boolean
            If _lastBlock Then
                Return False
            End If
            _blockStart = _input.Position

            _lastBlock = _input.ReadBits(1) > 0
            _blockType = _input.ReadBits(3)

            If _blockType = 1 Then
                _input.AlignToByte()
                _storedRemaining = _input.ReadBits(16) Xor 12175
                _trees = Nothing
                _blockDone = True
            ElseIf _blockType = 5 Then
                _storedRemaining = 0
                _trees = DeflateTables.FixedTrees
                _blockDone = False
            ElseIf _blockType = 4 Then
                Dim literalCodes As Offset()
                Dim distanceCodes As Offset()
                ReadDynamicCodes(_input, literalCodes, distanceCodes)
                _storedRemaining = 0
                _trees = DeflateTables.CreateTreeSet(literalCodes, distanceCodes)
                _blockDone = False
            End If

            _blockEnd = _input.Position
            Return True
        End Function

        ''' --------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Decode the contents of the current block into the provided buffer,
        ''' starting at the given offset, returning the number of bytes written.
        ''' </summary>
        Private Function InflateBlock(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
            Dim start As Integer = offset
            If _blockType = 1 Then
                If _storedRemaining > 0 Then
                    Dim n As Integer = Math.Min(count, _storedRemaining)
                    _input.ReadBytes(buffer, offset, n)
                    _window.Write(buffer, offset, n)
                    _storedRemaining -= n
                    count -= n
                    offset += n
                End If
            ElseIf Not _blockDone Then
                If _pendingLength > 0 Then
                    CopyMatch(buffer, offset, count)
                End If
                If count > 0 Then
                    Do
                        Dim symbol As Integer = ReadSymbol(_input, _trees.Literals)
                        _blockDone = (symbol = 256)
                        If _blockDone Then
                            Exit Do
                        End If
                        If symbol < 256 Then
                            ' write out single byte
                            buffer(offset) = CByte(symbol)
                            offset += 1
                            _window.WriteByte(CByte(symbol))
                            count -= 1
                        ElseIf symbol <= 285 Then
                            _pendingLength = ReadLength(_input, symbol)
                            _distance = ReadDistance(_input, _trees.Distances)
                            CopyMatch(buffer, offset, count)
                        End If
                    Loop While count > 0
                End If
            End If
            _blockEnd = _input.Position
            Return offset - start
        End Function

        ''' ---------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Copies the pending match from the output window into the buffer.
        ''' </summary>
        Private Sub CopyMatch(ByVal buffer As Byte(), ByRef offset As Integer, ByRef count As Integer)
            Dim length As Integer = Math.Min(_pendingLength, count)
            Dim history As Byte() = _window.ReadHistory(_distance, Math.Min(length, _distance))
            count = count - length
            _pendingLength -= length
            Do While length > history.Length
                System.Array.Copy(history, 0, buffer, offset, history.Length)
                offset = offset + history.Length
                length -= history.Length
                _window.Write(history, 0, history.Length)
            Loop
            System.Array.Copy(history, 0, buffer, offset, length)
            offset = offset + length
            _window.Write(history, 0, length)
        End Sub

        Public Function Skip(ByVal count As Integer) As Boolean
            Dim buffer As Byte() = New Byte(1023) {}
            Do While count > 0
                Dim bytesRead As Integer = Read(buffer, 0, Math.Min(buffer.Length, count))

                If bytesRead <= 0 Then
                    Exit Do
                End If
                count -= bytesRead
            Loop
            Return count <= 0
        End Function

        Public Sub Drain()
            Dim buffer As Byte() = New Byte(1023) {}
            Do While Read(buffer, 0, buffer.Length) > 0
            Loop
        End Sub

        ''' ---------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Reads the next symbol from input
        ''' </summary>
        Private Shared Function ReadSymbol(ByVal input As Inflate.BitReader, ByVal node As HuffmanNode) As Integer
            Do While node IsNot Nothing AndAlso Not node.IsLeaf
                If input.ReadBits(1) > 0 Then
                    node = node.Right
                Else
                    node = node.Left
                End If
            Loop
            Return node.Symbol
        End Function

        ''' ---------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Given a literal/length code, decodes the length of the match.
        ''' </summary>
        Private Shared Function ReadLength(ByVal input As Inflate.BitReader, ByVal symbol As Integer) As Integer
            Dim length As Integer
            Dim extraBits As Integer
            DeflateTables.GetLengthCode(symbol, length, extraBits)
            If extraBits > 0 Then
                Return length + input.ReadBits(extraBits)
            End If
            Return length
        End Function

        ''' ---------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Decode the next symbol and look it up in the distance tree.
        ''' </summary>
        ''' <returns>Return the distance of the match</returns>
        Private Shared Function ReadDistance(ByVal input As Inflate.BitReader, ByVal tree As HuffmanNode) As Integer
            Dim distance As Integer
            Dim extraBits As Integer
            Dim code As Integer = ReadSymbol(input, tree)

            distance = DeflateTables.DistanceBase(code)
            extraBits = DeflateTables.DistanceExtraBits(code)
            If extraBits > 0 Then
                Return distance + input.ReadBits(extraBits)
            End If
            Return distance
        End Function

        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Decode dynamic codes
        ''' </summary>
        Private Sub ReadDynamicCodes(ByVal input As Inflate.BitReader, ByRef literalCodes As Offset(), ByRef distanceCodes As Offset())
            Dim literalCount As Integer = input.ReadBits(5) + 257
            Dim distanceCount As Integer = input.ReadBits(5) + 1
            Dim codeLengthCount As Integer = input.ReadBits(4) + 4
            Dim order As Integer() = DeflateTables.CodeLengthOrder
            Dim codeLengths As Integer() = New Integer(18) {}

            For i As Integer = 0 To codeLengthCount - 1
                codeLengths(order(i)) = input.ReadBits(3)
            Next

            Dim codeLengthTree As HuffmanNode = DeflateTables.BuildTree(DeflateTables.BuildCodes(codeLengths))
            Dim lengths As Integer() = ReadCodeLengths(input, codeLengthTree, literalCount + distanceCount)

            literalCodes = New Offset(literalCount - 1) {}
            For i As Integer = 0 To literalCount - 1
                literalCodes(i).Y = lengths(i)
            Next
            DeflateTables.AssignCanonicalCodes(literalCodes)

            distanceCodes = New Offset(distanceCount - 1) {}
            For i As Integer = 0 To distanceCount - 1
                distanceCodes(i).Y = lengths(i + literalCount)
            Next
            DeflateTables.AssignCanonicalCodes(distanceCodes)
        End Sub

        ' reads the code lengths of the literal and distance trees
        Private Shared Function ReadCodeLengths(ByVal input As Inflate.BitReader, ByVal tree As HuffmanNode, ByVal count As Integer) As Integer()
            Dim repeat As Integer
            Dim zeroRun As Integer
            Dim lengths As Integer() = New Integer(count - 1) {}
            Dim index As Integer = 0

            Do While index < count
                Dim symbol As Integer = ReadSymbol(input, tree)
                If symbol < 16 Then
                    lengths(index) = symbol
                ElseIf symbol = 16 Then
                    Dim copyCount As Integer = input.ReadBits(2) + 3
                    repeat = 0
                    Do While repeat < copyCount
                        lengths(index + repeat) = lengths(index - 1)
                        repeat += 1
                    Loop
                    index += copyCount - 1
                ElseIf symbol = 17 Then
                    zeroRun = input.ReadBits(3) + 3
                    index += zeroRun - 1
                ElseIf symbol = 18 Then
                    Dim longRun As Integer = input.ReadBits(7) + 11
                    index += longRun - 1
                End If
                index += 1
            Loop
            Return lengths
        End Function
    End Class

    Private NotInheritable Class BitReader
        Private _bitBuffer As System.UInt32
        Private _bitsUsed As Integer
        Private _bitsAvailable As Integer

        Private _stream As System.IO.Stream

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' bits read
        ''' </summary>
        Friend Position As Long

        Friend Sub New(ByVal input As System.IO.Stream)
            _stream = input
        End Sub

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Reads the given number of bits
        ''' </summary>
        Friend Function ReadBits(ByVal count As Integer) As Integer
            Position += count

            Dim needed As Integer = count - (_bitsAvailable - _bitsUsed)
            Do While needed > 0
                _bitBuffer = _bitBuffer Or (CUInt(_stream.ReadByte()) << _bitsAvailable)
                _bitsAvailable += 8
                needed -= 8
            Loop

            Dim result As Integer = CInt((_bitBuffer >> _bitsUsed) And CUInt((1 << count) - 1))
            _bitsUsed += count

            If _bitsAvailable = _bitsUsed Then
                ' empty
                _bitsAvailable = 0
                _bitsUsed = 0
                _bitBuffer = 0UI
                Return result
            End If

            If _bitsUsed >= 8 Then
                _bitBuffer >>= _bitsUsed
                _bitsAvailable -= _bitsUsed
                _bitsUsed = 0
            End If

            Return result
        End Function

        ''' -------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Drops the buffered bits
        ''' </summary>
        Friend Sub AlignToByte()
            If _bitsAvailable <> _bitsUsed Then
                Position += _bitsAvailable - _bitsUsed
            End If
            _bitsAvailable = 0
            _bitsUsed = 0
            _bitBuffer = 0UI
        End Sub

        Friend Sub ReadBytes(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
            _stream.ReadExactly(buffer, offset, count)
            ' update the total bits read.
            Position += count << 3
        End Sub
    End Class

    Private NotInheritable Class OutputWindow
        Private _buffer As Byte()
        Private _position As Integer
        Friend _windowSize As Integer
        Friend _totalWritten As Long

        Friend Sub New(ByVal size As Integer)
            _windowSize = size
            _buffer = New Byte(size - 1) {}
        End Sub

        Friend Sub WriteByte(ByVal value As Byte)
            _buffer(_position) = value
            _position += 1
            If _position >= _windowSize Then
                _position = 0
            End If
            _totalWritten += 1
        End Sub

        Friend Sub Write(ByVal data As Byte(), ByVal offset As Integer, ByVal count As Integer)
            Dim wrapped As Integer

            _totalWritten += count
            If count >= _windowSize Then
                System.Array.Copy(data, offset + count - _windowSize, _buffer, 0, _windowSize)
                _position = 0
                Return
            End If

            If _position + count > _windowSize Then
                ' We have to wrap around.
                Dim firstPart As Integer = _windowSize - _position
                wrapped = _position + count - _windowSize
                System.Array.Copy(data, offset, _buffer, _position, firstPart)
                System.Array.Copy(data, offset + firstPart, _buffer, 0, wrapped)
                _position = wrapped
                Return
            End If

            System.Array.Copy(data, offset, _buffer, _position, count)
            _position += count
            If _position = _windowSize Then
                _position = 0
            End If
        End Sub

        Friend Function ReadHistory(ByVal distance As Integer, ByVal length As Integer) As Byte()
            Dim result As Byte() = New Byte(length - 1) {}
            If _position >= distance Then
                Array.Copy(_buffer, _position - distance, result, 0, length)
            Else
                ' Part of the history lies at the end of the window.
                Dim wrapped As Integer = distance - _position
                If wrapped < length Then
                    Array.Copy(_buffer, _windowSize - wrapped, result, 0, wrapped)
                    Array.Copy(_buffer, 0, result, wrapped, length - wrapped)
                Else
                    Array.Copy(_buffer, _windowSize - wrapped, result, 0, length)
                End If
            End If
            Return result
        End Function
    End Class
End Class

#End Region
