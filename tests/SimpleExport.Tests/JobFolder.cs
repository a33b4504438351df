/*
 * Builds the on-disk fixture that the SimpleExport tests run against: a unique temp root, an
 * images tree, an index file written from the constants, and two stylesheets that read the
 * myDataSet shape of the job's DataSet. A test creates one JobFolder, may rewrite the index with
 * WriteIndex, and then calls Export to get a configured SimpleExport whose RunJob reads these
 * files and writes under Out.
 */
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Simple.Export;

// One export job in a fresh folder: two images (one with full text) under images/sub, a quoted index file
// whose last column is the image path, and stylesheets that turn the job's DataSet into XML or CSV.
class JobFolder
{
    /// <summary>
    /// Going by the stylesheets and the expected CSV lines, the SKIP column does not reach the
    /// DataSet, so Col_3 holds the image path.
    /// </summary>
    public const string Names = "DocNo|Name|SKIP|IMAGEPATH";
    public const string Types = "Text|Text|Text|IMAGEPATH";
    /// <summary>
    /// Image paths start with a backslash and are relative to Images; the ampersand checks that the
    /// name reaches the XML and CSV output as plain text.
    /// </summary>
    public const string LineA = "\"001\",\"Smith & Co\",\"x\",\"\\sub\\a.tif\"";
    public const string LineB = "\"002\",\"Jones\",\"y\",\"\\sub\\b.tif\"";

    public readonly string Root, Images, Out, Index, XmlXsl, CsvXsl;

    public JobFolder()
    {
        // The N format gives 32 hex digits with no hyphens, so each instance gets its own folder
        // and tests do not share files.
        Root = Path.Combine(Path.GetTempPath(), "se-" + Guid.NewGuid().ToString("N"));
        Images = Path.Combine(Root, "images");
        Out = Path.Combine(Root, "out");
        Index = Path.Combine(Root, "index.txt");
        // Creating images/sub also creates Root and Images; Out is not created here.
        Directory.CreateDirectory(Path.Combine(Images, "sub"));
        SaveImage(Path.Combine(Images, "sub", "a.tif"), Color.Black);
        SaveImage(Path.Combine(Images, "sub", "b.tif"), Color.White);
        // The copy and move test expects this file to be exported as a.PVFULLTEXT beside a.tif.
        File.WriteAllText(Path.Combine(Images, "sub", "a.txt"), "full text a");
        WriteIndex(LineA, LineB);

        XmlXsl = Path.Combine(Root, "export.xsl");
        // The AppendTo branch brings the Document elements of the earlier output back in before
        // adding this run's rows, and Group reads the Number variable so a group rollover shows in
        // the output.
        File.WriteAllText(XmlXsl,
@"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:output method='xml' indent='yes'/>
  <xsl:template match='/myDataSet'>
    <Documents>
      <xsl:if test=""Settings/AppendTo != ''"">
        <xsl:copy-of select=""document(concat(Settings/OutputFolder, '/', Settings/AppendTo))/Documents/Document""/>
      </xsl:if>
      <xsl:for-each select='Index'>
        <Document>
          <DocNo><xsl:value-of select='Col_1'/></DocNo>
          <Name><xsl:value-of select='Col_2'/></Name>
          <Image><xsl:value-of select='Col_3'/></Image>
          <Group><xsl:value-of select='/myDataSet/Variables/Number'/></Group>
        </Document>
      </xsl:for-each>
    </Documents>
  </xsl:template>
</xsl:stylesheet>");

        CsvXsl = Path.Combine(Root, "export-csv.xsl");
        File.WriteAllText(CsvXsl,
@"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:output method='text'/>
  <xsl:template match='/myDataSet'>
    <xsl:for-each select='Index'>
      <xsl:value-of select=""concat(Col_1, ',', Col_2, ',', Col_3)""/><xsl:text>&#10;</xsl:text>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>");
    }

    public void WriteIndex(params string[] lines) => File.WriteAllLines(Index, lines);

    /// <summary>
    /// When no variables are given, the job gets Number=1, which the XML stylesheet's Group element
    /// reads.
    /// </summary>
    public SimpleExport Export(string xsl, string outputFile, params string[] variables)
    {
        return new SimpleExport
        {
            IndexFile = Index,
            ImageFolder = Images,
            XsltFile = xsl,
            OutputFile = outputFile,
            FieldNames = Names,
            FieldTypes = Types,
            TableVariables = Variables(variables.Length > 0 ? variables : new[] { "Number=1" }),
        };
    }

    public static DataTable Variables(params string[] pairs)
    {
        var table = new DataTable();
        table.Columns.Add("Name");
        table.Columns.Add("Value");
        foreach (string pair in pairs)
        {
            // A pair such as "a=b=c" keeps only a and b, and a pair without '=' makes p[1] throw.
            string[] p = pair.Split('=');
            table.Rows.Add(p[0], p[1]);
        }
        return table;
    }

    public static void SaveImage(string path, Color color)
    {
        using (var bmp = new Bitmap(8, 8))
        {
            // The Graphics object is disposed before Save, so the fill is finished before the
            // bitmap is written as TIFF.
            using (var g = Graphics.FromImage(bmp)) g.Clear(color);
            bmp.Save(path, ImageFormat.Tiff);
        }
    }
}
