''' <summary>
''' One square image that the tests write into an .ico file: its colours and AND mask are
''' worked out from x and y, so a test can ask what each pixel must decode to.
''' </summary>
Friend Class TestIcon

    ''' <summary>
    ''' Serves as both width and height; the directory stores it in a single byte.
    ''' </summary>
    Public ReadOnly Width As Integer
    Public ReadOnly Bits As Integer

    Public Sub New(ByVal width As Integer, ByVal bits As Integer)
        Me.Width = width
        Me.Bits = bits
    End Sub

    ''' <summary>
    ''' Palette index i maps to red i, green 255 - i and blue 7i mod 256, fully opaque; index 3
    ''' gives (3, 252, 21). ImageData writes each entry's fourth byte as 0, so a decoder reading
    ''' that byte as alpha would not match Expected.
    ''' </summary>
    Public Shared Function PaletteColour(ByVal index As Integer) As Color
        Return Color.FromArgb(index, 255 - index, (index * 7) Mod 256)
    End Function

    Public Shared Function Transparent(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' A pixel is masked when x + y is a multiple of 5, e.g. (0, 0) and (2, 3), giving diagonal
        ' stripes.
        Return (x + y) Mod 5 = 0
    End Function

    ''' <summary>The palette index (4 and 8 bits) or ARGB value (24 and 32 bits) at x, y; y = 0 is the top row.</summary>
    Public Function Stored(ByVal x As Integer, ByVal y As Integer) As Integer
        Select Case Bits
            Case 4 : Return (x + 3 * y) Mod 16
            Case 8 : Return (x * 16 + y * 5) Mod 256
            ' 24-bit gets alpha 255 because only B, G and R are written; 32-bit gets alpha 64 +
            ' 4x, so pixel (1, 1) is ARGB (68, 7, 7, 200). Color.FromArgb throws once a component
            ' passes 255, so these images need Width of at most 37 (36 * 7 = 252).
            Case Else : Return Color.FromArgb(If(Bits = 32, 64 + x * 4, 255), x * 7, y * 7, 200).ToArgb()
        End Select
    End Function

    Public Function Expected(ByVal x As Integer, ByVal y As Integer) As Color
        ' The mask wins: a masked pixel is transparent whatever colour or alpha is stored under
        ' it.
        If Transparent(x, y) Then Return Color.Transparent
        If Bits <= 8 Then Return PaletteColour(Stored(x, y))
        ' For 24 and 32 bits the stored integer is already the ARGB value.
        Return Color.FromArgb(Stored(x, y))
    End Function

    ''' <summary>The header, the 16-byte directory entries, then each image's data.</summary>
    Public Shared Function Write(ByVal ParamArray icons() As TestIcon) As Byte()
        Dim images As Byte()() = icons.Select(Function(icon) icon.ImageData()).ToArray()
        Dim data As New MemoryStream
        Dim writer As New BinaryWriter(data)
        writer.Write(0S) : writer.Write(1S) : writer.Write(CShort(icons.Length))
        ' Image data begins after the 6-byte header and one 16-byte entry per image; with Four the
        ' first image sits at 70, and each later one follows the previous image's length.
        Dim offset As Integer = 6 + 16 * icons.Length
        For i = 0 To icons.Length - 1
            ' Width, height, colour count (16 only for 4-bit images, else 0) and a zero reserved
            ' byte.
            writer.Write({CByte(icons(i).Width), CByte(icons(i).Width), CByte(If(icons(i).Bits = 4, 16, 0)), CByte(0)})
            writer.Write(1S) : writer.Write(CShort(icons(i).Bits))
            writer.Write(images(i).Length) : writer.Write(offset)
            offset += images(i).Length
        Next
        For Each image In images
            writer.Write(image)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>BITMAPINFOHEADER (height doubled), palette, pixel rows and mask rows, both bottom-up.</summary>
    Public Function ImageData() As Byte()
        ' A 16px 4-bit image comes to 40 + 64 + 16 * 8 + 16 * 4 = 296 bytes.
        Dim data As New MemoryStream
        Dim writer As New BinaryWriter(data)
        ' Height is doubled because the pixel rows and the mask rows are stacked; the six zero
        ' integers after it complete the 40-byte header with no compression.
        writer.Write(40) : writer.Write(Width) : writer.Write(Width * 2) : writer.Write(1S) : writer.Write(CShort(Bits))
        For i = 1 To 6
            writer.Write(0)
        Next
        If Bits <= 8 Then
            ' 2 ^ Bits palette entries in B, G, R, 0 order: 16 for 4-bit, 256 for 8-bit.
            For i = 0 To (1 << Bits) - 1
                Dim c As Color = PaletteColour(i)
                writer.Write({c.B, c.G, c.R, CByte(0)})
            Next
        End If
        For y = Width - 1 To 0 Step -1
            Dim row As New List(Of Byte)
            For x = 0 To Width - 1
                Dim value As Integer = Stored(x, y)
                Dim c As Color = Color.FromArgb(value)
                Select Case Bits
                    ' Even x starts a byte with its index in the high nibble and odd x fills the
                    ' low nibble, so (0, y) and (1, y) share one byte.
                    Case 4 : If x Mod 2 = 0 Then row.Add(CByte(value << 4)) Else row(row.Count - 1) = row(row.Count - 1) Or CByte(value)
                    Case 8 : row.Add(CByte(value))
                    Case 24 : row.AddRange({c.B, c.G, c.R})
                    Case 32 : row.AddRange({c.B, c.G, c.R, c.A})
                End Select
            Next
            WriteRow(writer, row)
        Next
        For y = Width - 1 To 0 Step -1
            Dim row As New List(Of Byte)
            For x = 0 To Width - 1
                ' Every 8 pixels start a new mask byte, and the leftmost pixel takes the top bit
                ' (&H80); a set bit marks a transparent pixel.
                If x Mod 8 = 0 Then row.Add(0)
                If Transparent(x, y) Then row(row.Count - 1) = row(row.Count - 1) Or CByte(&H80 >> (x Mod 8))
            Next
            WriteRow(writer, row)
        Next
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' Pads the row with zeros to a multiple of 4 bytes, e.g. a 16px mask row grows from 2 bytes to
    ''' 4; it changes the caller's list, and an empty row stays empty.
    ''' </summary>
    Private Shared Sub WriteRow(ByVal writer As BinaryWriter, ByVal row As List(Of Byte))
        While row.Count Mod 4 <> 0
            row.Add(0)
        End While
        writer.Write(row.ToArray())
    End Sub
End Class
