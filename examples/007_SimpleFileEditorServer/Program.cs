using System;
using Simple.FileEditor.Server;

// Does the COM host's part: prints the page count of a TIFF and saves its page 1 to a second TIFF,
// both named on the command line.
// usage: SimpleFileEditorServer.Example.exe <in.tif> <page1.tif>
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.WriteLine("usage: SimpleFileEditorServer.Example.exe <in.tif> <page1.tif>");
            return 2;
        }
        var fs = new FileServer();
        fs.New();
        try
        {
            Console.WriteLine("pages: " + fs.GetPageCount(args[0]));
        }
        catch (Exception e)
        {
            // GetPageCount has no status path: a file LibTiff cannot open throws.
            Console.WriteLine("cannot read " + args[0] + ": " + e.Message);
            return 1;
        }
        bool ok = fs.SaveTiffPage(args[0], args[1], 1);
        Console.WriteLine(ok ? "page 1 saved to " + args[1] : fs.StatusMessage);
        return ok ? 0 : 1;
    }
}
