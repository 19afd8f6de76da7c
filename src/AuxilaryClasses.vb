Imports System.Runtime.InteropServices
Imports System.Drawing
Class CCmdLineParser
    Class CFeaturePair
        Private m_sFeature As String
        Private m_sValue As String
    End Class
    Private m_ArgsList As New Hashtable()

    Public Sub New(ByVal cmdArgs As String())
        'Поиск ключей
        Dim nI As Integer
        ' Options are read as key/value pairs starting at index 1, so index 0 is never a key.
        ' If a key is repeated, Add throws and the first value is kept. A trailing key with no
        ' value goes out of range and is dropped.
        For nI = 1 To cmdArgs.Length - 1 Step +2
            Try
                m_ArgsList.Add(cmdArgs(nI), cmdArgs(nI + 1))
            Catch ex As Exception
            End Try
        Next
    End Sub

    Public Function GetFeatureValue(ByVal sFeature As String, ByVal sDefault As String) As String
        Dim sResult As String = Nothing
        Try
            sResult = m_ArgsList.Item(sFeature)
        Catch ex As Exception
        End Try
        If IsNothing(sResult) Then
            sResult = sDefault
        End If
        ' An empty value counts as absent. sDefault must not be Nothing, or a missing key
        ' fails here on Length.
        If 0 = sResult.Length Then
            sResult = sDefault
        End If
        Return sResult
    End Function

    Public Function GetDoubleFeatureValue(ByVal sFeature As String, ByVal dDefault As Double) As Double
        ' The default passes through a string, and commas become dots before an invariant
        ' parse, so "1,5" gives 1.5. If the parse fails, the result is 0 rather than dDefault.
        Dim sResult As String = GetFeatureValue(sFeature, dDefault)
        sResult = sResult.Replace(","c, "."c)
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim dResult As Double = 0
        Double.TryParse(sResult, Globalization.NumberStyles.Float, culture, dResult)
        Return dResult
    End Function

    Function GetIntegerFeatureValue(ByVal sFeature As String, ByVal nDefault As Integer) As Integer
        Dim sResult As String = GetFeatureValue(sFeature, nDefault)
        ' A value that is not an integer throws FormatException, which is not caught here.
        Return Convert.ToInt32(sResult)
    End Function

    Function GetBooleanFeatureValue(ByVal sFeature As String, ByVal nDefault As Boolean) As Boolean
        ' A Boolean default becomes the integer -1 or 0, and any nonzero value reads as True.
        ' Text such as "true" does not parse and throws.
        Dim nResult As Integer = GetIntegerFeatureValue(sFeature, nDefault)
        Return Convert.ToBoolean(nResult)
    End Function

    Function GetColorFeatureValue(ByVal sFeature As String, ByVal nDefault As Color) As Color
        ' The colour is a signed decimal ARGB integer. For example, -16777216 is 0xFF000000,
        ' opaque black.
        Dim rgb As String = GetFeatureValue(sFeature, nDefault.ToArgb.ToString)
        Dim rgbInt As Integer = Convert.ToInt32(rgb)
        Return Color.FromArgb(rgbInt)
    End Function

    Public Function GetPositionFeatureValue(ByVal sFeature As String, ByVal sDefault As String) As Position
        Dim sResult As String = GetFeatureValue(sFeature, sDefault)
        Dim result As Position = Position.left
        ' The match ignores case. Any other text yields left.
        Select Case sResult.ToLower
            Case "left"
                result = Position.left
            Case "top"
                result = Position.top
            Case "right"
                result = Position.right
            Case "bottom"
                result = Position.bottom
            Case "center"
                result = Position.center
        End Select
        Return result
    End Function

    Public Function GetCommandLine() As String
        Dim sResult As String = ""
        ' Hashtable order is not the order the options were given in.
        For Each docEntry As DictionaryEntry In m_ArgsList
            sResult += "'" + docEntry.Key + "' '" + docEntry.Value + "' "
        Next
        Return sResult
    End Function
    Public Function GetFeaturesList() As String
        Dim sResult As String = ""
        For Each docEntry As DictionaryEntry In m_ArgsList
            sResult += docEntry.Key + " '" + docEntry.Value + "'<br>" + vbCrLf
        Next
        Return sResult
    End Function
End Class

Public Class CCommon
    Inherits CFileTools

    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    Public Const m_sUNPACK As String = "unpack"
    Public Const m_sDOWNLOAD As String = "download"
    Public Const m_sGETINFO As String = "getinfo"
    'Порядок выбора экземпляра COM сервера:
    '1. Пробуем получить доступ к существующему экземпляру сервера
    '2. Если не получилось, то создаем новый экземпляр
    Public m_bOlwaysCreateNewCOMServerInstance = True
    Public Const msoFalse As Integer = 0
    ''' <summary>
    ''' The true value is -1, matching COM's VARIANT_TRUE.
    ''' </summary>
    Public Const msoTrue As Integer = -1
    Public Const msoFeatureInstallNone As Integer = 0
    Public Const msoAutomationSecurityLow = 1
    Public Const msoAutomationSecurityForceDisable = 3
    Enum iRetcode
        irc_Ok = 0
        irc_Error = 1
    End Enum
    Enum iCOMServerCreationStatus
        nGetObject = 0
        nCreateObject = 1
        nError = -1
    End Enum

    Delegate Function COMServerQuit(ByVal x As Object) As Boolean
    Declare Function GetACP Lib "kernel32" () As Integer
    Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)
    ' Ссылки на функции получения доступа к объекту сервера и освобождения сервера' 
    Private m_COMServerQuitFuncRef As COMServerQuit
    ' Объект сервера
    Private m_SrvObject As Object = Nothing
    ' Состояние процесса создания\получения экземпляра COM сервера
    Private m_iCOMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nError
    Public m_sHelperAction As String
    Public m_ProcessedPagesCounter As Integer = 0
    Public m_HelperStartTime As DateTime = Nothing

    Public Sub New(ByVal sHelperID As String)
        MyBase.New(sHelperID)
        m_HelperStartTime = DateAndTime.Now.ToLocalTime
    End Sub

    Public Sub Clean()
        MyBase.Clean()
    End Sub

    Public Sub CloseHelperApp(Optional ByVal rc As Boolean = False)
        SpannedMsgToLog("CloseHelperApp() begins")
        Dim dTimeSpent As Double = -1
        If Not IsNothing(m_HelperStartTime) Then
            dTimeSpent = (DateAndTime.Now.ToLocalTime - m_HelperStartTime).TotalSeconds
        End If
        Clean()
        SpannedMsgToLog("TimeSpent= " + dTimeSpent.ToString + " sec")

        If True = rc Then
            TextMsgToLog("<!--data-->")
            TextMsgToLog("PageCount=" & m_ProcessedPagesCounter)
            TextMsgToLog("<!--/data-->")

            SpannedMsgToLog("CloseHelperApp( 'success' )")
            SpannedMsgToLog("------------------------------")
            ' ExitProcess ends the process at once, so no Finally blocks, finalizers or later
            ' code run. Clean() and all logging must happen before this call. The exit code is
            ' 0 on success and 1 on failure.
            ExitProcess(iRetcode.irc_Ok)
        Else
            SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
            SpannedMsgToLog("------------------------------")
            ExitProcess(iRetcode.irc_Error)
        End If
    End Sub

    Public Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return m_iCOMServerCreationStatus
    End Function
    Public Function GetCOMServerObject(ByRef sCOMServerName As String, ByVal QFunc As COMServerQuit) As Object
        ' Состояние процесса создания\получения экземпляра COM сервера
        m_iCOMServerCreationStatus = iCOMServerCreationStatus.nError
        ' Функция завершения рботы COM сервера
        m_COMServerQuitFuncRef = QFunc

        'Последовательность поиска экземпляра COM сервера: 1. Открытые документы (Application.ActiveWindow.Document) 2. Listed Objects (Application.Windows.Item(...)) 3. Hidden Objects (Application.Documents.Item(...))
        ' (см. Application.Windows.Item() http://msdn.microsoft.com/en-us/library/office/microsoft.office.interop.visio.windows.item(v=office.14).aspx)
        'Если искомый Application не найден в обозначенных выше частях дерева объектов, то создается новый (т.е. стартует новый процесс)
        'Если Application найден, то берется его экземпляр
        'Если Application не был найден и его получилось создать, то его закрытие (Quit(), здесь функция m_COMServerQuitFuncRef()) приводит к 
        'закрытию процесса (процесса приложения (визио/ворд/...))

        If Me.m_bOlwaysCreateNewCOMServerInstance Then
            m_SrvObject = CreateObject(sCOMServerName)
            m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
            SpannedMsgToLog("GetComServerObject(): Instance is created: '" + sCOMServerName + "'.")
        Else
            Try
                ' Пробуем получить доступ к существующему экземпляру сервера
                m_SrvObject = GetObject(, sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                SpannedMsgToLog("GetComServerObject(): Existing instance is opened: '" + sCOMServerName + "'.")
            Catch ex As Exception
                ' query already running COM server instance is failed, try to create new one
                m_SrvObject = CreateObject(sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
                SpannedMsgToLog("GetComServerObject(): Instance is created: '" + sCOMServerName + "'.")
            End Try
        End If

        Return m_SrvObject
    End Function

    Public Sub ReleaseCOMServerObject()
        Try
            If Not System.Runtime.InteropServices.Marshal.IsComObject(m_SrvObject) Then
                'Вывод диагностики
                SpannedMsgToLog("ReleaseCOMServerObject() failed: IsComObject(m_SrvObject) = False")
            End If

            'Закрываем COM сервер, если он был открыт по нашей инициативе 
            If Me.GetCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject Then

                ' Application.Quit terminates Microsoft Visio. Call this method before programmatically quitting the application 
                ' and allowing COM to free the Microsoft Visio.Applicationobject. 
                ' You call the Quit method on the Microsoft Visio.Application object if you are creating Visio objects from another application.
                '
                ' Другие ссылки по теме:
                ' Automating Microsoft Office from Visual Basic .NET без проблемы с процессами USER.EXE и т.д.
                ' http://deepsoft.com/ProgrammingAsylum/NonResponsiveOutlook.aspx 
                ' http://support.microsoft.com/kb/320369/en-us

                ' При возникновении ошибки "Automation error. The object has been disconnected from its clients." (Exception from HRESULT: 0x800706BA(RPC_S_SERVER_UNAVAILABLE))
                ' Call System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oApp) for each of the Application objects before terminating VBA and try again
                ' or
                ' Call System.Runtime.InteropServices.Marshal.FreeBSTR to free the return string after calling System.Runtime.InteropServices.Marshal.StringToBSTR 
                ' if you no longer need the string you created.
                ' http://support.microsoft.com/kb/555755/en-gb

                m_COMServerQuitFuncRef(m_SrvObject)
                ' Quit must run while the reference is still live. FinalReleaseComObject then
                ' drops every reference this runtime holds on the object.
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_SrvObject)
                ' The third option for releasing COM objects is to use the ReleaseComObject method of 
                ' the System.Runtime.InteropServices.Marshal class. Marshal is a lower-level control than FinalReleaseComObject, 
                ' offering more control, but is less useful than FinalReleaseComObject for COM interoperability. 
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            Else
                SpannedMsgToLog("ReleaseCOMServerObject(): COM server instance is not closed.")
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServerObject(): failed! Exception message: '" + ex.Message + "'.")
        End Try
    End Sub
End Class

Class LongFilePathIO
    Shared Function GetLongWin32Path(ByVal sPath As String) As String
        ' Examples: "C:\a\b.vsd" becomes "\\?\C:\a\b.vsd", and "\\srv\share\f" becomes
        ' "\\?\UNC\srv\share\f". Paths that already carry the prefix are returned unchanged,
        ' which is why Exists can apply this twice. Prefixed paths are not normalised by
        ' Windows, so they must be absolute.
        If sPath.IndexOf("\\?\") = 0 Then
            Return sPath
        ElseIf sPath.IndexOf("\\") = 0 Then
            Return "\\?\UNC\" + sPath.Substring(2, sPath.Length - 2)
        Else
            Return ("\\?\" + sPath)
        End If
    End Function

    Shared Function PathExists(ByVal sPath As String) As Boolean
        Dim findData As WIN32_FIND_DATAW
        Dim hFind As IntPtr = Win32Interop.FindFirstFileW(LongFilePathIO.GetLongWin32Path(sPath), findData)
        If (hFind.ToInt64 = -1) Then
            Return False
        Else
            ' A search handle from FindFirstFileW is closed with FindClose, not CloseHandle.
            Win32Interop.FindClose(hFind)
            Return True
        End If
    End Function

    Shared Function Exists(ByVal sPath As String) As Boolean
        Return LongFilePathIO.PathExists(LongFilePathIO.GetLongWin32Path(sPath))
    End Function

    Shared Function CanOpenReadWrite(ByRef sPath As String) As Boolean
        ' Share mode 0 asks for exclusive access, so the open fails while another process has
        ' the file open. Creation disposition 3 (OPEN_EXISTING) never creates the file.
        Dim hFile As IntPtr = Win32Interop.CreateFileW(LongFilePathIO.GetLongWin32Path(sPath), 3, 0, IntPtr.Zero, 3, 0, IntPtr.Zero)
        Dim fres As Boolean = (hFile.ToInt32 <> -1)
        Win32Interop.CloseHandle(hFile)
        Return fres
    End Function


    Shared Function CopyFile(ByRef src As String, ByRef dst As String) As Boolean
        ' False means an existing destination file is overwritten.
        Dim bSuccess As Boolean = Win32Interop.CopyFileW(LongFilePathIO.GetLongWin32Path(src), LongFilePathIO.GetLongWin32Path(dst), False)
        If bSuccess Then
            Return True
        End If
        Dim lLastError As Long = Win32Interop.GetLastError()
        Return False
    End Function

    Shared Function Delete(ByRef sPath As String) As Boolean
        Return Win32Interop.DeleteFileW(LongFilePathIO.GetLongWin32Path(sPath))
    End Function

    Shared Function GetFileSizeEx(ByRef sPath As String) As Long
        Dim hFile As IntPtr = Win32Interop.CreateFileW(LongFilePathIO.GetLongWin32Path(sPath), 1, 1, IntPtr.Zero, 3, 0, IntPtr.Zero)
        If (hFile.ToInt32 = -1) Then
            ' A file that cannot be opened also gives 0, so 0 does not tell an empty file from
            ' a missing or locked one.
            Return 0
        Else
            Dim lFileSize As Long = 0
            Win32Interop.GetFileSizeEx(hFile, lFileSize)
            Win32Interop.CloseHandle(hFile)
            Return lFileSize
        End If
    End Function
End Class
