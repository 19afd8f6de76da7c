' The base of CCommon: the helper's log, its own folder under the temp folder, and its file
' work, which runs through LongFilePathIO.
Public Class CFileTools
    Private m_sHelperFolderPath As String
    ' "no" means no log file.
    Private m_sLogFilePath As String = "no"

    Public Sub New(ByVal sHelperID As String)
        m_sHelperFolderPath = CombinePath(Path.GetTempPath(), sHelperID + "_" + Guid.NewGuid().ToString("N"))
    End Sub
    '--------------------------------------------------------------------------------
    Public Function GetHelperFolderPath() As String
        Return m_sHelperFolderPath
    End Function
    '--------------------------------------------------------------------------------
    ' Removes the helper folder with what it holds.
    Public Sub Clean()
        SpannedMsgToLog("Clean() begins: '" + m_sHelperFolderPath + "'")
        Try
            If Directory.Exists(m_sHelperFolderPath) Then Directory.Delete(m_sHelperFolderPath, True)
            SpannedMsgToLog("Clean() succeed.")
        Catch ex As Exception
            ErrorMsgToLog("Clean() failed! Exception message: '" + ex.Message + "'.")
        End Try
    End Sub
    '--------------------------------------------------------------------------------
    Public Sub SetLogFilePath(ByVal sPath As String)
        m_sLogFilePath = sPath
    End Sub
    '--------------------------------------------------------------------------------
    ' The process ends through ExitProcess, so each message is written out at once.
    Public Sub TextMsgToLog(ByVal sMsg As String)
        Console.WriteLine(sMsg)
        If "no" <> m_sLogFilePath Then File.AppendAllText(m_sLogFilePath, sMsg + vbCrLf)
    End Sub

    Public Sub SpannedMsgToLog(ByVal sMsg As String)
        TextMsgToLog("<span>" + sMsg + "</span><br>")
    End Sub

    Public Sub ErrorMsgToLog(ByVal sMsg As String)
        TextMsgToLog("<span class=""error"">" + sMsg + "</span><br>")
    End Sub
    '--------------------------------------------------------------------------------
    ' A copy of sFile in the helper folder, or sFile itself where no copy can be made.
    Public Function GetProcessableDocumentFile(ByVal sFile As String) As String
        SpannedMsgToLog("GetProcessableDocumentFile('" + sFile + "') begins")
        Dim sCopy As String = CreateUnicueFileName(CombinePath(GetHelperFolderPath(), GetFileNameExt(sFile)), True)
        If Not LongFilePathIO.CopyFile(sFile, sCopy) Then
            ErrorMsgToLog("GetProcessableDocumentFile() failed to copy the file to '" + sCopy + "'.")
            Return sFile
        End If
        SpannedMsgToLog("GetProcessableDocumentFile() succeed: '" + sCopy + "'")
        Return sCopy
    End Function
    '--------------------------------------------------------------------------------
    ' sPath itself when no file stands there, else the same name with a counter before the
    ' extension. With bCreateFolder the folder of the result is made where it is missing, so
    ' that the caller can write its file there.
    Public Function CreateUnicueFileName(ByVal sPath As String, ByVal bCreateFolder As Boolean) As String
        Dim sFolder As String = Path.GetDirectoryName(sPath)
        Dim sResult As String = sPath
        Dim nCounter As Int32 = 0
        While LongFilePathIO.Exists(sResult)
            nCounter += 1
            sResult = CombinePath(sFolder, GetFileName(sPath) + "(" + nCounter.ToString() + ")" + Path.GetExtension(sPath))
        End While
        If bCreateFolder And 0 < sFolder.Length Then Directory.CreateDirectory(sFolder)
        Return sResult
    End Function
    '--------------------------------------------------------------------------------
    Public Function CombinePath(ByVal sFolder As String, ByVal sName As String) As String
        Return Path.Combine(sFolder, sName)
    End Function

    Public Function GetFileName(ByVal sPath As String) As String
        Return Path.GetFileNameWithoutExtension(sPath)
    End Function

    Public Function GetFileNameExt(ByVal sPath As String) As String
        Return Path.GetFileName(sPath)
    End Function

    Public Function GetFileLength(ByVal sPath As String) As Int64
        Return LongFilePathIO.GetFileSizeEx(sPath)
    End Function
    '--------------------------------------------------------------------------------
    ' An existing target is replaced.
    Public Function MoveFile(ByVal sSrc As String, ByVal sDst As String) As Boolean
        Return LongFilePathIO.CopyFile(sSrc, sDst) AndAlso LongFilePathIO.Delete(sSrc)
    End Function

    Public Sub RemoveFile(ByVal sPath As String)
        LongFilePathIO.Delete(sPath)
    End Sub
End Class
