Imports GalleVo.SelteRen

''' <summary>
''' 004: writes to standard output an HTML gallery (with CSS) of the image files given on the command line, captioned with their file names.
''' </summary>
Module Example004
    Function Run(args As String()) As Integer
        Dim pictures = args.Select(Function(path) New Bitmap(path)).ToList()
        Dim captions = args.Select(Function(path) IO.Path.GetFileName(path)).ToList()
        Console.WriteLine(GetHtmlGalleryFromImages(pictures, captions, True))
        Return 0
    End Function
End Module
