using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using UglyToad.PdfPig;

namespace CTCSUtils
{
    /// <summary>
    /// Text search inside the Office and PDF files that LanviTra.FileContentsSearcher hands over:
    /// Office Open XML documents (.docx, .xlsx, .xlsm, .pptx) are read as the zip of XML parts they
    /// are, PDF pages through PdfPig. The older binary Office formats are not parseable.
    /// </summary>
    public static class FilterParser
    {
        private static readonly string[] OfficeXmlExts = { ".docx", ".xlsx", ".xlsm", ".pptx" };

        public static bool IsParseable(string sPath)
        {
            if (string.IsNullOrEmpty(sPath) || !File.Exists(sPath)) return false;
            string sExt = Path.GetExtension(sPath).ToLowerInvariant();
            return sExt == ".pdf" || OfficeXmlExts.Contains(sExt);
        }

        /// <summary>
        /// True when the document's text holds sTerm, ignoring case.
        /// </summary>
        public static bool SearchForString(string sPath, string sTerm)
        {
            if (string.IsNullOrEmpty(sTerm) || sTerm.Trim().Length == 0) return false;
            return GetText(sPath).IndexOf(sTerm, StringComparison.OrdinalIgnoreCase) > -1;
        }

        private static string GetText(string sPath)
        {
            StringBuilder oText = new StringBuilder();
            if (Path.GetExtension(sPath).ToLowerInvariant() == ".pdf")
            {
                using (PdfDocument oDoc = PdfDocument.Open(sPath))
                {
                    foreach (var oPage in oDoc.GetPages()) oText.AppendLine(oPage.Text);
                }
                return oText.ToString();
            }
            // Word splits a paragraph into runs, so the text nodes of a part are joined as they stand.
            using (ZipArchive oZip = ZipFile.OpenRead(sPath))
            {
                foreach (ZipArchiveEntry oEntry in oZip.Entries.Where(e => e.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase)))
                {
                    using (Stream oStream = oEntry.Open())
                    {
                        foreach (XText oNode in XDocument.Load(oStream).DescendantNodes().OfType<XText>()) oText.Append(oNode.Value);
                    }
                    oText.AppendLine();
                }
            }
            return oText.ToString();
        }
    }
}
