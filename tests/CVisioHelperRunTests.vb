' Starts the built VisioHelper.exe under mono, with the stand-ins beside it, as a user would.
Public Class CVisioHelperRunTests
    Implements IDisposable
    ''' <summary>
    ''' The folder is created at once so that drawings and logs can be written into it, and each
    ''' test instance gets a fresh one, which Dispose deletes.
    ''' </summary>
    Private m_sFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "VisioHelperRun_" + Guid.NewGuid().ToString("N"))).FullName
    Private m_sOutput As String

    ' A drawing with nPages page parts.
    Private Function MakeDrawing(ByVal nPages As Int32) As String
        Dim sPath As String = Path.Combine(m_sFolder, "drawing.vsdx")
        Using oPackage As Compression.ZipArchive = Compression.ZipFile.Open(sPath, Compression.ZipArchiveMode.Create)
            oPackage.CreateEntry("visio/document.xml")
            For nPage As Int32 = 1 To nPages
                oPackage.CreateEntry("visio/pages/page" + nPage.ToString() + ".xml")
            Next
        End Using
        Return sPath
    End Function

    Private Function RunHelper(ByVal sArgs As String) As Int32
        Dim sHelper As String = Path.Combine(Path.GetDirectoryName(GetType(CVisioHelperRunTests).Assembly.Location), "VisioHelper.exe")
        Dim oStart As New ProcessStartInfo("mono", """" + sHelper + """ " + sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oStart)
            ' Output is read to the end before WaitForExit, so a full pipe buffer cannot stall the
            ' child process.
            m_sOutput = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            Return oProcess.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub GetInfoCountsTheRangePagesTimesCopies()
        Dim sLog As String = Path.Combine(m_sFolder, "helper.log")
        ' On 4 pages, the range 2-9 clips to 2-4, which is 3 pages; 3 pages times 2 copies gives
        ' PageCount=6.
        Assert.Equal(0, RunHelper("-verb getinfo -src """ + MakeDrawing(4) + """ -prange 2-9 -copies 2 -log """ + sLog + """"))
        Assert.Contains("<!--data-->" + vbCrLf + "PageCount=6" + vbCrLf + "<!--/data-->", File.ReadAllText(sLog))
        Assert.DoesNotContain("PRINTER", m_sOutput)
        ' The helper folder is read from the Clean() log line, and it must be named and no longer
        ' exist once the run ends.
        Dim sHelperFolder As String = Text.RegularExpressions.Regex.Match(m_sOutput, "Clean\(\) begins: '([^']+)'").Groups(1).Value
        Assert.True(sHelperFolder <> "" And Not Directory.Exists(sHelperFolder), sHelperFolder)
    End Sub

    <Fact>
    Public Sub PrintSendsEachRangeToThePrinter()
        ' On 3 pages, 1 and 3-7 clip to 1-1 and 3-3, and two pages times 2 copies gives
        ' PageCount=4.
        Assert.Equal(0, RunHelper("-verb print -src """ + MakeDrawing(3) + """ -prn P1 -prange 1,3-7 -copies 2 -collate 0 -bw 1"))
        Assert.Contains("PRINTER printer='P1' pages=1-1 copies=2 collate=False bw=True", m_sOutput)
        Assert.Contains("PRINTER printer='P1' pages=3-3 copies=2 collate=False bw=True", m_sOutput)
        Assert.Contains("PageCount=4", m_sOutput)
    End Sub

    <Fact>
    Public Sub ConvertKeepsAnExistingFileItDoesNotReplace()
        Dim sOut As String = Path.Combine(m_sFolder, "out.pdf")
        Dim sDrawing As String = MakeDrawing(5)
        File.WriteAllText(sOut, "kept")
        ' pdf/a exports as PDF with PDF/A compliance, and without -overwrite the existing out.pdf
        ' stays while the export goes to out(1).pdf.
        Assert.Equal(0, RunHelper("-verb convert -src """ + sDrawing + """ -outfmt pdf/a -outfile """ + sOut + """"))
        Assert.Equal("kept", File.ReadAllText(sOut))
        Dim sExport As String = File.ReadAllText(Path.Combine(m_sFolder, "out(1).pdf"))
        Assert.Contains("format=PDF" + vbLf + "pdfa=True" + vbLf + "pages=1-5", sExport)
        Assert.Contains("PageCount=5", m_sOutput)
        ' With -overwrite 1, a range outside the drawing exports nothing and replaces nothing.
        Assert.Equal(1, RunHelper("-verb convert -src """ + sDrawing + """ -outfmt pdf -outfile """ + sOut + """ -overwrite 1 -prange 9"))
        Assert.Equal("kept", File.ReadAllText(sOut))
    End Sub

    <Fact>
    Public Sub UnknownVerbOrMissingSourceFails()
        ' An unknown verb fails the run with exit code 1, and so does a missing source, which
        ' fails before any page count is logged.
        Assert.Equal(1, RunHelper("-verb draw -src """ + MakeDrawing(1) + """"))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", m_sOutput)
        Assert.Equal(1, RunHelper("-verb getinfo -src """ + Path.Combine(m_sFolder, "missing.vsdx") + """"))
        Assert.Contains("CloseHelperApp( 'FAIL!' )", m_sOutput)
        Assert.DoesNotContain("PageCount", m_sOutput)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(m_sFolder) Then Directory.Delete(m_sFolder, True)
    End Sub
End Class
