''' <summary>
''' Builds and serves the DEFLATE coding tables and turns code lengths into codes and decoding
''' trees. The tables are the fixed literal/length and distance codes, and the base-value and
''' extra-bit tables for lengths and distances. Frequencies become length-limited code lengths
''' through CreateLengths, which relies on the private sorter and package-merge builder. BuildCodes
''' turns lengths into canonical codes, and BuildTree or CreateTreeSet turns codes into a binary
''' tree. The shared constructor fills every table before deriving FixedTrees from the fixed codes,
''' so all shared state is ready before any member is used.
''' </summary>
Friend NotInheritable Class DeflateTables
    ''' <summary>
    ''' Indexed by symbol 0..287; the constructor fills X and Y by the fixed ranges, and
    ''' ComputeBitLength reads Y as a per-symbol bit count.
    ''' </summary>
    Friend Shared LiteralLengthCodes As Offset()
    Friend Shared DistanceCodes As Offset()
    ''' <summary>
    ''' Tree pair derived from the two fixed tables at the very end of the constructor.
    ''' </summary>
    Friend Shared FixedTrees As CodeTrees
    ''' <summary>
    ''' Order in which the DEFLATE header lists the code-length code lengths.
    ''' </summary>
    Friend Shared ReadOnly CodeLengthOrder As Integer()
    ''' <summary>
    ''' Smallest match length for each length symbol 257..285, indexed by symbol minus 257; it is
    ''' ascending, which the binary searches below depend on.
    ''' </summary>
    Friend Shared ReadOnly LengthBase As Integer()
    Friend Shared ReadOnly LengthExtraBits As Integer()
    Friend Shared ReadOnly DistanceBase As Integer()
    Friend Shared ReadOnly DistanceExtraBits As Integer()

    Shared Sub New()
        LiteralLengthCodes = New Offset(287) {}
        DistanceCodes = New Offset(31) {}
        CodeLengthOrder = New Integer() {16, 17, 18, 0, 8, 7, 9, 6, 10, 5, 11, 4, 12, 3, 13, 2, 14, 1, 15}
        LengthBase = New Integer() {3, 4, 5, 6, 7, 8, 9, 10, 11, 13, 15, 17, 19, 23, 27, 31, 35, 43, 51, 59, 67, 83, 99, 115, 131, 163, 195, 227, 258}
        ' Indices 0..7 and 28 stay 0; the counter rises at each multiple of 4, so 8..11 get one
        ' extra bit, 12..15 get two, and so on up to five for 24..27.
        LengthExtraBits = New Integer(28) {}
        Dim extra As Integer = 0
        For i As Integer = 8 To 27
            If i Mod 4 = 0 Then
                extra += 1
            End If
            LengthExtraBits(i) = extra
        Next
        DistanceBase = New Integer() {1, 2, 3, 4, 5, 7, 9, 13, 17, 25, 33, 49, 65, 97, 129, 193, 257, 385, 513, 769, 1025, 1537, 2049, 3073, 4097, 6145, 8193, 12289, 16385, 24577}
        ' Indices 0..3 stay 0; from 4 on the count rises at each even index, so 4 and 5 get 1 and
        ' 28 and 29 get 13.
        DistanceExtraBits = New Integer(29) {}
        extra = 0
        For i As Integer = 4 To 29
            If i Mod 2 = 0 Then
                extra += 1
            End If
            DistanceExtraBits(i) = extra
        Next
        ' The four loops lay out the fixed literal/length code: 0..143 as 8-bit values from 48,
        ' 144..255 as 9-bit values from 400, 256..279 as 7-bit values from 0, and 280..287 as
        ' 8-bit values from 192.
        For i As Integer = 0 To 143
            LiteralLengthCodes(i).X = 48 + i
            LiteralLengthCodes(i).Y = 8
        Next
        For i As Integer = 144 To 255
            LiteralLengthCodes(i).X = 400 + i - 144
            LiteralLengthCodes(i).Y = 9
        Next
        For i As Integer = 256 To 279
            LiteralLengthCodes(i).X = i - 256
            LiteralLengthCodes(i).Y = 7
        Next
        For i As Integer = 280 To 287
            LiteralLengthCodes(i).X = 192 + i - 280
            LiteralLengthCodes(i).Y = 8
        Next
        ' Every distance symbol gets a 5-bit value equal to its index.
        For i As Integer = 0 To 31
            DistanceCodes(i).X = i
            DistanceCodes(i).Y = 5
        Next
        ' Must stay last, because CreateTreeSet reads both tables filled above.
        FixedTrees = CreateTreeSet(LiteralLengthCodes, DistanceCodes)
    End Sub

    ''' <summary>
    ''' Sums pairwise products over the length of first, so second must be at least as long or
    ''' indexing throws.
    ''' </summary>
    Friend Shared Function DotProduct(ByVal first As Integer(), ByVal second As Integer()) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To first.Length - 1
            total = total + first(i) * second(i)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Bits needed to write the given symbol counts with the fixed tables, summing each count times
    ''' its Y; extra bits after length and distance symbols are not included. The count arrays can
    ''' be at most 288 and 32 long.
    ''' </summary>
    Friend Shared Function ComputeBitLength(ByVal literalCounts As Integer(), ByVal distanceCounts As Integer()) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To literalCounts.Length - 1
            total = total + literalCounts(i) * LiteralLengthCodes(i).Y
        Next
        For i As Integer = 0 To distanceCounts.Length - 1
            total += distanceCounts(i) * DistanceCodes(i).Y
        Next
        Return total
    End Function

    ''' <summary>
    ''' Entry i of the result belongs to symbol i; Y receives the given length and
    ''' AssignCanonicalCodes fills X.
    ''' </summary>
    Friend Shared Function BuildCodes(ByVal lengths As Integer()) As Offset()
        Dim codes As Offset() = New Offset(lengths.Length - 1) {}
        For i As Integer = 0 To lengths.Length - 1
            codes(i).Y = lengths(i)
        Next
        AssignCanonicalCodes(codes)
        Return codes
    End Function

    ''' <summary>
    ''' Gives each entry the canonical value for its Y width: shorter widths get smaller values, and
    ''' within one width the values rise with the index. For example, widths {2,1,3,3} give first
    ''' values 0, 2 and 6 per width, so the entries receive 2, 0, 6 and 7. Entries of width 0 keep
    ''' their X. At least one entry is required, since codes(0) is read first.
    ''' </summary>
    Friend Shared Sub AssignCanonicalCodes(ByVal codes As Offset())
        Dim maxLength As Integer = codes(0).Y
        For i As Integer = 1 To codes.Length - 1
            If maxLength < codes(i).Y Then
                maxLength = codes(i).Y
            End If
        Next
        Dim lengthCounts As Integer() = New Integer(maxLength) {}
        For i As Integer = 0 To codes.Length - 1
            lengthCounts(codes(i).Y) += 1
        Next
        Dim nextCodes As Integer() = New Integer(maxLength) {}
        Dim code As Integer = 0
        ' Zero-width entries were counted above but must not take up code space, so their count is
        ' cleared before the first values are derived.
        lengthCounts(0) = 0
        For bits As Integer = 1 To maxLength
            ' The first value of a width is the previous width's first value plus that width's
            ' code count, shifted left one bit.
            code = (code + lengthCounts(bits - 1)) << 1
            nextCodes(bits) = code
        Next
        For i As Integer = 0 To codes.Length - 1
            Dim length As Integer = codes(i).Y
            If length <> 0 Then
                codes(i).X = nextCodes(length)
                nextCodes(length) += 1
            End If
        Next
    End Sub

    Friend Shared Function CreateTreeSet(ByVal literalCodes As Offset(), ByVal distanceCodes As Offset()) As CodeTrees
        Return New CodeTrees() With {.Literals = BuildTree(literalCodes), .Distances = BuildTree(distanceCodes)}
    End Function

    ''' <summary>
    ''' Keeps only entries with nonzero Y, tags each with its index as the symbol, and starts
    ''' BuildSubtree at the root with an empty prefix and depth 0. If no entry qualifies, the root
    ''' comes back as a non-leaf node with no children.
    ''' </summary>
    Friend Shared Function BuildTree(ByVal codes As Offset()) As HuffmanNode
        Dim entry As CodeEntry
        Dim entries As CodeEntry() = New CodeEntry(codes.Length - 1) {}
        Dim count As Integer = 0
        For i As Integer = 0 To codes.Length - 1
            If codes(i).Y > 0 Then
                entry = New CodeEntry()
                entry.Code = codes(i)
                entry.Symbol = CUShort(i)
                entries(count) = entry
                count += 1
            End If
        Next
        Return BuildSubtree(entries, count, 0, 0)
    End Function

    ''' <summary>
    ''' Builds the node reached after reading depth bits equal to prefix. An entry ends here when
    ''' its width equals depth and its value equals prefix. Otherwise its bit at this depth, counted
    ''' from the most significant end, sends it left or right. For example, value 6 of width 3 (110)
    ''' goes right, right, then left, and becomes a leaf at prefix 6, depth 3.
    ''' </summary>
    Private Shared Function BuildSubtree(ByVal entries As CodeEntry(), ByVal count As Integer, ByVal prefix As Integer, ByVal depth As Integer) As HuffmanNode
        Dim leftEntries As CodeEntry() = New CodeEntry(count - 1) {}
        Dim rightEntries As CodeEntry() = New CodeEntry(count - 1) {}
        Dim node As New HuffmanNode()
        node.IsLeaf = False
        Dim leftCount As Integer = 0
        Dim rightCount As Integer = 0
        For i As Integer = 0 To count - 1
            Dim entry As CodeEntry = entries(i)
            If entry.Code.Y = depth AndAlso entry.Code.X = prefix Then
                node.IsLeaf = True
                node.Symbol = entry.Symbol
            ElseIf ((entry.Code.X >> (entry.Code.Y - depth - 1)) And 1) <> 0 Then
                rightEntries(rightCount) = entry
                rightCount += 1
            Else
                leftEntries(leftCount) = entry
                leftCount += 1
            End If
        Next
        ' A leaf ends the walk, and any other entries that reached this node are dropped.
        If node.IsLeaf Then
            Return node
        End If
        ' Children are created only for sides that received entries, so a branch with no codes
        ' stays unset.
        If leftCount > 0 Then
            node.Left = BuildSubtree(leftEntries, leftCount, prefix << 1, depth + 1)
        End If
        If rightCount > 0 Then
            node.Right = BuildSubtree(rightEntries, rightCount, (prefix << 1) Or 1, depth + 1)
        End If
        Return node
    End Function

    ''' <summary>
    ''' Expects a length symbol 257..285 and returns its base length and extra-bit count.
    ''' </summary>
    Friend Shared Sub GetLengthCode(ByVal symbol As Integer, ByRef baseLength As Integer, ByRef extraBits As Integer)
        baseLength = LengthBase(symbol - 257)
        extraBits = LengthExtraBits(symbol - 257)
    End Sub

    ''' <summary>
    ''' Maps a match length 3..258 to its symbol, its offset within that symbol's range, and the bit
    ''' count of that offset. For example, 20 lies between bases 19 and 23, so the result is symbol
    ''' 269 with extra value 1 in 2 bits.
    ''' </summary>
    Friend Shared Sub GetLengthCodeInfo(ByVal length As Integer, ByRef code As Integer, ByRef extraValue As Integer, ByRef extraBits As Integer)
        Dim index As Integer = Array.BinarySearch(Of Integer)(LengthBase, length)
        ' On a miss, BinarySearch returns the complement of the next larger index, and one below
        ' that is the last base not above the value. Values below the first base give index -1 and
        ' fail.
        If index < 0 Then
            index = (Not index) - 1
        End If
        code = index + 257
        extraValue = length - LengthBase(index)
        extraBits = LengthExtraBits(index)
    End Sub

    ''' <summary>
    ''' Uses the same search over DistanceBase, with the symbol equal to the index. For example, 100
    ''' sits between 97 and 129, giving symbol 13 with extra value 3 in 5 bits.
    ''' </summary>
    Friend Shared Sub GetDistanceCodeInfo(ByVal distance As Integer, ByRef code As Integer, ByRef extraValue As Integer, ByRef extraBits As Integer)
        Dim index As Integer = Array.BinarySearch(Of Integer)(DistanceBase, distance)
        If index < 0 Then
            index = (Not index) - 1
        End If
        code = index
        extraValue = distance - DistanceBase(index)
        extraBits = DistanceExtraBits(index)
    End Sub

    Friend Shared Function CreateLengthsLimited(ByVal frequencies As Integer(), ByVal maxBits As Integer) As Integer()
        Return HuffmanBuilder.BuildLengths(frequencies, maxBits)
    End Function

    ''' <summary>
    ''' Uses the 15-bit cap that applies to literal/length and distance codes.
    ''' </summary>
    Friend Shared Function CreateLengths(ByVal frequencies As Integer()) As Integer()
        Return HuffmanBuilder.BuildLengths(frequencies, 15)
    End Function

    ''' <summary>
    ''' Extra-bit widths for the repeat symbols that RunLengthEncode emits; every other symbol has
    ''' none.
    ''' </summary>
    Friend Shared Function GetRepeatExtraBits(ByVal symbol As Integer) As Integer
        Select Case symbol
            Case 16
                Return 2
            Case 17
                Return 3
            Case 18
                Return 7
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Encodes lengths(start) through lengths(start+count-1) with the code-length alphabet. The
    ''' result mixes symbols and operands: each 16, 17 or 18 is followed by its extra value, while
    ''' values 0..15 stand alone. For example, 5,5,5,5,5 becomes 5,16,1, and twelve zeros become
    ''' 18,1.
    ''' </summary>
    Friend Shared Function RunLengthEncode(ByVal lengths As Integer(), ByVal start As Integer, ByVal count As Integer) As Integer()
        Dim repeat As Integer
        Dim output As New IntBuffer()
        Dim i As Integer = 0
        While i < count
            If lengths(start + i) = 0 Then
                Dim run As Integer = 0
                Do
                    run += 1
                Loop While i + run < count AndAlso run < 138 AndAlso lengths(start + i + run) = 0
                ' Runs of one or two zeros are written as plain zeros. Runs of 3..10 use 17 and
                ' runs of 11..138 use 18, each followed by the run length minus its minimum.
                If run < 3 Then
                    If run >= 1 Then
                        output.Add(0)
                    End If
                    If run >= 2 Then
                        output.Add(0)
                    End If
                ElseIf run < 11 Then
                    output.Add(17)
                    output.Add(run - 3)
                Else
                    output.Add(18)
                    output.Add(run - 11)
                End If
                i += run
            Else
                ' A nonzero value is written once, then up to 6 following copies are counted for
                ' symbol 16, which covers 3..6 repeats of the previous length.
                Dim value As Integer = lengths(start + i)
                i += 1
                output.Add(value)
                repeat = 0
                While i + repeat < count AndAlso repeat < 6 AndAlso lengths(start + i + repeat) = value
                    repeat += 1
                End While
                ' Fewer than three copies are not consumed here; later passes write them one by
                ' one, so 7,7,7 stays 7,7,7.
                If repeat >= 3 Then
                    output.Add(16)
                    output.Add(repeat - 3)
                    i += repeat
                End If
            End If
        End While
        Return output.ToArray()
    End Function

    ''' <summary>
    ''' Sorts keys ascending and, when values is not Nothing, applies every swap to values too, so
    ''' each value stays paired with its key.
    ''' </summary>
    Private Structure CoSorter
        Private keys As Integer()
        Private values As Integer()

        Friend Sub New(ByVal keyArray As Integer(), ByVal valueArray As Integer())
            keys = keyArray
            values = valueArray
        End Sub

        ''' <summary>
        ''' Swaps the two positions when the first key is greater, leaving them in order.
        ''' </summary>
        Friend Sub SwapIfGreater(ByVal first As Integer, ByVal second As Integer)
            If first = second Then
                Return
            End If
            If keys(first).CompareTo(keys(second)) <= 0 Then
                Return
            End If
            Dim key As Integer = keys(first)
            keys(first) = keys(second)
            keys(second) = key
            If values Is Nothing Then
                Return
            End If
            Dim value As Integer = values(first)
            values(first) = values(second)
            values(second) = value
        End Sub

        ''' <summary>
        ''' Quicksort over keys(low) through keys(high) inclusive. Each pass orders the low, middle
        ''' and high keys so the middle one serves as pivot, then partitions around it. It then
        ''' recurses into the smaller side and loops on the larger one, which keeps the recursion
        ''' depth logarithmic.
        ''' </summary>
        Friend Sub Sort(ByVal low As Integer, ByVal high As Integer)
            Dim right As Integer
            Dim middle As Integer
            Dim pivot As Integer
            Do
                Dim left As Integer = low
                right = high
                middle = left + ((right - left) >> 1)
                SwapIfGreater(left, middle)
                SwapIfGreater(left, right)
                SwapIfGreater(middle, right)
                pivot = keys(middle)
                Do
                    While keys(left).CompareTo(pivot) < 0
                        left += 1
                    End While
                    While pivot.CompareTo(keys(right)) < 0
                        right -= 1
                    End While
                    If left > right Then
                        Exit Do
                    End If
                    ' When the pointers meet on one slot, no swap is made, but both pointers still
                    ' move past it, so equal keys cannot stall the scan.
                    If left < right Then
                        Dim key As Integer = keys(left)
                        keys(left) = keys(right)
                        keys(right) = key
                        If values IsNot Nothing Then
                            Dim value As Integer = values(left)
                            values(left) = values(right)
                            values(right) = value
                        End If
                    End If
                    left += 1
                    right -= 1
                Loop While left <= right
                If right - low > high - left Then
                    If left < high Then
                        Sort(left, high)
                    End If
                    high = right
                Else
                    If low < right Then
                        Sort(low, right)
                    End If
                    low = left
                End If
            Loop While low < high
        End Sub
    End Structure

    Private NotInheritable Class HuffmanBuilder
        ''' <summary>
        ''' Sorts a copy of the frequencies together with their original indices, skips the zeros at
        ''' the front, and computes lengths for the rest in ascending frequency order. One used
        ''' symbol gets length 1, and none gives all zeros. The indices then scatter each length
        ''' back to its symbol's position, so zero-frequency symbols keep 0. For example, {0,5,1,3}
        ''' sorts to {0,1,3,5} with indices {0,2,3,1}, and the used part is {1,3,5}.
        ''' </summary>
        Friend Shared Function BuildLengths(ByVal frequencies As Integer(), ByVal maxBits As Integer) As Integer()
            Dim start As Integer = 0
            Dim sorter As CoSorter
            Dim indices As Integer() = New Integer(frequencies.Length - 1) {}
            Dim sorted As Integer() = New Integer(frequencies.Length - 1) {}
            For i As Integer = 0 To indices.Length - 1
                indices(i) = i
            Next
            Array.Copy(frequencies, sorted, frequencies.Length)
            sorter = New CoSorter(sorted, indices)
            sorter.Sort(0, sorted.Length - 1)
            While start < sorted.Length AndAlso sorted(start) = 0
                start += 1
            End While
            Dim used As Integer() = New Integer(sorted.Length - start - 1) {}
            Array.Copy(sorted, start, used, 0, used.Length)
            Dim usedLengths As Integer()
            If used.Length = 0 Then
                usedLengths = New Integer(-1) {}
            ElseIf used.Length = 1 Then
                usedLengths = New Integer() {1}
            Else
                usedLengths = PackageMerge(used, maxBits)
            End If
            Dim lengths As Integer() = New Integer(frequencies.Length - 1) {}
            For i As Integer = 0 To usedLengths.Length - 1
                lengths(indices(i + start)) = usedLengths(i)
            Next
            Return lengths
        End Function

        ''' <summary>
        ''' Package-merge over frequencies sorted ascending. levels(0) holds the symbols alone. Each
        ''' deeper level merges the symbols with packages made by summing adjacent pairs of the
        ''' previous level, and an odd last item is dropped.
        ''' </summary>
        Private Shared Function PackageMerge(ByVal frequencies As Integer(), ByVal maxBits As Integer) As Integer()
            Dim levels As Integer()()
            Dim packages As Integer()
            Dim active As Integer
            Dim level As Integer
            Dim count As Integer = frequencies.Length
            levels = New Integer(maxBits - 1)() {}
            levels(0) = frequencies
            packages = New Integer(frequencies.Length \ 2 - 1) {}
            For i As Integer = 0 To packages.Length - 1
                packages(i) = frequencies(i * 2) + frequencies(i * 2 + 1)
            Next
            For depth As Integer = 1 To maxBits - 1
                Dim merged As Integer() = Merge(packages, frequencies)
                levels(depth) = merged
                packages = New Integer(merged.Length \ 2 - 1) {}
                For j As Integer = 0 To packages.Length - 1
                    packages(j) = merged(j * 2) + merged(j * 2 + 1)
                Next
            Next
            ' Reads back from the deepest level, where 2(n-1) items are selected. Every symbol
            ' among them gains one bit, and each selected package sends two items to the next
            ' level down. For example, with {1,3,5} and maxBits 2, level 1 is {1,3,4,5}: symbols
            ' 1, 3 and 5 are picked and package 4 passes two items down. Level 0 then picks 1 and
            ' 3 again, giving lengths {2,2,1}.
            Dim lengths As Integer() = New Integer(count - 1) {}
            active = count - 1
            level = maxBits - 1
            While level >= 0
                Dim items As Integer() = levels(level)
                Dim packageCount As Integer = 0
                Dim symbol As Integer = 0
                For k As Integer = 0 To active * 2 - 1
                    ' Symbols are recognised by value. This works because Merge puts a symbol
                    ' ahead of a package of equal weight, so within each level's selected prefix
                    ' the symbols appear in frequency order before any equal package.
                    If symbol < frequencies.Length AndAlso frequencies(symbol) = items(k) Then
                        lengths(symbol) += 1
                        symbol += 1
                    Else
                        packageCount += 1
                    End If
                Next
                active = packageCount
                level -= 1
            End While
            Return lengths
        End Function

        ''' <summary>
        ''' Merges two ascending arrays into one. On ties the element of second goes first, which
        ''' keeps symbols ahead of equal packages in PackageMerge.
        ''' </summary>
        Private Shared Function Merge(ByVal first As Integer(), ByVal second As Integer()) As Integer()
            Dim i As Integer = 0
            Dim j As Integer = 0
            Dim k As Integer = 0
            Dim result As Integer() = New Integer(first.Length + second.Length - 1) {}
            While i < first.Length AndAlso j < second.Length
                If first(i) < second(j) Then
                    result(k) = first(i)
                    k += 1
                    i += 1
                Else
                    result(k) = second(j)
                    k += 1
                    j += 1
                End If
            End While
            While i < first.Length
                result(k) = first(i)
                k += 1
                i += 1
            End While
            While j < second.Length
                result(k) = second(j)
                k += 1
                j += 1
            End While
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Pairs a table entry with the index it came from, so tree leaves can still carry the symbol
    ''' after zero-width entries are filtered out.
    ''' </summary>
    Private Structure CodeEntry
        Friend Code As Offset
        Friend Symbol As UShort
    End Structure
End Class
