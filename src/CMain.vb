''' <summary>
''' Processes the file only after the command line loads, then closes the helper with the outcome.
''' </summary>
Module CMain
    Sub Main()
        Dim oVisioProcessor As New CVisioProcessor
        Dim bSuccess As Boolean = oVisioProcessor.VisioHelperLoadCMD() AndAlso oVisioProcessor.ProcessVisioFile()
        oVisioProcessor.CloseHelperApp(bSuccess)
    End Sub
End Module
