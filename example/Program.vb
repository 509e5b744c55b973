' Lists the images of an icon file, picks one with GetIcon and saves it as a PNG file.
' Usage: Example.exe file.ico [width pixelformat out.png], e.g. Example.exe app.ico 32 Format32bppArgb app.png
Module Program
    Sub Main(ByVal args() As String)
        Dim file As New IconFile(args(0))
        For Each image As IconImage In file.Entries
            Console.WriteLine("{0}x{1} {2} {3} bytes", image.SizePhysical.Width, image.SizePhysical.Height, image.PixelFormat, image.SizeLogical)
        Next
        If args.Length < 4 Then Return
        Dim format As PixelFormat = CType([Enum].Parse(GetType(PixelFormat), args(2)), PixelFormat)
        Dim picked As IconImage = file.GetIcon(New Size(CInt(args(1)), CInt(args(1))), format)
        picked.Icon.Save(args(3), ImageFormat.Png)
        Console.WriteLine("saved {0}x{1} {2} as {3}", picked.SizePhysical.Width, picked.SizePhysical.Height, picked.PixelFormat, args(3))
    End Sub
End Module
