''' <summary>
''' Each test works in its own folder under the temp folder, and Dispose removes that folder with
''' its contents. A free name comes back unchanged and its folder is created, and once out.pdf
''' exists the counter gives out(1).pdf. MoveFile must replace a longer existing target, so the
''' target keeps the 3-byte moved content and the source is gone. GetLongWin32Path adds \\?\ to a
''' local path, turns \\srv\share into \\?\UNC\srv\share, and leaves an already prefixed path as it
''' is.
''' </summary>
Public Class CFileToolsTests
    Implements IDisposable
    Private m_sFolder As String = Path.Combine(Path.GetTempPath(), "CFileToolsTests_" + Guid.NewGuid().ToString("N"))

    <Fact>
    Public Sub CreateUnicueFileNameKeepsAFreeNameAndCountsATakenOne()
        Dim oFileTools As New CFileTools("VisioHelper")
        Dim sPath As String = Path.Combine(m_sFolder, "out.pdf")
        Assert.Equal(sPath, oFileTools.CreateUnicueFileName(sPath, True))
        Assert.True(Directory.Exists(m_sFolder))
        File.WriteAllText(sPath, "taken")
        Assert.Equal(Path.Combine(m_sFolder, "out(1).pdf"), oFileTools.CreateUnicueFileName(sPath, True))
    End Sub

    <Fact>
    Public Sub MoveFileReplacesAnExistingTarget()
        Dim oFileTools As New CFileTools("VisioHelper")
        Directory.CreateDirectory(m_sFolder)
        Dim sSrc As String = Path.Combine(m_sFolder, "new.pdf")
        Dim sDst As String = Path.Combine(m_sFolder, "old.pdf")
        File.WriteAllText(sSrc, "new")
        File.WriteAllText(sDst, "old old")
        Assert.True(oFileTools.MoveFile(sSrc, sDst))
        Assert.False(File.Exists(sSrc))
        Assert.Equal("new", File.ReadAllText(sDst))
        Assert.Equal(3, oFileTools.GetFileLength(sDst))
    End Sub

    <Fact>
    Public Sub GetLongWin32PathPrefixesLocalAndUncPathsOnce()
        Assert.Equal("\\?\C:\a\b.vsd", LongFilePathIO.GetLongWin32Path("C:\a\b.vsd"))
        Assert.Equal("\\?\UNC\srv\share\f", LongFilePathIO.GetLongWin32Path("\\srv\share\f"))
        Assert.Equal("\\?\C:\a\b.vsd", LongFilePathIO.GetLongWin32Path("\\?\C:\a\b.vsd"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(m_sFolder) Then Directory.Delete(m_sFolder, True)
    End Sub
End Class
