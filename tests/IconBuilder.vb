' Builds small icon files in memory, whose pixels follow a pattern that the tests know.
Friend Module IconBuilder

    ' The colour that pixel (x, y), counted from the top left, is written with.
    Public Function Expected(ByVal bitCount As Integer, ByVal x As Integer, ByVal y As Integer) As Color
        Select Case bitCount
            Case 4, 8
                Return Palette(Index(bitCount, x, y))
            Case 24
                Return Color.FromArgb(x * 7, y * 7, 200)
            Case Else
                Return Color.FromArgb(100 + x, x * 7, y * 7, 200)
        End Select
    End Function

    ' Whether the AND mask is set for pixel (x, y).
    Public Function Masked(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return x = y + 3
    End Function

    Private Function Index(ByVal bitCount As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Return (x + 5 * y) Mod (1 << bitCount)
    End Function

    Private Function Palette(ByVal i As Integer) As Color
        Return Color.FromArgb(i, 255 - i, (i * 3) Mod 256)
    End Function

    ' One square image: BitmapInfoHeader, colour table, colour bits and AND mask, rows bottom-up.
    Public Function ImageBytes(ByVal size As Integer, ByVal bitCount As Int16) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(40)
        bw.Write(size)
        bw.Write(size * 2)
        bw.Write(CShort(1))
        bw.Write(bitCount)
        bw.Write(New Byte(23) {})
        If bitCount <= 8 Then
            For i As Integer = 0 To (1 << bitCount) - 1
                Dim c As Color = Palette(i)
                bw.Write(New Byte() {c.B, c.G, c.R, 0})
            Next
        End If
        For y As Integer = size - 1 To 0 Step -1
            Dim row As New List(Of Byte)
            For x As Integer = 0 To size - 1
                Dim c As Color = Expected(bitCount, x, y)
                Select Case bitCount
                    Case 4
                        If x Mod 2 = 0 Then row.Add(0)
                        row(x \ 2) = row(x \ 2) Or CByte(Index(4, x, y) << (4 * (1 - x Mod 2)))
                    Case 8
                        row.Add(CByte(Index(8, x, y)))
                    Case 24
                        row.AddRange({c.B, c.G, c.R})
                    Case 32
                        row.AddRange({c.B, c.G, c.R, c.A})
                End Select
            Next
            WriteRow(bw, row.ToArray())
        Next
        For y As Integer = size - 1 To 0 Step -1
            Dim row((size + 7) \ 8 - 1) As Byte
            For x As Integer = 0 To size - 1
                If Masked(x, y) Then row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x Mod 8))
            Next
            WriteRow(bw, row)
        Next
        Return ms.ToArray()
    End Function

    ' Rows end on a four byte boundary.
    Private Sub WriteRow(ByVal bw As BinaryWriter, ByVal row() As Byte)
        bw.Write(row)
        bw.Write(New Byte((4 - row.Length Mod 4) Mod 4 - 1) {})
    End Sub

    ' An icon file: header, one directory entry for each image, then the images.
    Public Function IconBytes(ByVal ParamArray images()() As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(CShort(0))
        bw.Write(CShort(1))
        bw.Write(CShort(images.Length))
        Dim offset As Integer = 6 + 16 * images.Length
        For Each image As Byte() In images
            Dim bitCount As Int16 = BitConverter.ToInt16(image, 14)
            bw.Write(New Byte() {image(4), image(4), CByte(If(bitCount = 4, 16, 0)), 0})
            bw.Write(CShort(1))
            bw.Write(bitCount)
            bw.Write(image.Length)
            bw.Write(offset)
            offset += image.Length
        Next
        For Each image As Byte() In images
            bw.Write(image)
        Next
        Return ms.ToArray()
    End Function
End Module
