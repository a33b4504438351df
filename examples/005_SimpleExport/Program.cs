using System;
using Simple.Export;

// Does the COM host's part: reads the job file named on the command line, runs the export job, prints the outcome.
// usage: SimpleExport.Example.exe <jobfile.xml>
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 1)
        {
            Console.WriteLine("usage: SimpleExport.Example.exe <jobfile.xml>");
            return 2;
        }
        var export = new SimpleExport();
        export.JobFile = args[0];
        if (!export.IsJobFileParsed)
        {
            Console.WriteLine("Failed reading job file: " + args[0]);
            return 1;
        }
        export.RunJob();
        Console.WriteLine(export.ErrorMessage);
        return 0;
    }
}
