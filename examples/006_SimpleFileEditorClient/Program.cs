using System;
using Simple.FileEditor.Client;

// Does the COM host's part: creates the FileClient and counts the pages of the file named on the command line.
// Without a valid imaging SDK licence the constructor is refused, and the refusal is printed.
// usage: SimpleFileEditorClient.Example.exe <file>
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.WriteLine("usage: SimpleFileEditorClient.Example.exe <file>");
            return 2;
        }
        FileClient fc;
        try
        {
            fc = new FileClient();
        }
        catch (Exception e)
        {
            Console.WriteLine("refused: " + e.Message);
            return 1;
        }
        Console.WriteLine(fc.GetPageCount(args[0]));
        return 0;
    }
}
