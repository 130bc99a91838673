Imports CTCSUtils

''' <summary>
''' These tests check account-name translation and which files the filter parser accepts.
''' </summary>
Public Class CTCSUtilsTests
    <Fact>
    Public Sub WellKnownAccountsTranslateToLocalNames()
        Dim sDomain As String = String.Empty, sGroup As String = String.Empty, sName As String = String.Empty, sErr As String = String.Empty
        Assert.True(AcctHelper.GetAdminsGrpName(sDomain, sGroup, sErr), sErr)
        ' The domain and group come back separately and are joined with a backslash for the
        ' comparison.
        Assert.Equal("BUILTIN\Administrators", sDomain & "\" & sGroup)
        Assert.True(AcctHelper.GetBuiltInUserName("network service", sName, sErr), sErr)
        ' ToUpper makes the check ignore the casing of the returned name.
        Assert.Equal("NT AUTHORITY\NETWORK SERVICE", sName.ToUpper)
        ' An unknown account fails, and the error text names it.
        Assert.False(AcctHelper.GetBuiltInUserName("nobody", sName, sErr))
        Assert.Contains("nobody", sErr)
    End Sub

    <Fact>
    Public Sub OnlyOpenXmlAndPdfFilesAreParseable()
        Dim sDoc As String = Path.Combine(TestHome.Home, "old.doc")
        ' The file exists and holds text, yet it must still be refused.
        File.WriteAllText(sDoc, "needle")
        Assert.False(FilterParser.IsParseable(sDoc))
        Assert.False(FilterParser.IsParseable(Path.Combine(TestHome.Home, "missing.docx")))
    End Sub
End Class
