' Each job of XDIconXT on data/archive.zip, from its local path and over http from nginx (test.sh starts it,
' sets XDICONXT_WEB to its base URL and serves past2GiB.zip, the archive past 2 GiB). Extracted entries are
' compared with data/files.
Public Class XDIconXtTests
    Implements IDisposable

    Private ReadOnly data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    ''' <summary>
    ''' Each test instance gets its own new random folder under the temp path; xUnit builds one
    ''' instance per test case, and Dispose removes the folder.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Function Source(web As Boolean, Optional name As String = "archive.zip") As String
        If Not web Then Return Path.Combine(data, name)
        Dim url = Environment.GetEnvironmentVariable("XDICONXT_WEB")
        Assert.False(String.IsNullOrEmpty(url), "XDICONXT_WEB names the web host's base URL")
        ' The base URL is joined by plain concatenation, so it must end with a slash for the name
        ' to form a path under it.
        Return url & name
    End Function

    Private Sub AssertExtracted(result As String, entry As String)
        Assert.Equal("True", result)
        ' Output lands directly in folder under the entry's bare file name, so docs/beta.csv is
        ' compared against folder\beta.csv.
        Assert.Equal(File.ReadAllBytes(Path.Combine(data, "files", entry)), File.ReadAllBytes(Path.Combine(folder, Path.GetFileName(entry))))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ListsEveryEntry(web As Boolean)
        Dim rows = New XDIconXT().getfilelist(Source(web)).Select(Function(e) String.Join(" ", e))
        ' Rows hold a name, a stored path and four numbers; the fourth and sixth fields (83 and 0
        ' for alpha, 2030 and 122 for beta) are the values passed as size and offset to the
        ' extraction calls below.
        Assert.Equal({"alpha.txt alpha.txt 464 83 1198286149 0",
                      "beta.csv docs/beta.csv 2639 2030 821709035 122",
                      "gamma.xml gamma.xml 119 43 -2121541223 2195"}, rows)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub GivesTheSourceSize(web As Boolean)
        Assert.Equal(2530, New XDIconXT().getsrcfilesize(Source(web)))
        ' A file that is not an archive yields 0, unlike an empty source, which yields -1.
        Assert.Equal(0, New XDIconXT().getsrcfilesize(Source(web, "files/alpha.txt")))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ExtractsTheLastListedEntryByName(web As Boolean)
        Dim xt As New XDIconXT()
        ' Field 0 of the last row is the name gamma.xml.
        Dim last = xt.getfilelist(Source(web)).Last()(0)
        AssertExtracted(xt.xtractfile(Source(web), last, folder), "gamma.xml")
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ExtractsAtAnOffset(web As Boolean)
        AssertExtracted(New XDIconXT().xtractfileoffset(Source(web), "alpha.txt", 0, 83, folder), "alpha.txt")
    End Sub

    <Theory, InlineData(False, "archive.zip", 0L), InlineData(True, "archive.zip", 0L), InlineData(True, "past2GiB.zip", 2147483648L)>
    Public Sub ExtractsIn1460ByteChunks(web As Boolean, name As String, shift As Long)
        ' In past2GiB.zip beta.csv sits 2147483648 bytes further in, so its offset of 2147483770
        ' is beyond Int32 and is only tested over http.
        AssertExtracted(New XDIconXT().GetFile1460(Source(web, name), "beta.csv", shift + 122, 2030, folder), "docs/beta.csv")
    End Sub

    <Fact>
    Public Sub AnEmptyFieldIsRefused()
        Dim xt As New XDIconXT()
        ' Each call refuses an empty source, name or folder by returning the string "False" rather
        ' than throwing.
        Assert.Equal("False", xt.xtractfile("", "alpha.txt", folder))
        Assert.Equal("False", xt.xtractfile(Source(False), "", folder))
        Assert.Equal("False", xt.xtractfileoffset(Source(False), "alpha.txt", 0, 83, ""))
        Assert.Equal("False", xt.GetFile1460("", "alpha.txt", 0, 83, folder))
        Assert.Equal(-1, xt.getsrcfilesize(""))
    End Sub

    <Fact>
    Public Sub ANameOutsideTheFolderIsRefused()
        Dim xt As New XDIconXT()
        Dim inner = Directory.CreateDirectory(Path.Combine(folder, "inner")).FullName
        ' From inner, ..\alpha.txt would resolve to folder\alpha.txt; the check below confirms
        ' nothing was written there.
        Assert.Equal("False", xt.xtractfileoffset(Source(False), "..\alpha.txt", 0, 83, inner))
        Assert.Equal("False", xt.GetFile1460(Source(False), "..\alpha.txt", 0, 83, inner))
        Assert.False(File.Exists(Path.Combine(folder, "alpha.txt")))
    End Sub

    <Fact>
    Public Sub AMissingFolderIsRefused()
        ' The target folder is not created on demand.
        Assert.Equal("False", New XDIconXT().xtractfile(Source(False), "alpha.txt", Path.Combine(folder, "missing")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub
End Class
