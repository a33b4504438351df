''' <summary>
''' The COM host's part for ExifCom: loads the image named first, sets Artist and Title, saves it as the
''' second name (.tif/.tiff as TIFF, else JPEG) and prints the tags read back from the saved file.
''' Usage: SimpleExif.Example.exe image out [artist] [title]
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SimpleExif.Example.exe image out [artist] [title]")
            Return 2
        End If
        Dim myOut As String = Path.GetFullPath(args(1))
        Using myExif As New ExifCom()
            If Not myExif.GetImage(Path.GetFullPath(args(0))) Then
                Console.Error.WriteLine("cannot load " & args(0))
                Return 1
            End If
            myExif.Artist = If(args.Length > 2, args(2), "SimpleExif example")
            myExif.Title = If(args.Length > 3, args(3), Path.GetFileNameWithoutExtension(args(0)))
            If Path.GetExtension(myOut).StartsWith(".tif", StringComparison.OrdinalIgnoreCase) Then
                myExif.SaveAsTiff(myOut)
            Else
                myExif.SaveAsJpeg(myOut)
            End If
        End Using
        Using myExif As New ExifCom()
            myExif.GetImage(myOut)
            Console.WriteLine("Artist: " & myExif.Artist)
            Console.WriteLine("Title: " & myExif.Title)
            Console.WriteLine("SoftwareUsed: " & myExif.SoftwareUsed)
            Console.WriteLine("Compression: " & myExif.Compression)
        End Using
        Return 0
    End Function
End Module
