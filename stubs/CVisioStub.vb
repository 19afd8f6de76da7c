' Stand-in for Visio's automation server ("Visio.InvisibleApp"), which cannot run here. It holds
' only the members that CVisioProcessor calls, late-bound. A drawing is a .vsdx file, an OPC zip
' package whose pages are its parts visio/pages/pageN.xml. The printer writes one line a call to
' standard output; an export writes a plain file that records what was exported.
<ProgId("Visio.InvisibleApp")>
Public Class CApplication
    Public Property Version As String = "16,0"
    Public Property EventsEnabled As Int32 = -1
    Public Property ScreenUpdating As Int32 = -1
    Public Property Visible As Boolean = True
    Public Property Documents As New CDocuments

    Public Sub Quit()
    End Sub
End Class

Public Class CDocuments
    ' A file that is not a drawing throws, as Visio refuses it.
    Public Function OpenEx(ByVal sPath As String, ByVal nFlags As Int32) As CDocument
        Return New CDocument(sPath)
    End Function
End Class

Public Class CPages
    Public Property Count As Int32
End Class

Public Class CDocument
    Private m_sPath As String
    Public Property Pages As New CPages
    Public Property Saved As Boolean = True
    Public Property Printer As String = ""
    Public Property PrintCenteredH As Boolean
    Public Property PrintCenteredV As Boolean
    Public Property PrintFitOnPages As Boolean

    Public Sub New(ByVal sPath As String)
        Using oPackage As ZipArchive = ZipFile.OpenRead(sPath)
            If IsNothing(oPackage.GetEntry("visio/document.xml")) Then
                Throw New InvalidDataException("'" + sPath + "' is not a drawing.")
            End If
            For Each oPart As ZipArchiveEntry In oPackage.Entries
                If Text.RegularExpressions.Regex.IsMatch(oPart.FullName, "^visio/pages/page[0-9]+\.xml$") Then Pages.Count += 1
            Next
        End Using
        m_sPath = sPath
    End Sub

    Public Sub SaveAs(ByVal sPath As String)
        File.Copy(m_sPath, sPath, True)
        m_sPath = sPath
    End Sub

    Public Sub Close()
    End Sub

    ' nPrintRange 0 is all pages, 1 nFromPage..nToPage.
    Private Function GetPagesText(ByVal nPrintRange As Int32, ByVal nFromPage As Int32, ByVal nToPage As Int32) As String
        Select Case nPrintRange
            Case 0 : Return "1-" + Pages.Count.ToString()
            Case 1 : Return nFromPage.ToString() + "-" + nToPage.ToString()
        End Select
        Throw New ArgumentException("Unknown print range " + nPrintRange.ToString())
    End Function

    Public Sub PrintOut(ByVal nPrintRange As Int32, Optional ByVal nFromPage As Int32 = 0, Optional ByVal nToPage As Int32 = 0,
                        Optional ByVal bFitOnPage As Boolean = False, Optional ByVal sPrinterName As String = "",
                        Optional ByVal oNotPassed1 As Object = Nothing, Optional ByVal oNotPassed2 As Object = Nothing,
                        Optional ByVal nCopies As Int32 = 1, Optional ByVal bCollate As Boolean = True, Optional ByVal bBWMode As Boolean = False)
        Console.WriteLine("PRINTER printer='" + sPrinterName + "' pages=" + GetPagesText(nPrintRange, nFromPage, nToPage) +
                          " copies=" + nCopies.ToString() + " collate=" + bCollate.ToString() + " bw=" + bBWMode.ToString())
    End Sub

    ' nOutputFormatCode 1 is PDF, 2 XPS; any other code throws.
    Public Sub ExportAsFixedFormat(ByVal nOutputFormatCode As Int32, ByVal sOutputFile As String, ByVal nIntent As Int32, ByVal nPrintRange As Int32,
                                   Optional ByVal nFromPage As Int32 = 0, Optional ByVal nToPage As Int32 = 0, Optional ByVal bBWMode As Boolean = False,
                                   Optional ByVal bIncludeDocumentProperties As Boolean = True, Optional ByVal bIncludeStructureForAccessibility As Boolean = True,
                                   Optional ByVal bIncludeHiddenPage As Boolean = True, Optional ByVal bCompliancePDFA As Boolean = False)
        Dim sFormat As String = Nothing
        Select Case nOutputFormatCode
            Case 1 : sFormat = "PDF"
            Case 2 : sFormat = "XPS"
            Case Else : Throw New ArgumentException("Unknown fixed format " + nOutputFormatCode.ToString())
        End Select
        File.WriteAllText(sOutputFile, "format=" + sFormat + vbLf + "pdfa=" + bCompliancePDFA.ToString() + vbLf +
                          "pages=" + GetPagesText(nPrintRange, nFromPage, nToPage) + vbLf + "drawing=" + m_sPath + vbLf)
    End Sub
End Class
