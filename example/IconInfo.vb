''' <summary>
''' Lists the images of an icon file and saves each as FILE.INDEX.png. Given a width and a
''' PixelFormat name, it also names the image that GetIcon picks.
''' Usage: IconInfo.exe FILE [WIDTH FORMAT]
''' </summary>
Module IconInfo

    Sub Main(ByVal args As String())
        Dim file As New IconFile(args(0))
        For i = 0 To file.Entries.Count - 1
            Dim image As IconImage = file.Entries(i)
            Console.WriteLine("{0}: {1} {2} {3} bytes", i, Describe(image), image.PixelFormat, image.SizeLogical)
            image.Icon.Save(args(0) & "." & i & ".png", Imaging.ImageFormat.Png)
        Next
        If args.Length = 3 Then
            Dim format = CType([Enum].Parse(GetType(Imaging.PixelFormat), args(2)), Imaging.PixelFormat)
            Dim chosen As IconImage = file.GetIcon(New Size(CInt(args(1)), CInt(args(1))), format)
            Console.WriteLine("GetIcon: {0} {1}", Describe(chosen), chosen.PixelFormat)
        End If
    End Sub

    Private Function Describe(ByVal image As IconImage) As String
        Return image.SizePhysical.Width & "x" & image.SizePhysical.Height
    End Function
End Module
