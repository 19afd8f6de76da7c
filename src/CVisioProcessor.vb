' Drives a hidden Visio application through late-bound COM to print a Visio document, count its
' pages, or export it to a fixed format, with settings taken from the command line.
' VisioHelperLoadCMD must run first, because it fills the public fields that ProcessVisioFile and
' the three action methods read. ProcessVisioFile obtains the application and hides it, writes the
' FileBlock registry values, opens the source read-only, re-saves it as a temporary copy in the
' helper folder, then dispatches on m_sHelperAction. The actions add pages to the inherited
' m_ProcessedPagesCounter, and each reports success only when that counter is above zero.
Imports System.Runtime.InteropServices

Friend Class CVisioProcessor
    Inherits CCommon
    Const m_sHelperID As String = "VisioHelper"
    Public m_sVisioFile As String = Nothing
    Public m_sPrinterName As String = Nothing
    Public m_nCopiesToPrint As Int32 = 0
    Public m_bCollatePrintedCopies As Boolean
    ''' <summary>
    ''' Filled from -prange. The print and export code treats a range with m_nFirst 0 and m_nLast -1
    ''' as the whole document.
    ''' </summary>
    Public m_PagesRange As New CRangesCollection
    Public m_bCenterOnPage = True
    Public m_bFitOnPage = True
    Public m_bBWMode = False

    ''' <summary>
    ''' These are distinct bits, so adding them as OpenEx does gives the same result as Or-ing them:
    ''' 2 + 8 + 128 + 64 = 202 (&amp;HCA).
    ''' </summary>
    Private Const visOpenRO As Int32 = &H2
    Private Const visOpenDontList As Int32 = &H8
    Private Const visOpenMacrosDisabled As Int32 = &H80
    Private Const visOpenHidden As Int32 = &H40

    ''' <summary>
    ''' Range codes for PrintOut and ExportAsFixedFormat. Only visPrintAll and visPrintFromTo are
    ''' used in this class.
    ''' </summary>
    Private Const visPrintAll As Int32 = &H0
    Private Const visPrintFromTo As Int32 = &H1
    Private Const visPrintCurrentPage As Int32 = &H2
    Private Const visPrintSelection As Int32 = &H3
    Private Const visPrintCurrentView As Int32 = &H4

    Public m_sOutputFMT As String = Nothing
    Public m_sOutputFilePath As String = Nothing
    Public m_bOwervriteExistingFile As Boolean

    Public Sub New()
        MyBase.New(m_sHelperID)
    End Sub
    '--------------------------------------------------------------------------------
    Private Declare Auto Function ShowWindow Lib "user32" (ByVal hwnd As Int32, ByVal nCmdShow As Int32) As Boolean
    '--------------------------------------------------------------------------------
    Public Function VisioHelperLoadCMD() As Boolean
        ' Reads every setting from the process arguments into the public fields. Missing options
        ' fall back to the defaults given here: one collated copy, all pages, centred and fitted,
        ' colour, no overwrite. The function returns True whatever it finds.
        SpannedMsgToLog("VisioHelperLoadCMD() begins")
        Dim oCmdLineParser As New CCmdLineParser(Environment.GetCommandLineArgs())
        SetLogFilePath(oCmdLineParser.GetFeatureValue("-log", "no"))

        SpannedMsgToLog("VisioHelperLoadCMD() command line:<br>" + vbCrLf + oCmdLineParser.GetCommandLine())
        SpannedMsgToLog("VisioHelperLoadCMD() parsed features list:<br>" + vbCrLf + oCmdLineParser.GetFeaturesList())

        m_sHelperAction = oCmdLineParser.GetFeatureValue("-verb", "")
        m_sVisioFile = oCmdLineParser.GetFeatureValue("-src", "")

        m_sPrinterName = oCmdLineParser.GetFeatureValue("-prn", "")
        m_nCopiesToPrint = oCmdLineParser.GetIntegerFeatureValue("-copies", 1)
        m_bCollatePrintedCopies = oCmdLineParser.GetBooleanFeatureValue("-collate", True)
        ' The whole -prange text goes to the range collection as one string, defaulting to "all",
        ' and CRangesCollection does the parsing.
        m_PagesRange.Add(oCmdLineParser.GetFeatureValue("-prange", "all"))

        m_bCenterOnPage = oCmdLineParser.GetBooleanFeatureValue("-center", True)
        m_bFitOnPage = oCmdLineParser.GetBooleanFeatureValue("-fitonpage", True)
        m_bBWMode = oCmdLineParser.GetBooleanFeatureValue("-bw", False)

        m_sOutputFMT = oCmdLineParser.GetFeatureValue("-outfmt", "")
        m_sOutputFilePath = oCmdLineParser.GetFeatureValue("-outfile", "")
        m_bOwervriteExistingFile = oCmdLineParser.GetBooleanFeatureValue("-overwrite", False)

        SpannedMsgToLog("VisioHelperLoadCMD() succeed.")
        Return True
    End Function
    '--------------------------------------------------------------------------------
    Public Function VisioQuit(ByVal x As Object) As Boolean
        ' Calls Quit late-bound on the application object. ProcessVisioFile hands this method to
        ' GetCOMServerObject together with the instance it requests.
        x.Quit()
        SpannedMsgToLog("VisioQuit() function succeed.")
        Return True
    End Function
    '--------------------------------------------------------------------------------
    Public Function UnblockVisioFilesProcessing(ByVal sAppVer As String) As Boolean
        SpannedMsgToLog("UnblockVisioFilesProcessing('" + sAppVer + "') begins")

        ' The comma in the version becomes a dot, so a Version of "16,0" opens
        ' Software\Microsoft\Office\16.0\Visio\Security under the current user with write access.
        ' If that key is absent the method returns False without creating it.
        Dim hkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" + sAppVer.Replace(","c, "."c) + "\Visio\Security", True)
        If IsNothing(hkey) Then
            SpannedMsgToLog("UnblockVisioFilesProcessing() failed")
            Return False
        End If

        ' CreateSubKey opens FileBlock or creates it when missing, so only the Security key has to
        ' exist beforehand.
        Dim hkeyFileBlock As Microsoft.Win32.RegistryKey = hkey.CreateSubKey("FileBlock", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        If IsNothing(hkeyFileBlock) Then
            hkey.Close()
            SpannedMsgToLog("UnblockVisioFilesProcessing() failed")
            Return False
        End If

        ' Each of the three file-type values is written as 0, and both keys are closed before
        ' returning True.
        hkeyFileBlock.SetValue("Visio2003Files", 0)
        hkeyFileBlock.SetValue("Visio2000Files", 0)
        hkeyFileBlock.SetValue("Visio50AndEarlierFiles", 0)
        hkeyFileBlock.Close()
        hkey.Close()

        SpannedMsgToLog("UnblockVisioFilesProcessing() succeed")
        Return True
    End Function
    '--------------------------------------------------------------------------------
    'Возвращает год выпуска Visio (2000 - 2016), номер версии для версий до 5 включительно или -1 (ошибка)
    Public Function GetVisioVersion(ByVal VisioApp As Object) As Int32
        ' Example: a Version of "14,0" gives nPos 2, sVersion "14" and the result 2010. A string
        ' with neither separator gives nPos -1, so Substring throws and the caller catches it.
        Dim nPos As Object = VisioApp.Version.IndexOfAny({","c, "."c}) 'Поиск запятой перед первым символом, уточняющим версию приложения
        Dim sVersion As Object = VisioApp.Version.Substring(0, nPos)

        Dim nMajorVersionNumber As Int32 = Convert.ToInt32(sVersion)
        ' Majors 7 to 9, 13 and anything above 16 fall through to -1. ProcessVisioFile treats -1
        ' like a failed detection (0), as an old version.
        Select Case nMajorVersionNumber
            Case Is <= 5 : Return nMajorVersionNumber '5 : Visio 4, 4 : Visio 3
            Case 6 : Return 2000 'Visio 2000

            Case 10 : Return 2002 'Visio 2002

            Case 11 : Return 2003 'Visio 2003

            Case 12 : Return 2007 'Visio 2007

            Case 14 : Return 2010 'Visio 2010

            Case 15 : Return 2013 'Visio 2013

            Case 16 : Return 2016 'Visio 2016
        End Select
        Return -1
    End Function
    '--------------------------------------------------------------------------------
    Public Function ProcessVisioFile() As Boolean
        Dim Visio As Object = Nothing
        Dim VisioDocs As Object = Nothing
        Dim VisioDoc As Object = Nothing
        Dim bSuccess As Boolean = False

        Dim nEvents As Int32 = 0
        Dim nScreenUpdating As Int32 = 0
        Dim nVersion As Int32 = 0

        SpannedMsgToLog("ProcessVisioFile(): Attempt to process document file '" + m_sVisioFile + "'.")
        Dim sVisioFile As String = GetProcessableDocumentFile(m_sVisioFile)

        Try
            ' A failed creation is the only early return. After this point errors are logged and
            ' the flow continues toward Cleanup, where ReleaseCOMServerObject runs.
            Visio = GetCOMServerObject("Visio.InvisibleApp", AddressOf VisioQuit)
        Catch ex As Exception
            ErrorMsgToLog("ProcessVisioFile(): 'Visio.InvisibleApp' instance creation failed! Exception message: '" + ex.Message + "'.")
            Return False
        End Try

        Try
            ' If detection throws, nVersion stays 0, which selects the old-version branches below
            ' and the .vsd extension.
            nVersion = GetVisioVersion(Visio)
            SpannedMsgToLog("ProcessVisioFile(): Visio version = " + nVersion.ToString())
        Catch ex As Exception
            ErrorMsgToLog("ProcessVisioFile() failed in the Visio version detection attempt! Exception message: '" + ex.Message + "'.")
        End Try

        Try
            ' Application settings are changed only for an instance created here. Visio 2000 and
            ' later have their events and screen-update state saved and switched off. Older
            ' versions are hidden instead by passing SW_HIDE (0) to ShowWindow with the window
            ' handle.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                If nVersion > 5 Then 'Visio 2000 and later
                    nEvents = Visio.EventsEnabled
                    nScreenUpdating = Visio.ScreenUpdating
                    Visio.EventsEnabled = 0
                    Visio.ScreenUpdating = 0
                    Visio.Visible = False
                Else
                    ShowWindow(Visio.WindowHandle32, 0)
                End If
            End If
        Catch ex As Exception
            ErrorMsgToLog("ProcessVisioFile(): FAIL in changing application visibility. Exception message: '" + ex.Message + "'.")
        End Try

        ' This takes the raw Version string. A failure is only logged, and the document is still
        ' opened.
        If Not UnblockVisioFilesProcessing(Visio.Version) Then 'Enable visio files processing
            ErrorMsgToLog("ProcessVisioFile(): UnblockVisioFilesProcessing() failed!")
        End If

        Try
            VisioDocs = Visio.Documents
            VisioDoc = VisioDocs.OpenEx(sVisioFile, visOpenRO + visOpenDontList + visOpenMacrosDisabled + visOpenHidden)

            Dim sVSDXExt As String = ".vsd" 'Visio 2010 and before
            If nVersion >= 2013 Then sVSDXExt = ".vsdx" 'Installed Visio app is 2013 or later

            'This block of code is required to prevent Visio Error: "The destination file cannot be the same as the source"
            Dim sTempFile As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileName(sVisioFile) + sVSDXExt), True)
            ' SaveAs writes the opened document under a unique name in the helper folder.
            ' sVisioFile then points at that copy, so the close error message below names the
            ' copy, not the source.
            VisioDoc.SaveAs(sTempFile)
            sVisioFile = sTempFile
        Catch ex As Exception
            ErrorMsgToLog("ProcessVisioFile(): FAIL in attempt to open file: '" + sVisioFile + "'. Exception message: '" + ex.Message + "'.")
            ' Skips the close block because VisioDoc may not be open, but still restores settings
            ' and releases the server.
            GoTo Cleanup
        End Try

        ' An action string that matches none of the three cases leaves bSuccess False. The
        ' document is still closed and the server released.
        Select Case m_sHelperAction
            Case m_sPRINT : bSuccess = PrintVisioFile(VisioDoc)
            Case m_sGETINFO : bSuccess = GetVisioFileInfo(VisioDoc)
            Case m_sCONVERT : bSuccess = ConvertVisioFile(VisioDoc)
        End Select

        Try
            SpannedMsgToLog("ProcessVisioFile(): attempt to close Visio file.")
            ' Marking the document as saved before Close means its unsaved state is not what Close
            ' has to deal with.
            VisioDoc.Saved = True
            VisioDoc.Close()
            ' FinalReleaseComObject drops the runtime wrapper's references to the document before
            ' the application itself is released.
            Marshal.FinalReleaseComObject(VisioDoc)
            VisioDoc = Nothing
        Catch ex As Exception
            ErrorMsgToLog("ProcessVisioFile(): FAIL in attempt to close file: '" + sVisioFile + "'. Exception message: '" + ex.Message + "'.")
        End Try

Cleanup:
        ' Uses the same tests as the save, so the values are restored only where they were saved:
        ' for an instance created here, of a version that has these properties.
        If nVersion > 5 And GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
            Visio.EventsEnabled = nEvents
            Visio.ScreenUpdating = nScreenUpdating
        End If

        ReleaseCOMServerObject()

        Return bSuccess
    End Function
    '--------------------------------------------------------------------------------
    Public Function PrintVisioFile(ByRef VisioDoc As Object) As Boolean
        ' With fewer than one copy nothing is printed and the counter is left untouched.
        If m_nCopiesToPrint < 1 Then
            ErrorMsgToLog("PrintVisioFile() failed: m_nCopiesToPrint = " + CStr(m_nCopiesToPrint))
            Return False
        End If

        Try
            ' Errors in setting preferences are only logged, and printing goes ahead with the
            ' document's existing settings.
            VisioDoc.Printer = m_sPrinterName

            VisioDoc.PrintCenteredH = m_bCenterOnPage
            VisioDoc.PrintCenteredV = m_bCenterOnPage

            VisioDoc.PrintFitOnPages = m_bFitOnPage
        Catch ex As Exception
            ErrorMsgToLog("PrintVisioFile() failed in changing Visio document printing preferences. Exception message: " + ex.Message)
        End Try

        Try
            Dim Pages As Object = VisioDoc.Pages
            Dim nRanges As Int32 = m_PagesRange.GetItemsQuantity()
            If nRanges < 1 Then
                ErrorMsgToLog("PrintVisioFile() failed: nRanges = " + CStr(nRanges))
                Return False
            End If

            For I As Int32 = 0 To nRanges - 1
                Dim rItem As CRange = m_PagesRange.GeItem(I)
                ' DocRange spans page 1 to Pages.Count and bounds every requested range.
                Dim DocRange As New CRange(1, Pages.Count)

                'Printing preferences are replace by document printing defaults
                If rItem.m_nFirst = 0 And rItem.m_nLast = -1 Then
                    VisioDoc.PrintOut(visPrintAll, Reflection.Missing.Value, Reflection.Missing.Value, m_bFitOnPage, m_sPrinterName, , , m_nCopiesToPrint, m_bCollatePrintedCopies, m_bBWMode)
                    m_ProcessedPagesCounter += DocRange.Length() * m_nCopiesToPrint
                Else
                    ' Other ranges are clipped to the document, so a request of 8..15 on a 10-page
                    ' document prints 8..10. When IntersectionWith returns Nothing the range is
                    ' skipped and adds nothing.
                    Dim requestedRange As CRange = rItem.IntersectionWith(DocRange)
                    If Not IsNothing(requestedRange) Then
                        VisioDoc.PrintOut(visPrintFromTo, requestedRange.m_nFirst, requestedRange.m_nLast, m_bFitOnPage, m_sPrinterName, , , m_nCopiesToPrint, m_bCollatePrintedCopies, m_bBWMode)
                        m_ProcessedPagesCounter += requestedRange.Length() * m_nCopiesToPrint
                    End If
                End If
            Next

        Catch ex As Exception
            ErrorMsgToLog("PrintVisioFile() failed in document printing attempt. Exception message: " + ex.Message)
        End Try
        ' The counter is inherited and not reset here, so the result reflects every page counted
        ' so far, not just this call's pages.
        Return (m_ProcessedPagesCounter > 0)
    End Function
    '--------------------------------------------------------------------------------
    Public Function GetVisioFileInfo(ByRef VisioDoc As Object) As Boolean

        ' Applies the same print preferences as PrintVisioFile but prints nothing. It only adds
        ' the clipped page counts times copies to the counter.
        Try
            VisioDoc.Printer = m_sPrinterName
            VisioDoc.PrintCenteredH = m_bCenterOnPage
            VisioDoc.PrintCenteredV = m_bCenterOnPage
            VisioDoc.PrintFitOnPages = m_bFitOnPage
        Catch ex As Exception
            ErrorMsgToLog("GetVisioFileInfo() failed in changing Visio document printing preferences. Exception message: " + ex.Message)
        End Try

        Try
            Dim Pages As Object = VisioDoc.Pages
            Dim nRanges As Int32 = m_PagesRange.GetItemsQuantity()

            ' There is no 0..-1 whole-document branch and no empty-collection check here. Each
            ' range goes straight through IntersectionWith, and with no ranges the result rests on
            ' the counter alone.
            For I As Int32 = 0 To nRanges - 1
                Dim rItem As CRange = m_PagesRange.GeItem(I)
                Dim requestedRange As CRange = rItem.IntersectionWith(New CRange(1, Pages.Count))
                If Not IsNothing(requestedRange) Then
                    m_ProcessedPagesCounter += (requestedRange.Length() * m_nCopiesToPrint)
                End If
            Next
        Catch ex As Exception
            ErrorMsgToLog("GetVisioFileInfo() failed in document printing attempt. Exception message: " + ex.Message)
        End Try
        Return (m_ProcessedPagesCounter > 0)
    End Function
    '--------------------------------------------------------------------------------
    Public Function ConvertVisioFile(ByRef VisioDoc As Object) As Boolean
        Try
            Dim nRanges As Int32 = m_PagesRange.GetItemsQuantity()
            If nRanges < 1 Then
                ErrorMsgToLog("PrintVisioFile() failed: nRanges = " + CStr(nRanges))
                Return False
            End If

            ' Each range is exported as its own file. ExportVisioFile's return value is ignored,
            ' so one range that counts pages is enough for True.
            For I As Int32 = 0 To nRanges - 1
                ExportVisioFile(VisioDoc, m_PagesRange.GeItem(I))
            Next
        Catch ex As Exception
            ErrorMsgToLog("PrintVisioFile() failed in document printing attempt. Exception message: " + ex.Message)
        End Try
        Return (m_ProcessedPagesCounter > 0)
    End Function
    '--------------------------------------------------------------------------------
    Private Function ExportVisioFile(ByRef VisioDoc As Object, ByVal requestRange As CRange) As Boolean
        Dim Pages As Object = VisioDoc.Pages
        Dim DocRange As New CRange(1, Pages.Count)
        ' nPagesBefore lets this call judge its own range, since success requires the shared
        ' counter to grow during this export.
        Dim nPagesBefore As Int32 = m_ProcessedPagesCounter

        Dim bIncludeDocumentProperties As Boolean = True
        Dim bIncludeStructureForAccessibility As Boolean = True
        Dim bIncludeHiddenPage As Boolean = True

        Dim nOutputFormatCode As Int32 = 0 'visFixedFormatPDF
        Dim bCompliancePDFA As Boolean = False

        ' Format names are compared in lower case. "pdf" gives code 1, "pdf/a" or "pdfa" gives
        ' code 1 with PDF/A compliance, "xps" gives code 2, and any other text keeps 0.
        Select Case m_sOutputFMT.ToLower
            Case "pdf" : nOutputFormatCode = 1
            Case "pdf/a", "pdfa" : nOutputFormatCode = 1 : bCompliancePDFA = True
            Case "xps" : nOutputFormatCode = 2
        End Select

        Dim sTempOutputFilePath = m_sOutputFilePath
        ' Without -overwrite, each export gets its destination name from CreateUnicueFileName
        ' based on the requested path.
        If m_bOwervriteExistingFile = False Then 'Если надо избежать перезаписи существующего файла..
            sTempOutputFilePath = CreateUnicueFileName(sTempOutputFilePath, True) 'Функция подготовит уникальное имя выходного файла
        End If

        'Фукция Export не может писать по сетевым путям
        Dim l_sLocalPath As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileNameExt(sTempOutputFilePath)), True)

        ' The fourth argument is the page range: visPrintAll leaves out the page bounds, and
        ' visPrintFromTo exports FromPage..ToPage.
        If requestRange.m_nFirst = 0 And requestRange.m_nLast = -1 Then
            ' Exports to a local file in the helper folder. The file reaches the requested path
            ' only through the move below.
            VisioDoc.ExportAsFixedFormat(nOutputFormatCode, l_sLocalPath, 1, visPrintAll, , , m_bBWMode, _
                                         bIncludeDocumentProperties, _
                                         bIncludeStructureForAccessibility, _
                                         bIncludeHiddenPage, _
                                         bCompliancePDFA)

            ' Copies play no part in exporting, so the page span is counted once.
            m_ProcessedPagesCounter += DocRange.Length()
        Else
            Dim requestedRange As CRange = requestRange.IntersectionWith(DocRange)
            If Not IsNothing(requestedRange) Then
                VisioDoc.ExportAsFixedFormat(nOutputFormatCode, l_sLocalPath, 1, visPrintFromTo, _
                                             requestedRange.m_nFirst, requestedRange.m_nLast, m_bBWMode, _
                                             bIncludeDocumentProperties, _
                                             bIncludeStructureForAccessibility, _
                                             bIncludeHiddenPage, _
                                             bCompliancePDFA)
                m_ProcessedPagesCounter += requestedRange.Length()
            End If
        End If

        ' Success means that this range counted pages.
        Dim bSuccess As Boolean = m_ProcessedPagesCounter > nPagesBefore

        ' On success the exported file is moved to its destination and the move result becomes the
        ' return value. Otherwise the local file is removed, because nothing was counted for this
        ' range.
        If bSuccess = True Then
            SpannedMsgToLog("  ExportVisioFile(): Document is exported to '" + l_sLocalPath + "' (" + GetFileLength(l_sLocalPath).ToString() + " bytes).")
            bSuccess = MoveFile(l_sLocalPath, sTempOutputFilePath)
        Else
            RemoveFile(l_sLocalPath)
            ErrorMsgToLog("  ExportVisioFile(): Document export attempt failed!'")
        End If
        Return bSuccess
    End Function
End Class
