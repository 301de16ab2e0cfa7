' Parses an icon stream into decoded bitmaps and picks the image closest to a requested size and
' pixel format. IconFile reads the 6-byte directory header, then builds one IconImage per
' directory entry from the same stream, so each constructor reads its 16-byte entry in turn. Each
' IconImage seeks to its image data, decodes the header, colours, colour indices and transparency
' mask into a Bitmap, then restores the stream position for the next entry. GetIcon looks for an
' exact match, otherwise orders the entries into parallel size and pixel-format lists and calls
' itself with a chosen pair. SizeCollection and PixelFormatCollection are the typed lists used for
' that ordering.
Option Strict On

Imports System.IO

Public Class IconFile

    ''' <summary>
    ''' Filled only by LoadFromStream during construction; Entries hands out this same instance, so
    ''' callers can add or remove images after loading.
    ''' </summary>
    Private _entries As New IconImageCollection

    Public Sub New(ByVal fileName As String)
        ' Delegates to the FileInfo overload, which opens and closes the file.
        Me.New(New FileInfo(fileName))
    End Sub

    Public Sub New(ByVal file As FileInfo)
        ' The Finally closes this stream whether loading succeeds or throws.
        Dim fileStream As FileStream = file.OpenRead()
        Try
            LoadFromStream(fileStream)
        Catch ex As Exception
            ' Rethrows the same exception unchanged; the Finally still closes the stream.
            Throw
        Finally
            fileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads from the stream's current position and leaves it open, so the caller keeps ownership;
    ''' the stream must allow setting Position because every IconImage seeks.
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
    ''' The BinaryReader is never disposed, so the underlying stream is not closed here. Each
    ''' IconImage leaves the stream just past its directory entry, which lets the loop read entries
    ''' back to back.
    ''' </summary>
    Private Sub LoadFromStream(ByVal stream As Stream)
        'Declarations
        Dim count As Short
        Dim i As Integer

        'Ensure the file is an icon/cursor
        With New BinaryReader(stream)
            If .ReadInt16() <> 0 Then ThrowInvalidFormat(New IOException("The Reserved Int16 was not 0"))
            If .ReadInt16() <> 1 Then ThrowInvalidFormat(New IOException("The Type Int16 was not 1.  This may be a cursor file"))

            count = .ReadInt16()
            ' A negative count is not caught. count - 1 is then below zero, so the loop
            ' reads no entries.
            If count = 0 Then ThrowInvalidFormat(New IOException("The Count Int16 was 0.  There are no icons in this file"))

            'Read the entries
            For i = 0 To count - 1
                ' Debug.WriteLine calls are dropped from builds without the DEBUG constant.
                Debug.WriteLine(i)
                Entries.Add(New IconImage(stream))
            Next i
        End With
    End Sub

    ''' <summary>
    ''' Always throws, so the If lines that call it never continue. Every format error, including
    ''' those found inside IconImage, surfaces as an ArgumentException with the specific IOException
    ''' as inner exception.
    ''' </summary>
    Friend Shared Sub ThrowInvalidFormat(ByVal innerException As Exception)
        Throw New ArgumentException("The specified file or stream did not contain a valid icon", "stream", innerException)
    End Sub

    ''' <summary>
    ''' Returns an exact match if one exists; otherwise chooses a width and format pair taken from
    ''' an existing entry and recurses, so the second call ends in the exact-match loop.
    ''' </summary>
    Public Function GetIcon(ByVal size As Size, ByVal pixelformat As Imaging.PixelFormat) As IconImage
        'Ensure and iconimage of the correct pixelformat and size exists in the file
        If (pixelformat = Imaging.PixelFormat.Format32bppArgb _
        Or pixelformat = Imaging.PixelFormat.Format24bppRgb _
        Or pixelformat = Imaging.PixelFormat.Format4bppIndexed _
        Or pixelformat = Imaging.PixelFormat.Format8bppIndexed) Then
            'Ok
        Else
            Throw New ArgumentException("Pixel Format can only be 32 bit, 8 bit or 4 bit", "pixelformat")
        End If

        'Check for an icon already of the given pixelformat and size
        For Each ii As IconImage In Entries
            ' Size.Equals compares both width and height, so a non-square request matches only an
            ' entry of the same shape.
            If (size.Equals(ii.SizePhysical) And (pixelformat = ii.PixelFormat)) Then
                Return ii
            End If
        Next ii

        ' sizes and pfs are parallel: position i in both describes the same entry.
        Dim sizes As New SizeCollection
        Dim pfs As New PixelFormatCollection

        For Each iconImage As IconImage In Entries
            If (sizes.Count = 0) Then
                sizes.Add(iconImage.SizePhysical)
                pfs.Add(iconImage.PixelFormat)
            Else
                Dim itemInserted As Boolean = False
                For i As Integer = 0 To sizes.Count - 1
                    ' Inserts before the first item that is no wider and has no greater format
                    ' value, so the lists trend toward descending width and format. Formats
                    ' compare by the enum's numeric values. Example: entries 16x16 then 32x32 of
                    ' one format give [16], then 32 >= 16 puts 32 at position 0, giving [32, 16].
                    If (iconImage.SizePhysical.Width >= sizes(i).Width And CInt(iconImage.PixelFormat) >= CInt(pfs(i))) Then
                        sizes.Insert(i, iconImage.SizePhysical)
                        pfs.Insert(i, iconImage.PixelFormat)
                        itemInserted = True
                        Exit For
                    End If
                Next i
                ' Nothing qualified, so the entry goes to the end.
                If Not itemInserted Then
                    sizes.Add(iconImage.SizePhysical)
                    pfs.Add(iconImage.PixelFormat)
                End If
            End If
        Next


        'Find the closest image matching the given criteria
        Dim index As Integer
        ' Skips entries wider than requested. If every entry is wider, index runs past the list
        ' and the indexer throws.
        While size.Width < sizes(index).Width
            ' Example: a request 24 wide against widths [48, 32, 16] stops at index 2, the first
            ' entry no wider than requested.
            index += 1
        End While
        Dim matchingWidth As Integer = sizes(index).Width
        ' Continues forward from the width match until the format value is not above the requested
        ' one; width is not rechecked in this loop.
        While pixelformat < pfs(index)
            index += 1
        End While

        Return GetIcon(sizes(index), pfs(index))
    End Function
End Class

''' <summary>
''' Decodes one directory entry and its image data into a Bitmap.
''' </summary>
Public Class IconImage

    Private _width As Byte
    Private _height As Byte
    Private _colorCount As Byte
    Private _planes As Short
    Private _bitCount As Short
    Private _bytesInRes As Integer
    Private _imageOffset As Integer
    Private _icon As Bitmap
    ''' <summary>
    ''' A palette for 4-bit and 8-bit images; for 24-bit and 32-bit images, one colour per pixel.
    ''' </summary>
    Private _colours As Color()
    ''' <summary>
    ''' Indexed [x, y] into _colours, with -1 marking a pixel the mask makes transparent.
    ''' </summary>
    Private _colourIndicies As Integer(,)
    Private _bhSize As Integer
    Private _bhSizeImage As Integer

    ''' <summary>
    ''' Reads the 16-byte directory entry at the current position, seeks to _imageOffset to decode
    ''' the image, and restores the position at the end.
    ''' </summary>
    Friend Sub New(ByVal stream As Stream)
        With New BinaryReader(stream)
            ' Width, height, planes and bit count read here are overwritten by the bitmap header
            ' values below.
            Me._width = .ReadByte()
            Me._height = .ReadByte()
            Me._colorCount = .ReadByte()
            If .ReadByte() <> 0 Then IconFile.ThrowInvalidFormat(New IOException("The Reserved Byte in an IconDirEntry was not 0"))
            Me._planes = .ReadInt16
            Me._bitCount = .ReadInt16
            Me._bytesInRes = .ReadInt32
            Me._imageOffset = .ReadInt32

            'Save the position in the stream, set it to the seeked position
            Dim savedPosition As Long = stream.Position
            ' _imageOffset counts from the file's first byte, so stream position 0 must be the
            ' start of the icon data.
            stream.Position = Me._imageOffset

            'Read the bitmapinfoheader
            Me._bhSize = .ReadInt32
            ' CByte raises OverflowException for header widths above 255 when integer overflow
            ' checks are on.
            Me._width = CByte(.ReadInt32)
            ' The header height covers the colour bitmap and the mask together, hence the halving:
            ' a 32x32 icon stores 64.
            Me._height = CByte(.ReadInt32 / 2)
            Me._planes = .ReadInt16
            Me._bitCount = .ReadInt16
            If .ReadInt32 <> 0 Then IconFile.ThrowInvalidFormat(New IOException("The Compression Int32 of the BitmapInfoHeader was not 0.  This icon may be compressed."))
            Me._bhSizeImage = .ReadInt32
            ' Skips the resolution and important-colour fields to reach the palette or pixel
            ' data. The colour-used field is the number of palette entries stored, 0 for all.
            .ReadInt32()
            .ReadInt32()
            Dim coloursUsed As Integer = .ReadInt32()
            .ReadInt32()

            'Read the bitmap
            Me._icon = New Bitmap(Me._width, Me._height)

            'Get the colours of the Icon
            Me._colourIndicies = New Integer(Me._width - 1, Me._height - 1) {}

            If PixelFormat = Imaging.PixelFormat.Format4bppIndexed Then
                ' A 4-bit palette has at most 16 entries and is capped by the header's colour-used
                ' count. For example, a count of 0 or 16 gives 16 entries.
                Me._colours = New Color(CInt(Math.Min(2 ^ Me._bitCount - 1, If(coloursUsed = 0, 16, coloursUsed) - 1))) {}
            ElseIf PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
                ' An 8-bit palette always holds 2^8 = 256 entries; coloursUsed is not consulted.
                Me._colours = New Color(CInt(2 ^ Me._bitCount - 1)) {}
            Else
                ' With no palette, the colour loop reads pixels directly, so each pixel gets its
                ' own index. Rows are stored bottom-up: for a 2x2 image, (0,1)=0, (1,1)=1,
                ' (0,0)=2, (1,0)=3.
                Me._colours = New Color(CInt(Me._width) * Me._height - 1) {}
                Dim ind As Integer
                For y = Me._height - 1 To 0 Step -1
                    For x = 0 To Me._width - 1
                        Me._colourIndicies(x, y) = ind
                        ind += 1
                    Next
                Next
            End If

            ' Palette entries and 32-bit pixels take four bytes each, blue, green, red, then a
            ' fourth; 24-bit pixels take three.
            For i = 0 To Me._colours.Length - 1
                Dim blue As Byte = .ReadByte()
                Dim green As Byte = .ReadByte()
                Dim red As Byte = .ReadByte()
                Dim alpha As Byte
                If PixelFormat <> Imaging.PixelFormat.Format24bppRgb Then
                    alpha = .ReadByte()
                End If

                ' Only 32-bit images keep the fourth byte as alpha; palette colours are built
                ' opaque.
                If PixelFormat = Imaging.PixelFormat.Format32bppArgb Then
                    Me._colours(i) = Color.FromArgb(alpha, red, green, blue)
                Else
                    Me._colours(i) = Color.FromArgb(red, green, blue)
                End If
            Next

            ' Index data is stored bottom-up, one row at a time, consumed in 4-byte groups.
            If PixelFormat = Imaging.PixelFormat.Format4bppIndexed Or PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
                For y = Me._height - 1 To 0 Step -1
                    'one line of full width of image
                    Dim x As Int32 = 0
                    While x < Me._width - 1
                        'Each group of 4 bytes holds 4 indicies for 8 bit or 8 indicies for 4 bit
                        Dim indicies() As Byte = {.ReadByte(), .ReadByte(), .ReadByte(), .ReadByte()}

                        For i = 0 To 3
                            If PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
                                'value represents index of color
                                Me._colourIndicies(x, y) = indicies(i)
                                x += 1
                            ElseIf PixelFormat = Imaging.PixelFormat.Format4bppIndexed Then

                                'each value byte represents two pixels
                                If indicies(i) < 16 Then
                                    Me._colourIndicies(x, y) = 0
                                    Me._colourIndicies(x + 1, y) = indicies(i)
                                Else
                                    Dim hex As String = indicies(i).ToString("x")
                                    'find colors
                                    Me._colourIndicies(x, y) = CInt("&H" & hex.Substring(0, 1))
                                    Me._colourIndicies(x + 1, y) = CInt("&H" & hex.Substring(1, 1))
                                End If

                                x += 2

                            End If
                            ' Stops reading the group once the row is filled.
                            If x > Me._width - 1 Then
                                Exit For
                            End If
                        Next
                    End While
                Next
            End If

            ' The mask holds one bit per pixel, bottom-up, read four bytes at a time, and it runs
            ' after the colour indices so transparency overrides them.
            For y = Me._height - 1 To 0 Step -1
                Dim x As Integer = 0
                While x < Me._width - 1
                    Dim value() As Byte = {.ReadByte(), .ReadByte(), .ReadByte(), .ReadByte()}
                    Dim maskBits As New Collections.BitArray(value)
                    Dim i As Integer = 0
                    While i < maskBits.Length - 1 And x < Me._width - 1
                        For a = 0 To 7
                            If maskBits(i) Then
                                ' BitArray numbers bits from the least significant upward, so x +
                                ' 7 - a maps them most significant first: byte 0x80 sets bit 7,
                                ' which at a = 7 marks pixel x.
                                Me._colourIndicies(x + 7 - a, y) = -1
                            End If
                            i += 1
                        Next
                        x += 8
                    End While
                End While
            Next

            ' SetPixel draws each pixel: Color.Transparent for -1, otherwise the colour at that
            ' index.
            For x = 0 To Me._width - 1
                For y = 0 To Me._height - 1
                    If Me._colourIndicies(x, y) = -1 Then
                        Me._icon.SetPixel(x, y, Color.Transparent)
                    Else
                        Me._icon.SetPixel(x, y, Me._colours(Me._colourIndicies(x, y)))
                    End If
                Next
            Next x
            ' Restores the position just past this directory entry so IconFile reads the next
            ' entry from there.
            stream.Position = savedPosition
        End With
    End Sub

    Public ReadOnly Property Icon() As Bitmap
        Get
            Return Me._icon
        End Get
    End Property

    ''' <summary>
    ''' Bit counts other than 4, 8, 24 and 32 fall through and return the enum's zero value.
    ''' </summary>
    Public ReadOnly Property PixelFormat() As Imaging.PixelFormat
        Get
            Select Case Me._bitCount
                Case 4
                    Return Imaging.PixelFormat.Format4bppIndexed
                Case 8
                    Return Imaging.PixelFormat.Format8bppIndexed
                Case 24
                    Return Imaging.PixelFormat.Format24bppRgb
                Case 32
                    Return Imaging.PixelFormat.Format32bppArgb
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The image data's byte count from the directory entry, not a dimension.
    ''' </summary>
    Public ReadOnly Property SizeLogical() As Integer
        Get
            Return Me._bytesInRes
        End Get
    End Property

    Public ReadOnly Property SizePhysical() As Size
        Get
            ' Built from the bitmap header values, with the height already halved.
            Return New Size(Me._width, Me._height)
        End Get
    End Property
End Class

''' <summary>
''' Typed wrapper over CollectionBase's List; Item casts each element back to IconImage.
''' </summary>
Public Class IconImageCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As IconImage
        Get
            Return CType(List(index), IconImage)
        End Get
    End Property

    Public Sub Add(ByVal icon As IconImage)
        List.Add(icon)
    End Sub

    Public Function Contains(ByVal icon As IconImage) As Boolean
        Return List.Contains(icon)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal icon As IconImage)
        List.Insert(index, icon)
    End Sub

    Public Sub Remove(ByVal icon As IconImage)
        List.Remove(icon)
    End Sub
End Class

''' <summary>
''' Same wrapper for Size values; Contains and Remove compare boxed Sizes by value.
''' </summary>
Friend Class SizeCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Size
        Get
            Return CType(List(index), Size)
        End Get
    End Property

    Public Sub Add(ByVal size As Size)
        List.Add(size)
    End Sub

    Public Function Contains(ByVal size As Size) As Boolean
        Return List.Contains(size)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal size As Size)
        List.Insert(index, size)
    End Sub

    Public Sub Remove(ByVal size As Size)
        List.Remove(size)
    End Sub
End Class

''' <summary>
''' Same wrapper for pixel formats, compared by enum value in Contains and Remove.
''' </summary>
Friend Class PixelFormatCollection
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As Imaging.PixelFormat
        Get
            Return CType(List(index), Imaging.PixelFormat)
        End Get
    End Property

    Public Sub Add(ByVal format As Imaging.PixelFormat)
        List.Add(format)
    End Sub

    Public Function Contains(ByVal format As Imaging.PixelFormat) As Boolean
        Return List.Contains(format)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal format As Imaging.PixelFormat)
        List.Insert(index, format)
    End Sub

    Public Sub Remove(ByVal format As Imaging.PixelFormat)
        List.Remove(format)
    End Sub
End Class
