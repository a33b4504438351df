/*
 * Drives SimpleExport end to end on JobFolder fixtures: each test sets its flags, calls RunJob,
 * and then checks ErrorMessage together with the files written, moved or removed. The static
 * constructor seeds the registry value behind %DEFAULTINPUT% before any test runs. Beyond RunJob,
 * the tests cover the job-file round trip, placeholder resolution in ReplacePath, field validation
 * and the messages for faulty jobs.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.Win32;
using Simple.Export;
using Xunit;

public class SimpleExportTests
{
    /// <summary>
    /// The registry's Input value is set to this path, and the ReplacePath test expects
    /// %DEFAULTINPUT% to resolve to it.
    /// </summary>
    static readonly string DefaultInput = Path.Combine(Path.GetTempPath(), "se-default-input");

    // The DefaultFolders values are read from HKLM; Mono's emulated registry is pointed at a folder of the tests' own.
    static SimpleExportTests()
    {
        // A fresh registry folder per run keeps values written by earlier runs from leaking in;
        // the variable is set before Registry.LocalMachine is first used.
        string registry = Path.Combine(Path.GetTempPath(), "se-registry-" + Guid.NewGuid().ToString("N"));
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\SimpleIndex\DefaultFolders"))
        {
            key.SetValue("Input", DefaultInput);
        }
    }

    /// <summary>
    /// Loads an output file and returns the Document children of its root; it throws if the file is
    /// missing or not XML.
    /// </summary>
    static XElement[] Documents(string file) => XDocument.Load(file).Root.Elements("Document").ToArray();

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void RunJob_ExportsIndexThroughStylesheet_AsXmlOrText(bool csvLeavingImages)
    {
        var job = new JobFolder();
        JobFolder.SaveImage(Path.Combine(job.Root, "outside.tif"), Color.Gray);
        // Row 003 reaches outside the image folder through "\..\"; both branches expect only 001
        // and 002 in the output while the job still completes.
        job.WriteIndex(JobFolder.LineA, "\"003\",\"Out\",\"z\",\"\\..\\outside.tif\"", JobFolder.LineB);
        string output = Path.Combine(job.Out, csvLeavingImages ? "export.csv" : "export.xml");
        var export = job.Export(csvLeavingImages ? job.CsvXsl : job.XmlXsl, output);
        // Left in place, images appear in the CSV as ImageFolder joined to the indexed path,
        // whereas the XML branch keeps the relative path "\sub\a.tif".
        export.mSourceFilesLeave = csvLeavingImages;

        export.RunJob();

        Assert.Equal("Job Completed", export.ErrorMessage);
        if (csvLeavingImages)
        {
            Assert.Equal(new[] { "001,Smith & Co," + job.Images + "\\sub\\a.tif", "002,Jones," + job.Images + "\\sub\\b.tif" },
                File.ReadAllLines(output));
        }
        else
        {
            XElement[] docs = Documents(output);
            Assert.Equal(new[] { "001", "002" }, docs.Select(d => d.Element("DocNo").Value));
            Assert.Equal("Smith & Co", docs[0].Element("Name").Value);
            Assert.Equal("\\sub\\a.tif", docs[0].Element("Image").Value);
        }
    }

    [Theory]
    [InlineData(false)]
    [InlineData(true)]
    public void RunJob_CopiesOrMovesImagesAndFullText(bool move)
    {
        var job = new JobFolder();
        var export = job.Export(job.XmlXsl, Path.Combine(job.Out, "export.xml"));
        // The copy and move flags are set as opposites, so each case runs with only one of them
        // on.
        export.mSourceFilesCopy = !move;
        export.mSourceFilesMove = move;
        // Read before the run because a move removes the source.
        byte[] image = File.ReadAllBytes(Path.Combine(job.Images, "sub", "a.tif"));

        export.RunJob();

        Assert.Equal("Job Completed", export.ErrorMessage);
        // The output mirrors the sub folder, and the full text is renamed from .txt to
        // .PVFULLTEXT.
        Assert.Equal(image, File.ReadAllBytes(Path.Combine(job.Out, "sub", "a.tif")));
        Assert.True(File.Exists(Path.Combine(job.Out, "sub", "b.tif")));
        Assert.Equal("full text a", File.ReadAllText(Path.Combine(job.Out, "sub", "a.PVFULLTEXT")));
        // Sources remain only when copying; moving removes both the image and its full text.
        Assert.Equal(!move, File.Exists(Path.Combine(job.Images, "sub", "a.tif")));
        Assert.Equal(!move, File.Exists(Path.Combine(job.Images, "sub", "a.txt")));
    }

    [Fact]
    public void RunJob_EmbedsImagesAsBase64_WhichDecodeBack()
    {
        var job = new JobFolder();
        string source = Path.Combine(job.Images, "sub", "a.tif");
        var export = job.Export(job.XmlXsl, Path.Combine(job.Out, "export.xml"));
        export.mSourceFilesToBase64 = true;

        export.RunJob();

        string embedded = Documents(Path.Combine(job.Out, "export.xml"))[0].Element("Image").Value;
        // The embedded value must match ImageToBase64 of the source, and decoding it through a
        // file with ImageFromBase64 must give the original bytes back.
        Assert.Equal(export.ImageToBase64(source), embedded);
        string text = Path.Combine(job.Root, "a.b64"), decoded = Path.Combine(job.Root, "a-decoded.tif");
        File.WriteAllText(text, embedded);
        export.ImageFromBase64(text, decoded);
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(decoded));
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void RunJob_Base64OrLeave_TakeImagesFromTheResolvedImageFolder(bool base64)
    {
        var job = new JobFolder();
        var export = job.Export(job.XmlXsl, Path.Combine(job.Out, "export.xml"));
        // GetTempPath ends with a separator, so a path like "/tmp/se-x/images" becomes
        // "%USERTEMP%se-x/images"; the placeholder must be resolved before images are read in both
        // modes.
        export.ImageFolder = job.Images.Replace(Path.GetTempPath(), "%USERTEMP%");
        export.mSourceFilesToBase64 = base64;
        export.mSourceFilesLeave = !base64;

        export.RunJob();

        // Joined with a backslash to match how the export writes left-in-place paths.
        string source = job.Images + "\\sub\\a.tif";
        Assert.Equal(base64 ? export.ImageToBase64(source) : source, Documents(Path.Combine(job.Out, "export.xml"))[0].Element("Image").Value);
    }

    [Fact]
    public void RunJob_SeparateOutput_WritesOneFilePerDocument()
    {
        var job = new JobFolder();
        var export = job.Export(job.XmlXsl, Path.Combine(job.Out, "export.xml"));
        export.mSeparateOutput = true;

        export.RunJob();

        Assert.Equal("Job Completed", export.ErrorMessage);
        // In separate mode each document goes to a file named after its image path, placed under
        // Out: sub/a.xml and sub/b.xml.
        Assert.Equal("001", Documents(Path.Combine(job.Out, "sub", "a.xml")).Single().Element("DocNo").Value);
        Assert.Equal("002", Documents(Path.Combine(job.Out, "sub", "b.xml")).Single().Element("DocNo").Value);
    }

    [Fact]
    public void RunJob_AppendsToOutput_ThenStartsTheNextGroupAndSavesTheJob()
    {
        var job = new JobFolder();
        // With mSkipHeaderRow the header line is dropped, so each run adds two documents.
        job.WriteIndex("\"DocNo\",\"Name\",\"Skip\",\"Image\"", JobFolder.LineA, JobFolder.LineB);
        string jobFile = Path.Combine(job.Root, "job.xml");
        var setup = job.Export(job.XmlXsl, Path.Combine(job.Out, "group_%Number%.xml"), "Number=1", "MaxFiles=5");
        setup.mAppendAutomatically = true;
        setup.mSkipHeaderRow = true;
        // The second SimpleExport is loaded only from the job file, so every setting used here
        // must survive JobFileSave.
        Assert.True(setup.JobFileSave(jobFile, "Export"));
        var export = new SimpleExport { JobFile = jobFile };

        // The index is never removed, so each run adds 2 documents: runs 1 and 2 bring group_1 to
        // 4, a third 2 would make 6, past MaxFiles=5, so Number moves to 2 and runs 3 and 4 fill
        // group_2 with 4.
        for (int run = 0; run < 4; run++) export.RunJob();

        Assert.Equal("Job Completed", export.ErrorMessage);
        Assert.Equal(4, Documents(Path.Combine(job.Out, "group_1.xml")).Length);
        XElement[] second = Documents(Path.Combine(job.Out, "group_2.xml"));
        Assert.Equal(new[] { "2", "2", "2", "2" }, second.Select(d => d.Element("Group").Value));
        XElement saved = XDocument.Load(jobFile).Root;
        // The advanced Number is written back to the job file, so a later load continues with
        // group 2.
        Assert.Equal("2", saved.Element("Number").Element("Value").Value);
        Assert.Equal("True", saved.Element("mSkipHeaderRow").Element("Value").Value);
    }

    [Fact]
    public void RunJob_BacksUpOutputBeforeAppending_AndRemovesTheIndexFile()
    {
        var job = new JobFolder();
        string output = Path.Combine(job.Out, "export.xml");
        // MaxFiles=100 keeps both runs in the same file.
        var export = job.Export(job.XmlXsl, output, "Number=1", "MaxFiles=100");
        export.mAppendAutomatically = true;
        export.mBackupSourceFile = true;
        export.mRemoveProcessedIndexFiles = true;

        export.RunJob();
        // After a successful run the index file is removed, so it has to be written again for the
        // second run.
        Assert.False(File.Exists(job.Index));
        string first = File.ReadAllText(output);
        job.WriteIndex(JobFolder.LineB);
        export.RunJob();

        // The backup holds the output as it stood before the second run appended to it.
        Assert.Equal(first, File.ReadAllText(output + ".bak"));
        Assert.Equal(new[] { "001", "002", "002" }, Documents(output).Select(d => d.Element("DocNo").Value));
        Assert.False(File.Exists(job.Index));
    }

    [Fact]
    public void JobFile_ReadsEntriesInAnyOrder_SavesThemAlike_AndRunsTheJob()
    {
        var job = new JobFolder();
        string jobFile = Path.Combine(job.Root, "job.xml");
        // The entries are deliberately out of order; %CONFIGFILEFOLDER% is the job file's folder
        // (Root, where index.txt lives), and the assertions expect mBakupSourceFile to set
        // mBackupSourceFile and FiledNames to fill FieldNames.
        File.WriteAllText(jobFile,
            "<Export>" +
            "<mBakupSourceFile><Type>Settings</Type><Value>True</Value></mBakupSourceFile>" +
            "<IndexFile><Type>Fields</Type><Value>%CONFIGFILEFOLDER%/index.txt</Value></IndexFile>" +
            "<OutputFile><Type>Fields</Type><Value>" + job.Out + "/doc_%Batch%.xml</Value></OutputFile>" +
            "<Batch><Type>Variable</Type><Value>7</Value></Batch>" +
            "<ImageFolder><Type>Fields</Type><Value>" + job.Images + "</Value></ImageFolder>" +
            "<XsltFile><Type>Fields</Type><Value>" + job.XmlXsl + "</Value></XsltFile>" +
            "<FiledNames><Type>Fields</Type><Value>" + JobFolder.Names + "</Value></FiledNames>" +
            "<FiledTypes><Type>Fields</Type><Value>" + JobFolder.Types + "</Value></FiledTypes>" +
            "<Delimiter><Type>Fields</Type><Value>,</Value></Delimiter>" +
            "</Export>");

        var read = new SimpleExport { JobFile = jobFile };
        // Assigning JobFile parses it right away, as IsJobFileParsed shows.
        Assert.True(read.IsJobFileParsed);
        string saved = Path.Combine(job.Root, "saved.xml");
        // The run below uses the re-saved file, so anything lost in saving would show up as a
        // failure there.
        Assert.True(read.JobFileSave(saved, read.TemplateType));
        var export = new SimpleExport { JobFile = saved };
        export.RunJob();

        Assert.True(export.IsJobFileParsed);
        Assert.Equal("Export", export.TemplateType);
        Assert.Equal(new[] { "Batch", "7" }, new[] { export.TableVariables.Rows[0]["Name"], export.TableVariables.Rows[0]["Value"] });
        Assert.Equal(JobFolder.Names, export.FieldNames);
        Assert.True(export.mBackupSourceFile);
        Assert.Equal("Job Completed", export.ErrorMessage);
        // %Batch% in OutputFile resolves to the variable's 7.
        Assert.Equal(2, Documents(Path.Combine(job.Out, "doc_7.xml")).Length);
    }

    [Theory]
    [InlineData("%DEFAULTINPUT%/batch")]
    [InlineData("%CONFIGFILEFOLDER%/batch")]
    [InlineData("%USERTEMP%batch")]
    public void ReplacePath_ResolvesPlaceholders(string value)
    {
        // This job file is never created; %CONFIGFILEFOLDER% needs only its directory.
        string jobFile = Path.Combine(Path.GetTempPath(), "se-config", "job.xml");
        var export = new SimpleExport { JobFile = jobFile };

        // %USERTEMP% becomes GetTempPath, separator included, so "%USERTEMP%batch" maps to
        // GetTempPath() + "batch".
        string expected = value.Contains("%DEFAULTINPUT%") ? DefaultInput + "/batch"
            : value.Contains("%CONFIGFILEFOLDER%") ? Path.GetDirectoryName(jobFile) + "/batch"
            : Path.GetTempPath() + "batch";
        Assert.Equal(expected, export.ReplacePath(value));
    }

    [Fact]
    public void ValidateIndexFile_CalledAlone_SplitsOnTheDelimiter()
    {
        string index = Path.GetTempFileName();
        File.WriteAllLines(index, new[] { "\"1\",\"two words\",\"\\a.tif\"", "\"2\",\"x\",\"\\b.tif\"" });
        // A bare SimpleExport with no delimiter set still splits these quoted rows on commas.
        Assert.True(new SimpleExport().ValidateIndexFile(index));
    }

    [Theory]
    [InlineData(true, "Number=3")]
    [InlineData(false, "Number=three")]
    public void ValidateFileds_ChecksTheSettingsAndVariables(bool valid, string variable)
    {
        var job = new JobFolder();
        var export = job.Export(job.XmlXsl, Path.Combine(job.Out, "export.xml"), variable);
        Assert.Equal(valid, export.ValidateFileds());
    }

    [Theory]
    [InlineData("missing index", "One of the fields has an error, check processing log file for more details")]
    [InlineData("field count", "One of the fields has an error, check processing log file for more details")]
    [InlineData("missing image", "Error loading IMAGES")]
    [InlineData("all skipped", "Image Folders Are Empty. Job Cancelled.")]
    [InlineData("bad stylesheet", "Error transforming Output File")]
    public void RunJob_StopsOnAFaultyJob(string fault, string message)
    {
        var job = new JobFolder();
        string output = Path.Combine(job.Out, "export.xml");
        var export = job.Export(job.XmlXsl, output);
        string missingImage = "\"002\",\"Jones\",\"y\",\"\\sub\\c.tif\"";
        // The cases are a deleted index, a row with 3 fields against 4 names, an image that does
        // not exist, the same missing image as the only row with missing images allowed (leaving
        // nothing to export), and a broken stylesheet.
        switch (fault)
        {
            case "missing index": File.Delete(job.Index); break;
            case "field count": job.WriteIndex(JobFolder.LineA, "\"002\",\"Jones\",\"\\sub\\b.tif\""); break;
            case "missing image": job.WriteIndex(JobFolder.LineA, missingImage); break;
            case "all skipped": job.WriteIndex(missingImage); export.UserMissingSourceImage = true; break;
            case "bad stylesheet": File.WriteAllText(job.XmlXsl, "Not a stylesheet"); export.mRemoveProcessedIndexFiles = true; break;
        }

        export.RunJob();

        Assert.Equal(message, export.ErrorMessage);
        // No output file is written in any fault case, and the index stays unless the fault itself
        // deleted it, even with mRemoveProcessedIndexFiles set.
        Assert.False(File.Exists(output));
        Assert.Equal(fault != "missing index", File.Exists(job.Index));
    }
}
