Imports System.IO

Public Class IconImageCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Typed indexer over the untyped CollectionBase list; the CType cast throws if the stored
    ''' object is not an IconImage.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As IconImage
        Get
            Return CType(MyBase.List(index), IconImage)
        End Get
    End Property

    ''' <summary>
    ''' Adding through MyBase.List lets CollectionBase keep the count and enumeration in step with
    ''' this wrapper.
    ''' </summary>
    Public Sub Add(ByVal icon As IconImage)
        MyBase.List.Add(icon)
    End Sub

    Public Function Contains(ByVal icon As IconImage) As Boolean
        Return MyBase.List.Contains(icon)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal icon As IconImage)
        MyBase.List.Insert(index, icon)
    End Sub

    Public Sub Remove(ByVal icon As IconImage)
        MyBase.List.Remove(icon)
    End Sub
End Class

''' <summary>
''' Holds Size values that GetIcon keeps in step by index with a PixelFormatCollection, so entry i
''' in both lists describes the same image.
''' </summary>
Friend Class SizeCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Size
        Get
            Return DirectCast((MyBase.List(index)), Size)
        End Get
    End Property

    Public Sub Add(ByVal size As Size)
        MyBase.List.Add(size)
    End Sub

    ''' <summary>
    ''' Size is a value type, so Contains and Remove match entries by equal width and height rather
    ''' than by identity.
    ''' </summary>
    Public Function Contains(ByVal size As Size) As Boolean
        Return MyBase.List.Contains(size)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal size As Size)
        MyBase.List.Insert(index, size)
    End Sub

    Public Sub Remove(ByVal size As Size)
        MyBase.List.Remove(size)
    End Sub
End Class

''' <summary>
''' Parallel to SizeCollection: GetIcon inserts into both at the same index so they stay aligned.
''' </summary>
Friend Class PixelFormatCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Imaging.PixelFormat
        Get
            Return CType(MyBase.List(index), Imaging.PixelFormat)
        End Get
    End Property

    Public Sub Add(ByVal format As Imaging.PixelFormat)
        MyBase.List.Add(format)
    End Sub

    Public Function Contains(ByVal format As Imaging.PixelFormat) As Boolean
        Return MyBase.List.Contains(format)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal format As Imaging.PixelFormat)
        MyBase.List.Insert(index, format)
    End Sub

    Public Sub Remove(ByVal format As Imaging.PixelFormat)
        MyBase.List.Remove(format)
    End Sub
End Class

Public Class IconImage
    Private _width As Integer
    Private _height As Integer
    ''' <summary>
    ''' The fields from the 16-byte directory entry are read first, and the bitmap header then
    ''' overwrites width, height, planes and bit count with its own values.
    ''' </summary>
    Private _colorCount As Byte
    'Reserved byte must always be 0
    Private _planes As Int16
    Private _bitCount As Int16
    Private _bytesInRes As Int32
    Private _imageOffset As Int32


    Private _icon As Bitmap
    Private _colours() As Color
    ''' <summary>
    ''' Per-pixel index into _colours, or -1 when the AND mask marks the pixel transparent.
    ''' </summary>
    Private _colourIndicies(,) As Integer

    'BitmapInfoHeader
    Private _bhSize As Int32
    Private _bhSizeImage As Int32

    ''' <summary>
    ''' Reads one 16-byte directory entry, jumps to its image data to decode it into a Bitmap, then
    ''' restores the stream position so the next entry can be read straight after this one.
    ''' </summary>
    Friend Sub New(ByVal stream As System.IO.Stream)

        Dim br As New BinaryReader(stream)

        _width = br.ReadByte
        _height = br.ReadByte
        _colorCount = br.ReadByte

        If br.ReadByte <> 0 Then
            IconFile.ThrowInvalidFormat(New IOException("The Reserved Byte in an IconDirEntry was not 0"))
        End If

        _planes = br.ReadInt16
        _bitCount = br.ReadInt16
        _bytesInRes = br.ReadInt32
        _imageOffset = br.ReadInt32

        ' Saved so the caller's sequential walk through the directory continues at the following
        ' entry.
        Dim pos As Long = stream.Position
        If _imageOffset < 0 OrElse _imageOffset > stream.Length Then
            IconFile.ThrowInvalidFormat(New IOException("The Image Offset of an IconDirEntry lies outside the stream"))
        End If
        stream.Position = _imageOffset

        'BitmapInfoHeader
        _bhSize = br.ReadInt32
        _width = br.ReadInt32
        ' The header height covers both the colour image and the AND mask stacked together, so it
        ' is halved, e.g. 64 becomes 32.
        _height = CInt(br.ReadInt32 / 2.0R)
        _planes = br.ReadInt16
        _bitCount = br.ReadInt16
        If br.ReadInt32 <> 0 Then
            IconFile.ThrowInvalidFormat(New IOException("The Compression Int32 of the BitmapInfoHeader was not 0.  This icon may be compressed."))
        End If

        _bhSizeImage = br.ReadInt32
        br.ReadInt32()
        br.ReadInt32()
        br.ReadInt32()
        br.ReadInt32()

        _icon = New Bitmap(_width, _height)
        ReDim _colourIndicies(_width - 1, _height - 1)

        Dim pixnum As Integer
        Dim i, x, y As Integer
        ' For indexed formats _colours is the palette; for 24 and 32 bit there is no palette, so
        ' each pixel gets its own slot and the colour read below is the pixel data itself.
        If PixelFormat = Imaging.PixelFormat.Format4bppIndexed Then '4bpp
            ' A 4 bit palette holds at most 16 entries, cut down to the entry's colour count, e.g.
            ' colorCount 16 gives indices 0 to 15.
            ReDim _colours(CInt(Math.Min(Math.Pow(2, _bitCount) - 1, _colorCount - 1)))
        ElseIf PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
            ReDim _colours(CInt(Math.Pow(2, _bitCount) - 1))
        Else
            ReDim _colours(CInt(_width) * _height - 1)
            ' Rows are stored bottom-up, so slots are numbered from the last row upward; for a 2x2
            ' image (0,1)=0, (1,1)=1, (0,0)=2, (1,0)=3.
            For i = _height - 1 To 0 Step -1
                For x = 0 To _width - 1
                    _colourIndicies(x, i) = pixnum
                    pixnum += 1
                Next
            Next
        End If

        Dim alpha, red, green, blue As Byte
        ' Each entry is stored blue, green, red, then a fourth byte; only 24 bit data omits the
        ' fourth byte.
        For pixnum = 0 To _colours.Length - 1
            blue = br.ReadByte
            green = br.ReadByte
            red = br.ReadByte
            If PixelFormat <> Imaging.PixelFormat.Format24bppRgb Then
                'Only read alpha if we are doing a 32 bit icon
                alpha = br.ReadByte
            End If

            If PixelFormat = Imaging.PixelFormat.Format32bppArgb Then
                _colours(pixnum) = Color.FromArgb(alpha, red, green, blue) 'create the colour and add to Colours
            Else
                ' For indexed palettes the fourth byte is read but dropped, so these colours are
                ' fully opaque.
                _colours(pixnum) = Color.FromArgb(red, green, blue)
            End If

        Next

        'Read the Bitmap Pixel Data
        Dim y2, byteIndex, bitIndex As Integer
        If PixelFormat = Imaging.PixelFormat.Format4bppIndexed Or PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then 'if the image is 4 or 8 bit
            ' Index rows are read bottom-up, four bytes at a time, to match the row padding to a
            ' 4-byte boundary.
            For y = _height - 1 To 0 Step -1
                x = 0
                While x < _width - 1
                    Dim pixels() As Byte
                    pixels = New Byte() {br.ReadByte, br.ReadByte, br.ReadByte, br.ReadByte} 'reads 4 bytes at a time so that br.BaseStream is always on a Int32 boundary
                    For byteIndex = 0 To 3 'for bytes 0-3
                        If byteIndex > 3 Or x > _width - 1 Then
                            Exit For
                        End If
                        If PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
                            _colourIndicies(x, y) = pixels(byteIndex)
                            x += 1
                        ElseIf PixelFormat = Imaging.PixelFormat.Format4bppIndexed Then
                            ' Each byte packs two pixels with the left pixel in the high nibble; a
                            ' value under 16 has a high nibble of 0.
                            If pixels(byteIndex) < 16 Then
                                _colourIndicies(x, y) = 0
                                _colourIndicies(x + 1, y) = pixels(byteIndex)
                            Else
                                ' The two hex digits are the two nibbles, e.g. 0xA3 gives "a3", so
                                ' the left pixel gets index 10 and the right pixel gets index 3.
                                Dim temp As String = pixels(byteIndex).ToString("x")
                                _colourIndicies(x, y) = CInt("&H" & temp.Substring(0, 1))
                                _colourIndicies(x + 1, y) = CInt("&H" & temp.Substring(1, 1))
                            End If
                            x += 2
                        End If
                    Next
                End While
            Next
        End If

        ' The AND mask follows the colour data: one bit per pixel, rows bottom-up, also read in
        ' 4-byte groups.
        For y2 = _height - 1 To 0 Step -1
            x = 0
            While x < _width - 1
                Dim pixels() As Byte
                pixels = New Byte() {br.ReadByte, br.ReadByte, br.ReadByte, br.ReadByte}
                ' BitArray numbers bits from the least significant bit of each byte, so bit i of a
                ' byte maps to pixel x+7-i, putting the most significant bit on the leftmost
                ' pixel.
                Dim bits As New BitArray(pixels)
                bitIndex = 0
                ' Each pass consumes one byte, i.e. eight pixels.
                Do Until bitIndex >= bits.Length - 1 Or x >= _width - 1
                    For i = 0 To 7 'Get the 8 bits of the current byte
                        If bits(bitIndex) Then
                            _colourIndicies(x + 7 - i, y2) = -1
                        End If
                        bitIndex += 1
                    Next
                    x += 8
                Loop
            End While
        Next

        ' Both index passes must finish before this step, because a mask bit overrides the colour
        ' index with the -1 marker.
        For x = 0 To _width - 1
            For y = 0 To _height - 1
                If _colourIndicies(x, y) = -1 Then
                    Icon.SetPixel(x, y, Color.Transparent)
                ElseIf _colourIndicies(x, y) < 0 OrElse _colourIndicies(x, y) >= _colours.Length Then
                    IconFile.ThrowInvalidFormat(New IOException("A pixel refers to a colour that is not in the colour table"))
                Else
                    Icon.SetPixel(x, y, _colours(_colourIndicies(x, y)))
                End If
            Next
        Next
        stream.Position = pos
    End Sub


    Public ReadOnly Property Icon() As Bitmap
        Get
            Return _icon
        End Get
    End Property

    ''' <summary>
    ''' Maps the bit count onto the matching System.Drawing format; other bit counts fall through
    ''' without a value.
    ''' </summary>
    Public ReadOnly Property PixelFormat() As Imaging.PixelFormat
        Get
            Select Case _bitCount
                Case 4
                    Return Imaging.PixelFormat.Format4bppIndexed
                Case 8
                    Return Imaging.PixelFormat.Format8bppIndexed
                Case 24
                    Return Imaging.PixelFormat.Format24bppRgb
                Case 32
                    Return Imaging.PixelFormat.Format32bppArgb
                Case Else
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The byte size of the image data as the directory entry declares it, not measured from the
    ''' stream.
    ''' </summary>
    Public ReadOnly Property SizeLogical() As Int32
        Get
            Return _bytesInRes
        End Get
    End Property

    ''' <summary>
    ''' Built from the bitmap header values, with the height already halved.
    ''' </summary>
    Public ReadOnly Property SizePhysical() As Size
        Get
            Return New Size(_width, _height)
        End Get
    End Property
End Class

Public Class IconFile
    Private _entries As New IconImageCollection

    Public Sub New(ByVal fileName As String)
        Me.New(New FileInfo(fileName))
    End Sub

    ''' <summary>
    ''' The stream is opened here, so it is closed in Finally whether or not loading throws.
    ''' </summary>
    Public Sub New(ByVal file As FileInfo)
        Dim fs As FileStream = file.OpenRead()
        Try
            LoadFromStream(fs)
        Catch ex As Exception
            Throw
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The caller's stream is left open and positioned after the last directory entry.
    ''' </summary>
    Public Sub New(ByVal stream As Stream)
        LoadFromStream(stream)
    End Sub

    Public ReadOnly Property Entries() As IconImageCollection
        Get
            Return _entries
        End Get
    End Property

    ''' <summary>
    ''' Checks the 6-byte header, then creates one IconImage per directory entry; each constructor
    ''' reads its own entry and restores the position, so the entries are read in order.
    ''' </summary>
    Private Sub LoadFromStream(ByVal stream As Stream)
        Dim br As New System.IO.BinaryReader(stream)

        If br.ReadInt16 <> 0 Then
            ThrowInvalidFormat(New IOException("The Reserved Int16 was not 0"))
        End If
        ' Type 1 marks an icon; any other value, such as a cursor's, is rejected.
        If br.ReadInt16 <> 1 Then
            ThrowInvalidFormat(New IOException("The Type Int16 was not 1.  This may be a cursor file"))
        End If

        Dim count As Int16 = br.ReadInt16
        If count = 0 Then
            ThrowInvalidFormat(New IOException("The Count Int16 was 0.  There are no icons in this file"))
        End If

        'Create New IconImage Objects
        Dim c As Integer
        For c = 0 To count - 1
            System.Diagnostics.Debug.WriteLine(c)
            Entries.Add(New IconImage(stream))
        Next

    End Sub

    ''' <summary>
    ''' Every format error is wrapped in an ArgumentException naming "stream", with the detail kept
    ''' as the inner exception.
    ''' </summary>
    Friend Shared Sub ThrowInvalidFormat(ByVal innerException As Exception)
        Throw New ArgumentException("The specified file or stream did not contain a valid icon", "stream", innerException)
    End Sub

    ''' <summary>
    ''' Returns an exact size and format match if one exists; otherwise it picks the closest entry
    ''' and calls itself with that entry's own size and format, which then matches exactly.
    ''' </summary>
    Public Function GetIcon(ByVal size As Size, ByVal pixelformat As Imaging.PixelFormat) As IconImage
        Dim e As IconImage

        If pixelformat <> Imaging.PixelFormat.Format8bppIndexed AndAlso _
            pixelformat <> Imaging.PixelFormat.Format4bppIndexed AndAlso _
            pixelformat <> Imaging.PixelFormat.Format24bppRgb AndAlso _
            pixelformat <> Imaging.PixelFormat.Format32bppArgb Then
            Throw New ArgumentException("Pixel Format can only be 32 bit, 8 bit or 4 bit", "pixelformat")
        End If

        'Try to find an exact match for the pixelformat and size
        For Each e In Entries
            If size.Equals(e.SizePhysical) And pixelformat = e.PixelFormat Then
                Return e
            End If
        Next

        'An exact match was not found
        Dim sizeList As New SizeCollection
        Dim pixelList As New PixelFormatCollection

        ' Builds parallel lists sorted by width, largest first, then by bit depth, highest first;
        ' e.g. 32x32@32, 32x32@8, 16x16@32, 16x16@4.
        For Each e In Entries
            If sizeList.Count = 0 Then
                'first time through routine, so add the bitcount and size to the list.
                sizeList.Add(e.SizePhysical)
                pixelList.Add(e.PixelFormat)
            Else
                'if this is the 2nd time through the loop
                'add the img.bitcount and img.size to the list at correct location.
                'this list will then be sorted by size and pixel format.
                Dim size_added As Boolean = False
                Dim i2 As Integer = 0
                Do While i2 <= sizeList.Count - 1
                    ' The new entry goes before the first item it is wider than, or equal in width
                    ' to and at least as deep as.
                    If e.SizePhysical.Width > sizeList.Item(i2).Width OrElse (e.SizePhysical.Width = sizeList.Item(i2).Width And Image.GetPixelFormatSize(e.PixelFormat) >= Image.GetPixelFormatSize(pixelList.Item(i2))) Then
                        sizeList.Insert(i2, e.SizePhysical)
                        pixelList.Insert(i2, e.PixelFormat)
                        size_added = True
                        Exit Do
                    End If
                    i2 += 1
                Loop
                'if size was not added then it is either the last icon,
                'or it must go on end of list
                If Not size_added Then
                    sizeList.Add(e.SizePhysical)
                    pixelList.Add(e.PixelFormat)
                End If
            End If
        Next

        ' Stops at the first width not above the requested width, or at the last entry if every
        ' entry is larger.
        Dim i As Integer = 0
        'find where preferred size is in the size list
        Do While i < sizeList.Count - 1 AndAlso size.Width < sizeList.Item(i).Width
            i += 1
        Loop

        Dim preferredWidth As Integer = sizeList.Item(i).Width

        'find where the preferred bitcount is in the pixel list
        While i < pixelList.Count - 1 AndAlso sizeList.Item(i + 1).Width = preferredWidth AndAlso Image.GetPixelFormatSize(pixelformat) < Image.GetPixelFormatSize(pixelList.Item(i))
            i += 1
        End While

        ' The chosen pair comes from an existing entry, so the recursive call finds it in the
        ' exact-match loop.
        Return GetIcon(sizeList.Item(i), pixelList.Item(i))
    End Function
End Class
