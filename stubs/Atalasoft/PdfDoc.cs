// Stand-in for the Atalasoft imaging SDK's PDF document library (namespace Atalasoft.PdfDoc), written from
// FileClient's calls. Pages, saving and combining go through PDFsharp (pages are imported, not re-encoded).
using System.Collections;
using System.Collections.Generic;
using System.IO;
using PdfSharp.Pdf.IO;
using PS = PdfSharp.Pdf;

namespace Atalasoft.PdfDoc
{
    public class PdfPage
    {
        internal PdfPage(PS.PdfPage page) { Page = page; }
        internal PS.PdfPage Page { get; }
    }

    public class PdfPageCollection : IEnumerable<PdfPage>
    {
        readonly PS.PdfDocument doc;
        internal PdfPageCollection(PS.PdfDocument doc) { this.doc = doc; }

        public int Count { get { return doc.PageCount; } }
        public PdfPage this[int index] { get { return new PdfPage(doc.Pages[index]); } }
        public void Add(PdfPage page) { doc.AddPage(page.Page); }

        public IEnumerator<PdfPage> GetEnumerator()
        {
            for (int i = 0; i < doc.PageCount; i++)
                yield return this[i];
        }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class PdfDocument
    {
        readonly PS.PdfDocument doc;

        public PdfDocument() : this(new PS.PdfDocument()) { }
        public PdfDocument(string fileName) : this(PdfReader.Open(fileName, PdfDocumentOpenMode.Import)) { }
        public PdfDocument(Stream stream) : this(PdfReader.Open(stream, PdfDocumentOpenMode.Import)) { }

        PdfDocument(PS.PdfDocument doc) { this.doc = doc; Pages = new PdfPageCollection(doc); }

        public PdfPageCollection Pages { get; }

        public void Save(string fileName) { doc.Save(fileName); }
        public void Save(Stream stream) { doc.Save(stream, false); }
        public void Close() { doc.Close(); }

        public static void Combine(string outputFile, string[] inputFiles)
        {
            var result = new PdfDocument();
            foreach (string f in inputFiles)
                foreach (PdfPage p in new PdfDocument(f).Pages)
                    result.Pages.Add(p);
            result.Save(outputFile);
        }
    }
}
