using System;
using Simple.Transfer;

// Does the COM host's part: uploads a file to a URL, both named on the command line, with optional name=value pairs.
// usage: SimpleTransfer.Example.exe <file> <url> [name=value ...]
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.WriteLine("usage: SimpleTransfer.Example.exe <file> <url> [name=value ...]");
            return 2;
        }
        var http = new TransferHTTP { LocalFilePath = args[0], ConnectURL = args[1] };
        string[] pairs = new string[args.Length - 2];
        Array.Copy(args, 2, pairs, 0, pairs.Length);
        http.SetParams(ref pairs);
        bool ok = http.Upload();
        Console.WriteLine(ok ? http.ServerResponse : http.ErrorMessage);
        return ok ? 0 : 1;
    }
}
