// Stand-in for the Office programs that ExportPDF drives through ActiveXObject ("Word.Application",
// "Excel.Application", "PowerPoint.Application"), which do not exist here. Each opens the document
// and exports it as a PDF whose pages hold the document's text: the paragraphs, cells or slide
// texts of an Office Open XML file (a binary .doc/.xls/.ppt gives a page naming the file only).
// Layout, fonts and pictures are not rendered.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace OfficeAutomation
{
    /// <summary>A PowerPoint presentation, and what Word documents and Excel workbooks share.</summary>
    public class OfficeDocument
    {
        private readonly string path;
        public OfficeDocument(string path) { this.path = path; }

        /// <summary>PowerPoint's form.</summary>
        public void SaveAs(object fileName, object fileFormat, object embedFonts)
        {
            WritePdf(Convert.ToString(fileName));
        }

        public void Close(object saveChanges) { }

        protected void WritePdf(string outputFile)
        {
            List<string> lines = new List<string> { Path.GetFileName(path) };
            try
            {
                using (ZipArchive zip = ZipFile.OpenRead(path))
                {
                    ZipArchiveEntry strings = zip.GetEntry("xl/sharedStrings.xml");
                    List<string> shared = strings == null ? new List<string>() : Load(strings).Descendants().Where(e => e.Name.LocalName == "si").Select(Text).ToList();
                    foreach (ZipArchiveEntry entry in zip.Entries.Where(e => e.FullName.EndsWith(".xml") && !e.FullName.StartsWith("docProps") && !e.FullName.Contains("_rels") && e != strings))
                    {
                        bool sheet = entry.FullName.StartsWith("xl/worksheets/");
                        // w:p (Word) and a:p (slides) hold a line each, as does each cell (c) of a sheet.
                        foreach (XElement para in Load(entry).Descendants().Where(e => e.Name.LocalName == (sheet ? "c" : "p")))
                        {
                            string text = sheet ? CellText(para, shared) : Text(para);
                            if (text.Trim().Length > 0) lines.Add(text);
                        }
                    }
                }
            }
            catch (InvalidDataException) { }
            PdfDocumentBuilder builder = new PdfDocumentBuilder();
            PdfDocumentBuilder.AddedFont font = builder.AddStandard14Font(Standard14Font.Helvetica);
            foreach (string[] pageLines in lines.Select((l, i) => new { l, i }).GroupBy(x => x.i / 50, x => x.l).Select(g => g.ToArray()))
            {
                PdfPageBuilder page = builder.AddPage(PageSize.A4);
                for (int i = 0; i < pageLines.Length; i++)
                {
                    string line = new string(pageLines[i].Where(c => c >= ' ' && c < 127).ToArray());
                    page.AddText(line.Length > 95 ? line.Substring(0, 95) : line, 10, new PdfPoint(40, 800 - 15 * i), font);
                }
            }
            File.WriteAllBytes(outputFile, builder.Build());
        }

        private static XDocument Load(ZipArchiveEntry entry)
        {
            using (Stream stream = entry.Open()) return XDocument.Load(stream);
        }

        private static string Text(XElement element)
        {
            return string.Concat(element.Descendants().Where(e => e.Name.LocalName == "t").Select(e => e.Value));
        }

        /// <summary>A cell as the sheet shows it: its shared string, its inline string, or its value.</summary>
        private static string CellText(XElement cell, List<string> shared)
        {
            string type = (string)cell.Attribute("t");
            string value = cell.Elements().Where(e => e.Name.LocalName == "v").Select(e => e.Value).FirstOrDefault() ?? "";
            if (type == "s") return shared[int.Parse(value)];
            if (type == "inlineStr") return Text(cell);
            if (type == "b") return value == "1" ? "TRUE" : "FALSE";
            return value;
        }
    }

    public class WordDocument : OfficeDocument
    {
        public WordDocument(string path) : base(path) { }

        /// <summary>Word's form: the output file comes first.</summary>
        public void ExportAsFixedFormat(object outputFile, object format, object openAfterExport, object optimizeFor, object range)
        {
            WritePdf(Convert.ToString(outputFile));
        }
    }

    public class Workbook : OfficeDocument
    {
        public Workbook(string path) : base(path) { }

        /// <summary>Excel's form: the output file comes second; all but the type are optional (callers pass Type.Missing).</summary>
        public void ExportAsFixedFormat(object type, object fileName = null, object quality = null, object includeDocProperties = null, object ignorePrintAreas = null,
                                        object from = null, object to = null, object openAfterPublish = null, object fixedFormatExtClassPtr = null)
        {
            WritePdf(Convert.ToString(fileName));
        }
    }

    public class DocumentCollection
    {
        private readonly Func<string, OfficeDocument> open;
        public DocumentCollection(Func<string, OfficeDocument> open) { this.open = open; }
        public OfficeDocument Open(object fileName) { return open(Convert.ToString(fileName)); }
        public OfficeDocument Open(object fileName, object readOnly, object untitled, object withWindow) { return Open(fileName); }
    }

    public class OfficeApplication
    {
        private readonly DocumentCollection documents = new DocumentCollection(path => new WordDocument(path));
        private readonly DocumentCollection workbooks = new DocumentCollection(path => new Workbook(path));
        private readonly DocumentCollection presentations = new DocumentCollection(path => new OfficeDocument(path));
        public DocumentCollection Documents { get { return documents; } }
        public DocumentCollection Workbooks { get { return workbooks; } }
        public DocumentCollection Presentations { get { return presentations; } }
        public void Quit() { }
    }

    [ProgId("Word.Application")]
    public class WordApplication : OfficeApplication { }

    [ProgId("Excel.Application")]
    public class ExcelApplication : OfficeApplication { }

    [ProgId("PowerPoint.Application")]
    public class PowerPointApplication : OfficeApplication { }
}
