Imports System.IO.Compression
Imports LanviTra
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Public Class FileContentsSearcherTests
    ''' <summary>
    ''' A fresh Guid gives every test instance its own tree.
    ''' </summary>
    Private ReadOnly msDir As String = Path.Combine(TestHome.Home, "search-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(msDir, "sub"))
        ' "Needle" is capitalised here and found by "NEEDLE", so the contents search is expected
        ' to ignore case.
        File.WriteAllText(Path.Combine(msDir, "match.txt"), "first line" & vbLf & "the Needle is here")
        File.WriteAllText(Path.Combine(msDir, "sub", "other.txt"), "nothing to see")
        ' Contains the term, but the test expects it to be absent from the results.
        File.WriteAllText(Path.Combine(msDir, "sub", "image.png"), "needle in a binary extension")
        Using oZip = ZipFile.Open(Path.Combine(msDir, "sub", "report.docx"), ZipArchiveMode.Create)
            Using oWriter As New StreamWriter(oZip.CreateEntry("word/document.xml").Open())
                ' The word is split across two runs ("a nee" and "dle"), and the file is expected
                ' to match, so the text of the runs must be joined.
                oWriter.Write("<w:document xmlns:w=""urn:w""><w:body><w:p><w:r><w:t>a nee</w:t></w:r><w:r><w:t>dle split over runs</w:t></w:r></w:p></w:body></w:document>")
            End Using
        End Using
        Dim oBuilder As New PdfDocumentBuilder()
        Dim oFont = oBuilder.AddStandard14Font(Standard14Font.Helvetica)
        oBuilder.AddPage(PageSize.A4).AddText("A needle in a PDF", 12, New PdfPoint(25, 700), oFont)
        File.WriteAllBytes(Path.Combine(msDir, "sub", "paper.pdf"), oBuilder.Build())
        ' A PDF with no pages must neither match nor make the search fail.
        File.WriteAllBytes(Path.Combine(msDir, "sub", "blank.pdf"), New PdfDocumentBuilder().Build())
    End Sub

    Private Shared Function Search(sDir As String, sTerm As String, bContents As Boolean) As List(Of String)
        Dim oSearcher As FileContentsSearcher = FileContentsSearcher.Instance
        ' The searcher is a shared singleton, so its state is cleared before StartDir and
        ' SearchTerm are set for this search.
        oSearcher.ClearAll()
        oSearcher.StartDir = sDir
        oSearcher.SearchTerm = sTerm
        Dim oFiles As List(Of String) = Nothing, sErr As String = String.Empty
        If bContents Then
            Assert.True(oSearcher.SearchFileContents(oFiles, sErr), sErr)
        Else
            Assert.True(oSearcher.SearchFileNames(oFiles, sErr), sErr)
        End If
        ' Results are reduced to file names and sorted, so the order of the search does not
        ' matter.
        Return oFiles.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
    End Function

    <Fact>
    Public Sub SearchFileNamesMatchesTheWildcardInEveryFolder()
        ' The wildcard matches in both the root and the sub folder, but only .txt files.
        Assert.Equal({"other.txt", "match.txt"}.OrderBy(Function(f) f), Search(msDir, "*.txt", False))
    End Sub

    <Fact>
    Public Sub SearchFileContentsFindsTextOfficeAndPdfFiles()
        ' Only these three files are expected to match; the list is already in sorted order.
        Assert.Equal({"match.txt", "paper.pdf", "report.docx"}, Search(msDir, "NEEDLE", True))
    End Sub
End Class
