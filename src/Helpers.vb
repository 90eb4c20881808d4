''' <summary>
''' Shared helpers for sorting lists, drawing random values and shuffles, encoding bytes, testing
''' bits, tinting and drawing on GDI+ bitmaps, and drawing text. Several helpers build on each
''' other: CreateShuffledSequence uses CreateSequence and ShuffleArray, DrawColorTaggedText draws
''' each run through DrawAlignedText and advances by MeasureTextWidth, and
''' OverlayImageWithColorMatrix hands off to OverlayImageLegacy on 32-bit systems. The module-level
''' Random is the only shared state. NextRandom draws from it, and through NextRandom it also
''' supplies the per-byte salts in EncodeBytes and the fallback seeds in CreateRandomArray and
''' CreateShuffledSequence. EncodeBytes and DecodeBytes only round-trip when both are given the same
''' key.
''' </summary>
Module Helpers
    ''' <summary>
    ''' One generator shared by all callers of NextRandom, so repeated calls continue a single
    ''' sequence instead of each creating a fresh generator.
    ''' </summary>
    Private randomGenerator As New Random
    ''' <summary>
    ''' RtlMoveMemory copies length bytes from the source address to the destination address. Each
    ''' ByRef Byte argument passes the address of the array element it is given, so passing element
    ''' 0 or element startIndex marks where the copy begins.
    ''' </summary>
    Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef destination As Byte, ByRef source As Byte, ByVal length As Integer)
    ''' <summary>
    ''' Sorts the ArrayList in place, using a RankComparer built from the caller's RosterState.
    ''' </summary>
    Public Sub SortList(ByRef list As ArrayList, ByVal state As RosterState)

        Dim comparer As New RankComparer(state)
        list.Sort(comparer)
    End Sub
    ''' <summary>
    ''' Builds a new RosterState whose only sort column is id, or whose two sort columns are both id
    ''' when addTwice is set, and then sorts the list in place with it.
    ''' </summary>
    Public Sub SortListWithDuplicates(ByRef list As ArrayList, ByVal id As Integer, Optional ByVal addTwice As Boolean = False)
        Dim comparer As RankComparer
        Dim state As New RosterState
        state.AddSortColumn(id)

        If addTwice Then
            state.AddSortColumn(id)
        End If

        comparer = New RankComparer(state)
        list.Sort(comparer)
    End Sub
    ''' <summary>
    ''' Builds one string of index/value pairs, each preceded by a space. For {5, 7} the result is "
    ''' 0 = 5 1 = 7", and an empty array gives "".
    ''' </summary>
    Public Function FormatIndexedValues(values As Integer()) As String

        Dim result As String = ""
        For index = 0 To values.Count - 1
            result = result + " " + index.ToString + " = " + values(index).ToString
        Next
        Return result
    End Function

    ''' <summary>
    ''' Changes the four bytes at startIndex+4 through startIndex+7 in the caller's array,
    ''' subtracting each byte's offset and wrapping below zero by adding 256. It then returns a copy
    ''' of the inclusive range startIndex..endIndex. data must reach at least startIndex+7 and
    ''' endIndex.
    ''' </summary>
    Public Function TransformByteRange(ByRef data As Byte(), ByVal startIndex As Integer, ByVal endIndex As Integer) As Byte()
        Dim result As Byte()
        Dim length As Integer

        For offset As Integer = 4 To 7
            ' Wrap-around case: a byte of 5 at offset 6 gives 5-6 < 0, so it becomes 256-(6-5) =
            ' 255. A byte of 9 at offset 6 simply becomes 3.
            If data(startIndex + offset) - offset < 0 Then
                data(startIndex + offset) = 256 - ((offset - data(startIndex + offset)))
            Else
                data(startIndex + offset) = data(startIndex + offset) - offset
            End If

        Next
        ' The range is inclusive, so startIndex 10 and endIndex 19 copy 10 bytes. The copy is made
        ' after the in-place change, so it carries the adjusted bytes.
        length = endIndex - startIndex + 1
        ReDim result(length - 1)
        MoveMemory(result(0), data(startIndex), length)

        TransformByteRange = result
    End Function

    ''' <summary>
    ''' Upper bound is inclusive because Random.Next excludes its maximum, so NextRandom(1, 6)
    ''' returns 1 through 6.
    ''' </summary>
    Public Function NextRandom(min As Integer, max As Integer) As Integer
        Dim value As Integer = randomGenerator.Next(min, max + 1)
        Return value
    End Function

    'ランダムと違い、範囲内の値をすべて１回ずつ使用する
    Public Function GetShuffledRange(ByVal first As Integer, ByVal last As Integer, Optional ByVal count As Integer = 0) As Integer()
        Dim values() As Integer
        Dim resultCount As Integer

        If count = 0 Then
            resultCount = last - first + 1
        Else
            resultCount = count
        End If

        ReDim values(last - first)
        For value As Integer = first To last
            values(value - first) = value
        Next
        Dim shuffled() As Integer = values.OrderBy(Function(item) Guid.NewGuid()).ToArray

        Dim result(resultCount - 1) As Integer
        For index As Integer = 0 To resultCount - 1
            result(index) = shuffled(index)
        Next

        Return result
    End Function

    '毎回同じ結果が得られる。
    Public Function CreateSequence(first As Integer, last As Integer) As Integer()
        Dim result() As Integer
        Dim values(last - first) As Integer

        For index As Integer = 0 To values.Length - 1
            values(index) = first + index
        Next
        result = values

        Return result
    End Function
    ''' <summary>
    ''' A new Random is seeded on every call, so the same seed with the same range always gives the
    ''' same value. The upper bound is inclusive, as in NextRandom.
    ''' </summary>
    Public Function NextSeededRandom(min As Integer, max As Integer, seed As Integer) As Integer
        Dim value As Integer
        Dim generator As New Random(seed)
        value = generator.Next(min, max + 1)

        Return value
    End Function
    ''' <summary>
    ''' Fills count values drawn from one Random. Unlike NextRandom, max is exclusive here, so (3,
    ''' 1, 6) draws only from 1..5. A seed of 0 is replaced with a seed from 1..100 taken from the
    ''' shared generator, so unseeded calls can only produce 100 different sequences. A nonzero seed
    ''' repeats its output exactly.
    ''' </summary>
    Public Function CreateRandomArray(count As Integer, min As Integer, max As Integer, Optional seed As Integer = 0) As Integer()
        Dim result() As Integer
        Dim generator As Random
        Dim actualSeed As Integer
        Dim values(count - 1) As Integer

        actualSeed = seed
        If seed = 0 Then actualSeed = NextRandom(1, 100)
        generator = New Random(actualSeed)

        For index As Integer = 0 To count - 1
            values(index) = generator.Next(min, max)
        Next
        result = values

        Return result
    End Function

    ''' <summary>
    ''' Draws count values from first..last. When count is smaller than the range, no value repeats.
    ''' Otherwise every value is used once per cycle before any value is used again.
    ''' </summary>
    Public Function CreateShuffledSequence(count As Integer, first As Integer, last As Integer, Optional seed As Integer = 0) As Integer()
        Dim result() As Integer
        Dim shuffled() As Integer

        ' Short case: the whole range is shuffled once and its first count entries are kept. With
        ' seed 0, ShuffleArray uses its Guid ordering, so the result differs on each call.
        If count < last - first + 1 Then
            Dim values() As Integer

            shuffled = ShuffleArray(CreateSequence(first, last), seed)
            ReDim values(count - 1)
            For index As Integer = 0 To count - 1
                values(index) = shuffled(index)
            Next
            result = values

        Else

            Dim position As Integer
            Dim generator As Random
            Dim actualSeed As Integer
            Dim pool() As Integer
            Dim values() As Integer

            ReDim values(count - 1)
            actualSeed = seed
            ' Long case: one Random, seeded from seed or from 1..100 when seed is 0, supplies a
            ' fresh seed for every reshuffle of the pool. A draw of 0 makes that pool use the Guid
            ' ordering in ShuffleArray.
            If seed = 0 Then actualSeed = NextRandom(1, 100)
            generator = New Random(actualSeed)
            pool = ShuffleArray(CreateSequence(first, last), generator.Next)

            position = 0
            For index As Integer = 0 To count - 1
                values(index) = pool(position)
                position += 1
                ' The pool is exhausted, so position restarts and the range is reshuffled. For
                ' count 7 over 1..3, three values come from the first pool, three from the second,
                ' and one from the third.
                If position = last - first + 1 Then
                    position = 0
                    pool = ShuffleArray(CreateSequence(first, last), generator.Next)
                End If
            Next
            result = values
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns a shuffled copy and leaves the input array unchanged. seed 0 orders by random Guids,
    ''' so the result differs on every call. Any other seed runs a seeded Fisher-Yates pass, so the
    ''' same seed and input always give the same order.
    ''' </summary>
    Public Function ShuffleArray(values() As Integer, Optional seed As Integer = 0) As Integer()
        Dim shuffled() As Integer
        Dim result() As Integer

        If seed = 0 Then
            shuffled = values.OrderBy(Function(item) Guid.NewGuid()).ToArray
        Else

            Dim generator As New Random(seed)
            Dim remaining As Integer = values.Length
            Dim index As Integer
            Dim swapIndex As Integer
            Dim temp As Integer
            ReDim shuffled(values.Length - 1)

            For index = 0 To values.Length - 1
                shuffled(index) = values(index)
            Next

            ' Each pass shrinks the unshuffled part by one and swaps its last slot with a random
            ' slot in 0..remaining. With length 4, remaining goes 3, 2, 1, so three swaps are
            ' made.
            While remaining > 1
                remaining -= 1
                swapIndex = generator.Next(remaining + 1)
                temp = shuffled(swapIndex)
                shuffled(swapIndex) = shuffled(remaining)
                shuffled(remaining) = temp
            End While
        End If

        result = shuffled
        Return result
    End Function
    ''' <summary>
    ''' With selectedCount &gt; 0, returns a 0/1 mask of length count in which exactly selectedCount
    ''' random slots hold 1, for example (5, 2) giving {0, 1, 0, 0, 1}. selectedCount must not
    ''' exceed count. With selectedCount of 0 or less, returns a random permutation of 0..count-1.
    ''' </summary>
    Public Function CreateRandomMask(count As Integer, selectedCount As Integer) As Integer()

        Dim values(count - 1) As Integer
        Dim result() As Integer
        Dim shuffled() As Integer

        If selectedCount > 0 Then
            For index As Integer = 0 To selectedCount - 1
                values(index) = 1
            Next
            shuffled = values.OrderBy(Function(item) Guid.NewGuid()).ToArray
        Else
            Dim randomized() As Integer

            shuffled = New Integer(count - 1) {}
            For index As Integer = 0 To count - 1
                values(index) = index
            Next
            randomized = values.OrderBy(Function(item) Guid.NewGuid()).ToArray
            For index As Integer = 0 To count - 1
                shuffled(index) = randomized(index)
            Next
        End If

        result = shuffled
        Return result
    End Function
    ''' <summary>
    ''' Takes percent of total, truncated toward zero, and uses limit as a floor in mode 0 or as a
    ''' ceiling in any other mode. For total 250 and percent 10 the amount is 25: mode 0 with limit
    ''' 30 returns 30, and mode 1 with limit 20 returns 20. When amount equals limit, both modes
    ''' return that value.
    ''' </summary>
    Public Function ComputePercentThreshold(total As Integer, percent As Integer, limit As Integer, Optional mode As Integer = 0) As Integer
        Dim result As Integer
        Dim amount As Integer

        If mode = 0 Then
            '最小
            amount = Fix(total / 100 * percent)
            If amount > limit Then
                result = amount
            Else
                result = limit
            End If
        Else
            '最大
            amount = Fix(total / 100 * percent)
            If amount > limit Then
                result = limit
            Else
                result = amount
            End If
        End If

        Return result
    End Function

    'ひとつ短い文字列を返す
    Public Function TrimLastChar(text As String) As String
        Dim result As String = ""

        If text <> "" Then result = text.Substring(0, text.Length - 1)
        Return result
    End Function

    ''' <summary>
    ''' Joins two message texts on a new line. An empty first text gives the second alone, so a
    ''' message built up from "" starts without a blank line. The other names below are the same
    ''' routine under the names its callers use.
    ''' </summary>
    Public Function AppendLine(text As String, line As String) As String
        If text = "" Then Return line
        Return text & vbCrLf & line
    End Function
    Public Function AddLine(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function
    Public Function JoinLines(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function
    Public Function JoinMessage(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function
    Public Function JoinText(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function
    Public Function JoinMessages(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function
    Public Function AddText(text As String, line As String) As String
        Return AppendLine(text, line)
    End Function

    ''' <summary>
    ''' Returns True when either string is empty or when no character of text appears in characters.
    ''' It returns False at the first match, so "abc" checked against "xc" stops at 'c'.
    ''' </summary>
    Public Function IsNotContainingAny(ByRef text As String, ByRef characters As String) As Boolean

        Dim result As Boolean = True

        If text <> "" Then
            If characters <> "" Then
                For textIndex As Integer = 0 To text.Length - 1
                    For charIndex = 0 To characters.Length - 1
                        If text.Chars(textIndex) = characters.Chars(charIndex) Then
                            result = False
                            Exit For
                        End If
                    Next
                    If result = False Then Exit For
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Output is twice the input length. For each input byte at index i, it writes a random salt
    ''' byte followed by (byte + i Mod 256 + key byte + salt) Mod 256. The random salt means the
    ''' same input encodes differently on each call, yet DecodeBytes still recovers it.
    ''' </summary>
    Public Function EncodeBytes(ByRef data As Byte(), key As String) As Byte()
        Dim result As Byte()
        Dim keyBytes() As Byte
        Dim index As Integer
        Dim sum As Integer
        Dim offset As Integer
        Dim lastKeyIndex As Integer
        Dim salt As Integer
        Dim keyPosition As Integer

        ' Encode and decode build the same built-in key bytes for an empty key, so data encoded
        ' with an empty key decodes with an empty key.
        If key = "" Then
            ReDim keyBytes(10)
            keyPosition = 9
            For index = 0 To 9
                keyBytes(index) = keyPosition
                keyPosition -= 1
            Next
        Else
            ' The key is taken as UTF-16 bytes, two per character, and is cycled through one byte
            ' per input byte.
            keyBytes = System.Text.Encoding.Unicode.GetBytes(key)
        End If

        lastKeyIndex = keyBytes.Length - 1
        ReDim result(UBound(data) * 2 + 1)
        keyPosition = 0

        For index = 0 To UBound(data)
            offset = index Mod 256   '割り算のあまり
            salt = NextRandom(0, 255)
            sum = data(index) + offset + keyBytes(keyPosition) + salt
            result(index * 2) = salt
            ' Each of the four addends is at most 255, so sum is at most 1020 and these ranges
            ' cover every case. Together they amount to sum Mod 256. Example: byte 200 at index
            ' 300 gives offset 44; with key byte 100 and salt 10, sum is 354, which is stored as
            ' 98 after the salt byte 10.
            If sum < 256 Then
                result(index * 2 + 1) = sum
            ElseIf sum < 512 Then
                result(index * 2 + 1) = sum - 256
            ElseIf sum < 768 Then
                result(index * 2 + 1) = sum - 512
            ElseIf sum < 1024 Then
                result(index * 2 + 1) = sum - 768
            End If

            keyPosition += 1
            If keyPosition > lastKeyIndex Then keyPosition = 0
        Next

        Return result
    End Function


    ''' <summary>
    ''' Reverses EncodeBytes: each (salt, value) pair becomes one byte, and the key position and i
    ''' Mod 256 offset advance per pair exactly as they did when encoding. data is expected to have
    ''' an even length, as EncodeBytes produces.
    ''' </summary>
    Public Function DecodeBytes(ByRef data As Byte(), key As String) As Byte()
        Dim result As Byte()
        Dim keyBytes() As Byte
        Dim index As Integer
        Dim value As Integer
        Dim offset As Integer
        Dim lastKeyIndex As Integer
        Dim keyPosition As Integer

        If key = "" Then
            ReDim keyBytes(10)
            keyPosition = 9
            For index = 0 To 9
                keyBytes(index) = keyPosition
                keyPosition -= 1
            Next
        Else
            keyBytes = System.Text.Encoding.Unicode.GetBytes(key)
        End If

        lastKeyIndex = keyBytes.Length - 1
        ReDim result(UBound(data) \ 2)
        keyPosition = 0

        For index = 0 To UBound(data) - 1 Step 2
            offset = (index \ 2) Mod 256
            ' The result can fall as low as -765 (0 minus three values of up to 255), so adding
            ' 256, 512 or 768 restores 0..255. Continuing the EncodeBytes example: 98 - 44 - 100 -
            ' 10 = -56, and adding 256 gives back 200.
            value = data(index + 1) - offset - keyBytes(keyPosition) - data(index)
            If value >= 0 Then
                result(index \ 2) = value
            ElseIf value >= -256 Then
                result(index \ 2) = value + 256
            ElseIf value >= -512 Then
                result(index \ 2) = value + 512
            ElseIf value >= -768 Then
                result(index \ 2) = value + 768
            End If

            keyPosition += 1
            If keyPosition > lastKeyIndex Then keyPosition = 0
        Next

        Return result
    End Function
    ''' <summary>
    ''' Bits are numbered from 1, with bit 1 being the lowest. IsBitSet(6, 2) tests 6 And 2 = 2 and
    ''' returns True. A bit outside 1..31 returns False.
    ''' </summary>
    Public Function IsBitSet(value As Integer, bit As Integer) As Boolean
        Dim result As Boolean = False

        If bit > 0 AndAlso bit <= 31 Then
            Dim masked As Integer

            masked = value And 2 ^ (bit - 1)
            If masked Then result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sets the 1-based bit, so SetBit(4, 1) returns 5. A bit outside 1..31 returns 0, not the
    ''' unchanged value.
    ''' </summary>
    Public Function SetBit(value As Integer, bit As Integer) As Integer
        Dim result As Integer

        If bit <= 0 Then Return 0

        If bit > 31 Then Return 0

        result = value Or (2 ^ (bit - 1))
        Return result
    End Function

    ''' <summary>
    ''' Clears the 1-based bit, so ClearBit(7, 2) returns 7 And &amp;H7FFFFFFD = 5. A bit outside
    ''' 1..31 returns 0.
    ''' </summary>
    Public Function ClearBit(value As Integer, bit As Integer) As Integer
        Dim result As Integer

        If bit <= 0 Then Return 0

        If bit > 31 Then Return 0

        result = value And (&H7FFFFFFF Xor 2 ^ (bit - 1))

        Return result
    End Function


    ''' <summary>
    ''' Reads the areaSize region at origin in sourceImage, which must be a Bitmap, and writes it
    ''' pixel by pixel to target starting at (0, 0). Each channel becomes source*keep +
    ''' tint*(1-keep), with keep = (100-opacity)/100. For opacity 25, keep is 0.75, so red 200 under
    ''' a red tint of 0 gives 150. Output pixels are opaque, because RGB and FromOle carry no alpha.
    ''' </summary>
    Public Sub BlendImageRegion(ByRef sourceImage As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef areaSize As Size, ByRef tintColor As Color, ByRef opacity As Integer)
        Dim sourceRect As New Rectangle(origin.X, origin.Y, areaSize.Width, areaSize.Height)
        Dim targetRect As New Rectangle(0, 0, areaSize.Width, areaSize.Height)
        Dim sourceBitmap As Bitmap = sourceImage
        Dim keep As Single = (100 - opacity) / 100
        Dim pixelColor As Color

        For x As Integer = 0 To areaSize.Width - 1
            For y As Integer = 0 To areaSize.Height - 1
                pixelColor = ColorTranslator.FromOle(RGB(Fix(sourceBitmap.GetPixel(origin.X + x, origin.Y + y).R * keep + tintColor.R * (1 - keep)), Fix(sourceBitmap.GetPixel(origin.X + x, origin.Y + y).G * keep + tintColor.G * (1 - keep)), Fix(sourceBitmap.GetPixel(origin.X + x, origin.Y + y).B * keep + tintColor.B * (1 - keep))))

                target.SetPixel(x, y, pixelColor)
            Next
        Next
    End Sub

    Public Sub OverlayColorRectangle(ByRef target As Bitmap, origin As Point, areaSize As Size, fillColor As Color, opacity As Integer)
        Dim overlay As New Bitmap(areaSize.Width, areaSize.Height)
        ' DrawImage at a point sizes the image by its resolution relative to the target. Matching
        ' the resolutions keeps the overlay pixel for pixel. Under Mono a new bitmap has no
        ' resolution (0), which SetResolution refuses, and then there is nothing to match.
        If target.HorizontalResolution > 0 Then overlay.SetResolution(target.HorizontalResolution, target.VerticalResolution)
        ' Converts opacity from percent to an alpha of 0..255, truncated: 40 gives 102. GDI+ then
        ' alpha-blends the filled overlay onto the target at origin.
        Dim alpha As Integer = Fix(opacity / 100 * 255)
        Dim overlayColor As Color
        Dim fillBrush As SolidBrush

        overlayColor = Color.FromArgb(alpha, CInt(fillColor.R), CInt(fillColor.G), CInt(fillColor.B))

        fillBrush = New SolidBrush(overlayColor)

        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(fillBrush, New Rectangle(0, 0, areaSize.Width, areaSize.Height))
        End Using
        fillBrush.Dispose()

        Using targetGraphics As Graphics = Graphics.FromImage(target)
            targetGraphics.DrawImage(overlay, origin.X, origin.Y, New Rectangle(0, 0, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
        End Using
        overlay.Dispose()
    End Sub

    ''' <summary>
    ''' Same translucent fill as OverlayColorRectangle, but drawn through a Graphics the caller
    ''' owns, which is not disposed here, and without matching resolutions.
    ''' </summary>
    Public Sub FillTransparentRectangle(ByRef target As Graphics, origin As Point, areaSize As Size, fillColor As Color, opacity As Integer)
        Dim overlay As New Bitmap(areaSize.Width, areaSize.Height)
        Dim alpha As Integer = Fix(opacity / 100 * 255)
        Dim overlayColor As Color

        overlayColor = Color.FromArgb(alpha, CInt(fillColor.R), CInt(fillColor.G), CInt(fillColor.B))

        Dim fillBrush As New SolidBrush(overlayColor)

        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(fillBrush, New Rectangle(0, 0, areaSize.Width, areaSize.Height))
        End Using
        fillBrush.Dispose()

        target.DrawImage(overlay, origin.X, origin.Y, New Rectangle(0, 0, overlay.Width, overlay.Height), GraphicsUnit.Pixel)
        overlay.Dispose()
    End Sub
    ''' <summary>
    ''' Copies the areaSize region at origin in sourceImage to target at (0, 0), then draws a tint
    ''' layer whose alpha comes from opacity on top of it. Output always starts at the top-left of
    ''' target.
    ''' </summary>
    Public Sub OverlayImageLegacy(ByRef sourceImage As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef areaSize As Size, ByRef tintColor As Color, ByRef opacity As Integer)
        Dim sourceRect As New Rectangle(origin.X, origin.Y, areaSize.Width, areaSize.Height)
        Dim overlayRect As New Rectangle(0, 0, areaSize.Width, areaSize.Height)
        Dim sourceBitmap As Bitmap = sourceImage
        Dim alpha As Integer = Fix(opacity / 100 * 255)
        Dim overlayColor As Color
        Dim overlay As Bitmap
        Dim fillBrush As SolidBrush
        Dim horizontalResolution, verticalResolution As Single

        overlay = New Bitmap(areaSize.Width, areaSize.Height)

        horizontalResolution = sourceImage.HorizontalResolution
        verticalResolution = sourceImage.VerticalResolution

        ' The source's resolution is saved beforehand and set to the target's for the draw, so
        ' DrawImage at a point copies pixel for pixel. The saved values are restored after
        ' drawing, so the source keeps its own resolution once the call returns.
        If target.HorizontalResolution > 0 Then sourceBitmap.SetResolution(target.HorizontalResolution, target.VerticalResolution)

        overlayColor = Color.FromArgb(alpha, CInt(tintColor.R), CInt(tintColor.G), CInt(tintColor.B))

        fillBrush = New SolidBrush(overlayColor)


        Using overlayGraphics As Graphics = Graphics.FromImage(overlay)
            overlayGraphics.FillRectangle(fillBrush, overlayRect)

        End Using
        fillBrush.Dispose()

        Using targetGraphics As Graphics = Graphics.FromImage(target)

            targetGraphics.DrawImage(sourceImage, 0, 0, sourceRect, GraphicsUnit.Pixel)
            targetGraphics.DrawImage(overlay, 0, 0, overlayRect, GraphicsUnit.Pixel)

        End Using
        overlay.Dispose()
        If horizontalResolution > 0 Then sourceBitmap.SetResolution(horizontalResolution, verticalResolution)
    End Sub

    ''' <summary>
    ''' Produces the same result as OverlayImageLegacy, except that the tint rectangle is filled
    ''' opaque and its alpha is scaled by opacity/100 through a ColorMatrix when drawn. On a 32-bit
    ''' OS the work goes to OverlayImageLegacy instead.
    ''' </summary>
    Public Sub OverlayImageWithColorMatrix(ByRef sourceImage As Image, ByRef target As Bitmap, ByRef origin As Point, ByRef areaSize As Size, ByRef tintColor As Color, ByRef opacity As Integer)

        If Environment.Is64BitOperatingSystem = False Then
            OverlayImageLegacy(sourceImage, target, origin, areaSize, tintColor, opacity)
            Exit Sub
        End If

        Dim overlay As Bitmap
        Dim fillBrush As SolidBrush
        Dim matrix As New Drawing.Imaging.ColorMatrix
        Dim targetGraphics, overlayGraphics As Graphics
        Dim attributes As Imaging.ImageAttributes
        Dim sourceCopy As Bitmap
        Dim sourceRect, overlayRect As Rectangle

        ' Identity matrix except for Matrix33, which multiplies alpha, so an opaque tint drawn at
        ' opacity 30 ends up 30 percent opaque.
        With matrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = opacity / 100
            .Matrix44 = 1
        End With
        attributes = New Imaging.ImageAttributes
        attributes.SetColorMatrix(matrix)

        sourceRect = New Rectangle(origin.X, origin.Y, areaSize.Width, areaSize.Height)
        overlayRect = New Rectangle(0, 0, areaSize.Width, areaSize.Height)
        overlay = New Bitmap(areaSize.Width, areaSize.Height)
        overlayGraphics = Graphics.FromImage(overlay)

        fillBrush = New SolidBrush(tintColor)
        overlayGraphics.FillRectangle(fillBrush, overlayRect)
        fillBrush.Dispose()
        overlayGraphics.Dispose()

        targetGraphics = Graphics.FromImage(target)
        sourceCopy = New Bitmap(sourceImage)
        targetGraphics.DrawImage(sourceCopy, 0, 0, sourceRect, GraphicsUnit.Pixel)
        ' The overlay is drawn with an explicit destination rectangle and pixel source rectangle,
        ' so its size does not depend on resolution, and the matrix is applied through attributes.
        targetGraphics.DrawImage(overlay, overlayRect, 0, 0, areaSize.Width, areaSize.Height, GraphicsUnit.Pixel, attributes)

        targetGraphics.Dispose()
        overlay.Dispose()
        sourceCopy.Dispose()
        attributes.Dispose()
    End Sub

    ''' <summary>
    ''' Covers the whole bitmap with fillColor, its alpha multiplied by opacity/100, so an opaque
    ''' color at opacity 30 blends at 0.3. A color that already has alpha is multiplied again.
    ''' </summary>
    Public Sub FillBitmapWithOpacity(ByRef target As Bitmap, fillColor As Color, opacity As Integer)
        Dim overlay As Bitmap
        Dim fillBrush As SolidBrush
        Dim matrix As New Drawing.Imaging.ColorMatrix
        Dim attributes As Imaging.ImageAttributes
        Dim overlayGraphics, targetGraphics As Graphics

        With matrix
            .Matrix00 = 1
            .Matrix11 = 1
            .Matrix22 = 1
            .Matrix33 = opacity / 100
            .Matrix44 = 1
        End With
        attributes = New Imaging.ImageAttributes
        attributes.SetColorMatrix(matrix)
        overlay = New Bitmap(target.Width, target.Height)
        fillBrush = New SolidBrush(fillColor)
        overlayGraphics = Graphics.FromImage(overlay)
        ' Try/Finally disposes each Graphics even when the fill or the draw throws.
        Try
            overlayGraphics.FillRectangle(fillBrush, New Rectangle(0, 0, overlay.Width, overlay.Height))
        Finally
            If overlayGraphics IsNot Nothing Then
                CType(overlayGraphics, IDisposable).Dispose()
            End If
        End Try
        fillBrush.Dispose()
        targetGraphics = Graphics.FromImage(target)
        Try
            targetGraphics.DrawImage(overlay, New Rectangle(0, 0, overlay.Width, overlay.Height), 0, 0, overlay.Width, overlay.Height, GraphicsUnit.Pixel, attributes)
        Finally
            If targetGraphics IsNot Nothing Then
                CType(targetGraphics, IDisposable).Dispose()
            End If
        End Try
        overlay.Dispose()
        attributes.Dispose()
    End Sub

    ''' <summary>
    ''' Takes the colour of the top-left pixel as the key. Every pixel whose blue, green and red
    ''' bytes match it becomes fully transparent black, with all four bytes set to zero, and the key
    ''' pixel's alpha is ignored in the comparison.
    ''' </summary>
    Public Sub MakeCornerColorTransparent(ByRef target As Bitmap)
        Dim data As System.Drawing.Imaging.BitmapData
        Dim pixels() As Byte
        Dim height As Integer
        Dim index As Integer
        Dim blue As Byte
        Dim green As Byte
        Dim red As Byte
        Dim width As Integer
        Dim y As Integer
        Dim x As Integer

        width = target.Width
        height = target.Height
        ' In Format32bppArgb, each row is exactly width*4 bytes, so the buffer matches the locked
        ' data. Bytes are stored in B, G, R, A order, which is why index 0 is blue and index 2 is
        ' red.
        ReDim pixels(target.Width * target.Height * 4 - 1)

        data = target.LockBits(New Rectangle(0, 0, target.Width, target.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        System.Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)

        red = pixels(2)
        green = pixels(1)
        blue = pixels(0)

        index = 0
        For y = 0 To height - 1
            For x = 0 To width - 1
                index = (y * width + x) * 4
                Try
                    If pixels(index) = blue AndAlso pixels(index + 1) = green AndAlso pixels(index + 2) = red Then
                        pixels(index + 3) = 0
                        pixels(index) = 0
                        pixels(index + 1) = 0
                        pixels(index + 2) = 0
                    End If
                Catch
                    Exit For
                End Try
            Next
        Next

        ' The edited bytes must be copied back before UnlockBits, or the changes never reach the
        ' bitmap.
        System.Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        target.UnlockBits(data)
    End Sub

    ''' <summary>
    ''' Returns a new bitmap of regionWidth × regionHeight holding the blended region, and the
    ''' caller owns it. The region must lie inside source. The source is unlocked right after
    ''' copying, so it is left untouched.
    ''' </summary>
    Public Function BlendRegionToNewBitmap(ByRef source As Bitmap, regionX As Integer, regionY As Integer, regionWidth As Integer, regionHeight As Integer, tintColor As Color, opacity As Integer) As Bitmap
        Dim blended As Bitmap
        Dim data As System.Drawing.Imaging.BitmapData
        Dim pixels() As Byte
        Dim result As Bitmap
        Dim index, column As Integer
        Dim keep As Single

        keep = (100 - opacity) / 100

        ReDim pixels(regionWidth * regionHeight * 4 - 1)

        data = source.LockBits(New Rectangle(regionX, regionY, regionWidth, regionHeight), Drawing.Imaging.ImageLockMode.[ReadOnly], Drawing.Imaging.PixelFormat.Format32bppArgb)
        System.Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
        source.UnlockBits(data)

        '色反映
        index = 0
        For row As Integer = 0 To regionHeight - 1
            For column = 0 To regionWidth - 1
                index = row * regionWidth * 4 + column * 4
                ' Only pixels with nonzero alpha are tinted, so transparent pixels keep their
                ' bytes and the alpha channel is kept as is. For opacity 60, keep is 0.4, so blue
                ' 100 under a tint blue of 250 gives 40 + 150 = 190.
                If pixels(index + 3) Then
                    '青
                    pixels(index) = CByte(Fix(pixels(index) * keep + tintColor.B * (1 - keep)))
                    '緑
                    pixels(index + 1) = CByte(Fix(pixels(index + 1) * keep + tintColor.G * (1 - keep)))
                    '赤
                    pixels(index + 2) = CByte(Fix(pixels(index + 2) * keep + tintColor.R * (1 - keep)))
                End If
            Next
        Next

        blended = New Bitmap(regionWidth, regionHeight)

        data = blended.LockBits(New Rectangle(0, 0, regionWidth, regionHeight), Drawing.Imaging.ImageLockMode.[WriteOnly], Drawing.Imaging.PixelFormat.Format32bppArgb)
        System.Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
        blended.UnlockBits(data)

        result = blended

        Return result
    End Function
    ''' <summary>
    ''' A penWidth of 0 draws nothing. The stroke is centred on the outline, so the rectangle is
    ''' shrunk by the pen width to keep the right and bottom strokes within width × height.
    ''' </summary>
    Public Sub DrawBorder(ByRef target As Graphics, width As Integer, height As Integer, penWidth As Integer, borderColor As Color)

        If penWidth = 0 Then Exit Sub
        Dim borderPen As New Pen(borderColor, penWidth)

        target.DrawRectangle(borderPen, 0, 0, width - penWidth, height - penWidth)

        borderPen.Dispose()
    End Sub
    ''' <summary>
    ''' Same as DrawBorder, but placed at area's top-left corner and sized from area.
    ''' </summary>
    Public Sub DrawRectangleBorder(ByRef target As Graphics, area As Rectangle, penWidth As Integer, borderColor As Color)
        If penWidth = 0 Then Exit Sub
        Dim borderPen As New Pen(borderColor, penWidth)

        target.DrawRectangle(borderPen, area.Left, area.Top, area.Width - penWidth, area.Height - penWidth)
        borderPen.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the outline between the two corners without shrinking it by the pen width, so the
    ''' stroke extends past endPoint by half the pen width.
    ''' </summary>
    Public Sub DrawBorderBetweenPoints(ByRef target As Graphics, startPoint As Point, endPoint As Point, penWidth As Integer, borderColor As Color)
        If penWidth = 0 Then Exit Sub
        Dim borderPen As New Pen(borderColor, penWidth)

        target.DrawRectangle(borderPen, startPoint.X, startPoint.Y, endPoint.X - startPoint.X, endPoint.Y - startPoint.Y)
        borderPen.Dispose()
    End Sub

    ''' <summary>
    ''' Same shrinking rule as DrawBorder, drawn onto the bitmap at origin through a Graphics
    ''' created and disposed here.
    ''' </summary>
    Public Sub DrawBitmapBorder(ByRef target As Bitmap, origin As Point, areaSize As Size, borderColor As Color, penWidth As Integer)
        If penWidth = 0 Then Exit Sub

        Dim borderPen As New Pen(borderColor, penWidth)

        Using targetGraphics As Graphics = Graphics.FromImage(target)
            targetGraphics.DrawRectangle(borderPen, origin.X, origin.Y, areaSize.Width - penWidth, areaSize.Height - penWidth)
        End Using
        borderPen.Dispose()
    End Sub
    Public Sub FillBitmap(ByRef target As Bitmap, fillColor As Color)

        Using targetGraphics As Graphics = Graphics.FromImage(target)
            Dim fillBrush As New SolidBrush(fillColor)
            targetGraphics.FillRectangle(fillBrush, New Rectangle(0, 0, target.Width, target.Height))
            fillBrush.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Control.Bounds is relative to the parent, so the parent converts it to screen coordinates. A
    ''' control with no parent already has screen-relative Bounds. The pixels are copied from the
    ''' screen, so anything covering the control at that moment is captured too, and the caller owns
    ''' the returned bitmap.
    ''' </summary>
    Public Function CaptureControl(ByRef target As Control) As Bitmap
        Dim captureGraphics As Graphics
        Dim capture As Bitmap
        Dim screenRect As Rectangle

        screenRect = If(target.Parent IsNot Nothing, target.Parent.RectangleToScreen(target.Bounds), target.Bounds)

        capture = New Bitmap(screenRect.Width, screenRect.Height)

        captureGraphics = Graphics.FromImage(capture)
        captureGraphics.CopyFromScreen(screenRect.X, screenRect.Y, 0, 0, screenRect.Size, CopyPixelOperation.SourceCopy)
        captureGraphics.Dispose()

        Return capture
    End Function
    ''' <summary>
    ''' By default, text is left-aligned and vertically centred within bounds. With noWrap, NoWrap
    ''' keeps it on one line and NoClip lets any overflow draw past the bounds instead of being cut
    ''' off.
    ''' </summary>
    Public Sub DrawAlignedText(ByRef target As Graphics, ByRef text As String, ByRef textFont As Font, bounds As RectangleF, ByRef textColor As Color, Optional ByVal alignment As StringAlignment = StringAlignment.Near, Optional ByVal lineAlignment As StringAlignment = StringAlignment.Center, Optional ByVal noWrap As Boolean = False)

        Dim textBrush As New SolidBrush(textColor)
        Dim textFormat As New StringFormat
        textFormat.Alignment = alignment
        textFormat.LineAlignment = lineAlignment
        If noWrap Then
            textFormat.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
        End If
        target.DrawString(text, textFont, textBrush, bounds, textFormat)

        textBrush.Dispose()
        textFormat.Dispose()
    End Sub

    ''' <summary>
    ''' Draws multi-line text in which runs written as &lt;color=#RRGGBB&gt;text&lt;/color&gt; use
    ''' that colour and all other text uses textColor. Runs are laid out left to right on each line.
    ''' </summary>
    Public Sub DrawColorTaggedText(ByRef target As Graphics, ByRef text As String, ByRef textFont As Font, textColor As Color, Optional ByVal marginX As Integer = 2, Optional ByVal marginY As Integer = 2)
        ' CRLF is swapped for Chr(0) so that the single-character Split can break the text into
        ' lines.
        Dim lines() As String = text.Replace(ControlChars.CrLf, Chr(0)).Split(Chr(0))
        Dim bounds As RectangleF
        Dim openTag, closeTag As String
        Dim tagStart As Integer
        Dim tagEnd As Integer
        Dim plainStart, closeStart As Integer
        Dim colorCode As String
        Dim tagColor As Color
        Dim part As String

        bounds = New RectangleF
        openTag = "<color=#"
        closeTag = "</color>"
        plainStart = 0
        tagStart = 0
        Dim measureFormat As New StringFormat
        measureFormat.Alignment = StringAlignment.Near
        measureFormat.LineAlignment = StringAlignment.Center

        For lineIndex As Integer = 0 To UBound(lines)
            ' Line n is drawn at marginY + n*(font height + 2), leaving two extra pixels between
            ' lines.
            bounds.Location = New PointF(marginX, marginY + 2 * lineIndex + lineIndex * textFont.Height)
            plainStart = 0
            tagStart = 0
            tagStart = lines(lineIndex).IndexOf(openTag)
            If tagStart >= 0 Then
                'タグ内色あり
                While tagStart >= 0
                    tagEnd = lines(lineIndex).IndexOf(">", tagStart)
                    colorCode = ""
                    If tagEnd >= 0 Then
                        '色取得
                        colorCode = lines(lineIndex).Substring(tagStart + openTag.Length, tagEnd - (tagStart + openTag.Length))
                    End If
                    'タグ閉じ位置
                    closeStart = lines(lineIndex).IndexOf(closeTag, tagStart)
                    ' Example "ab<color=#FF0000>cd</color>ef": tagStart 2, tagEnd 16 and
                    ' closeStart 19. "ab" is drawn, then "cd" is drawn in #FF0000, then plainStart
                    ' 27 leads to "ef" being drawn after it.
                    If plainStart < tagStart Then
                        '色付け前部分表示
                        part = lines(lineIndex).Substring(plainStart, tagStart - plainStart)
                        '長さ算出
                        bounds.Size = New SizeF(target.MeasureString(part, textFont, 1000, measureFormat))
                        ' Two pixels are added to the measured width so the run is not cut off
                        ' within its bounds, and x then advances by the run's measured glyph width
                        ' plus one.
                        bounds.Size = New Size(CInt(bounds.Size.Width + 2), CInt(bounds.Size.Height))
                        DrawAlignedText(target, part, textFont, bounds, textColor)
                        '次表示位置
                        bounds.Location = New PointF(bounds.Left + MeasureTextWidth(target, textFont, part) + 1, bounds.Top)
                    End If

                    ' A missing closing tag makes closeStart -1, which ends the line here, so text
                    ' after an unclosed opening tag is not drawn.
                    If tagEnd >= closeStart OrElse closeStart >= lines(lineIndex).Length Then Exit While

                    part = lines(lineIndex).Substring(tagEnd + 1, (closeStart - tagEnd) - 1)
                    'タグ内色付け部分表示
                    '色取得
                    tagColor = ColorTranslator.FromHtml("#" + colorCode)
                    '長さ算出
                    bounds.Size = New SizeF(target.MeasureString(part, textFont, 1000, measureFormat))
                    bounds.Size = New Size(CInt(bounds.Size.Width + 2), CInt(bounds.Size.Height))
                    DrawAlignedText(target, part, textFont, bounds, tagColor)
                    '次表示位置
                    bounds.Location = New PointF(bounds.Left + MeasureTextWidth(target, textFont, part) + 1, bounds.Top)

                    '次タグ開始
                    tagStart = lines(lineIndex).IndexOf(openTag, closeStart)
                    plainStart = closeStart + closeTag.Length
                    If tagStart = -1 AndAlso plainStart < lines(lineIndex).Length Then
                        '後描画
                        part = lines(lineIndex).Substring(plainStart, lines(lineIndex).Length - plainStart)
                        '長さ算出
                        bounds.Size = New SizeF(target.MeasureString(part, textFont, 1000, measureFormat))
                        bounds.Size = New Size(CInt(bounds.Size.Width + 2), CInt(bounds.Size.Height))
                        DrawAlignedText(target, part, textFont, bounds, textColor)
                        '次表示位置
                        bounds.Location = New PointF(bounds.Left + MeasureTextWidth(target, textFont, part) + 1, bounds.Top)
                    End If
                End While
            Else
                'タグ内色なし

                '一気に描画
                part = lines(lineIndex)
                ' A line with no tags is drawn in one call, and its width is padded by one pixel.
                bounds.Size = New SizeF(target.MeasureString(part, textFont, 1000, measureFormat))
                bounds.Size = New Size(CInt(bounds.Size.Width + 1), CInt(bounds.Size.Height))
                DrawAlignedText(target, part, textFont, bounds, textColor)
            End If
        Next
        measureFormat.Dispose()
    End Sub
    ''' <summary>
    ''' The caller owns both the bitmap and the stream behind it, which is not disposed here.
    ''' </summary>
    Public Function BytesToBitmap(ByRef data As Byte()) As Bitmap
        Dim stream As System.IO.MemoryStream
        Dim result As Bitmap

        stream = New System.IO.MemoryStream(data)

        ' The stream stays open for the bitmap's lifetime, as GDI+ reads from it on demand.
        result = New Bitmap(stream)

        Return result
    End Function
    ''' <summary>
    ''' Measures the whole string with MeasureCharacterRanges and returns the width of its bounds,
    ''' which is the drawn extent rather than the padded box that MeasureString returns. Text wider
    ''' than the 500-pixel layout wraps within it, so the result stays within that width.
    ''' </summary>
    Public Function MeasureTextWidth(ByRef target As Graphics, ByRef textFont As Font, text As String) As Single
        Dim ranges() As CharacterRange
        Dim width As Single
        Dim layout As RectangleF
        Dim measureFormat As StringFormat
        Dim regions As Region()
        Dim measured As RectangleF

        '測定したい文字範囲を指定する
        ReDim ranges(0)
        ranges(0) = New CharacterRange(0, text.Length)

        '測定する文字範囲を指定するためのStringFormat
        measureFormat = New StringFormat
        measureFormat.SetMeasurableCharacterRanges(ranges)

        '描画する長方形の範囲を指定
        layout = New RectangleF(0, 0, 500, 100)

        '測定して、描画範囲の取得
        regions = target.MeasureCharacterRanges(text, textFont, layout, measureFormat)
        measured = regions(0).GetBounds(target)
        For Each measuredRegion As Region In regions
            measuredRegion.Dispose()
        Next
        measureFormat.Dispose()

        width = measured.Width

        Return width
    End Function

    ''' <summary>
    ''' Expects exactly two colons, as in "h:m:s". It returns hours and minutes with the Japanese
    ''' units and drops the seconds, so "1:5:00" gives "1時間05分" with padding and "1時間5分" without.
    ''' Any other number of parts gives the invalid-data message.
    ''' </summary>
    Public Function FormatTimeSpan(text As String, Optional ByVal padMinutes As Boolean = True) As String
        Dim value As String = text
        Dim parts() As String
        Dim result As String

        parts = value.Split(":")
        If UBound(parts) = 2 Then
            If padMinutes = False Then
                result = parts(0) + "時間" + parts(1) + "分"
            Else
                If parts(1).Length = 1 Then
                    result = parts(0) + "時間" + "0" + parts(1) + "分"
                Else
                    result = parts(0) + "時間" + parts(1) + "分"
                End If
            End If
        Else
            result = "無効なデータ"
        End If
        FormatTimeSpan = result
    End Function

    ''' <summary>
    ''' Reads the file to its end through a read-only stream and returns its 32-byte SHA-256 digest.
    ''' Opening a file that does not exist throws from FileStream.
    ''' </summary>
    Public Function ComputeFileHash(filePath As String) As Byte()
        Dim hash() As Byte
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
            Using hasher As New System.Security.Cryptography.SHA256CryptoServiceProvider
                hash = hasher.ComputeHash(stream)
            End Using
        End Using
        Return hash
    End Function

    ''' <summary>
    ''' Concatenates each cell's GetValue result with the separator placed only between entries, so
    ''' three cells give "a;b;c", and an empty array gives "".
    ''' </summary>
    Public Function JoinValues(values() As Cell, Optional ByVal separator As String = ";") As String
        Dim result As String = ""

        For index As Integer = 0 To values.Count - 1
            result &= values(index).GetValue()
            If index < values.Count - 1 Then result += separator
        Next
        Return result
    End Function
End Module
