Module mForeignLibrary
    Public Sub PForeignLibraryCommands(ByVal PustyArgument As String, ByVal lsForeignLibraryName As String, ByVal lsObjectToProcess As String, ByVal lsCommand As String, ByVal lsParameters As String)
        'Executes all modules which are produced by developer using the other language then VB, for example C#
        Dim lsLibraryFileName As String = ""
        Dim lsStorageAddress As String = ""
        Dim lvResult As Object

        Dim lbResultIsMatrix As Boolean = False '  If True the result is a sheet. Otherwise, single value.

        On Error GoTo L1
        lsStorageAddress = FGetParValue("PasteTo", lsParameters, ";")
        ' ">" is used only when no PasteTo entry is given.
        If lsStorageAddress = "" Then lsStorageAddress = FGetParValue(">", lsParameters, ";")

        ' lsParameters is cut down to the Arg1 value only. The storage address must be read before
        ' this, because the PasteTo or ">" entry is lost afterwards.
        lsParameters = FGetParValue("Arg1", lsParameters, ";")


        If UCase(lsForeignLibraryName) = "COM" And 0 <> 0 Then
            Exit Sub
        Else
            '**** Load an external object
            lsLibraryFileName = lsForeignLibraryName & ".dll"
            '***** The library might be already loaded (not necessarily). If no, generates the error:
            On Error GoTo L0
            poSampleObj = CreateObject(lsForeignLibraryName & "." & lsForeignLibraryName)
        End If

        ' An error of the library's own function is not a missing library.
        On Error GoTo L1
        lvResult = poSampleObj.PublicFunction(lsObjectToProcess, lsCommand, lsParameters)

        poSampleObj = Nothing

        ' A result starting with "#" is an info message: "#Done" gives psInfoText "Done" (at most
        ' 1000 characters). It is still pasted when an address is given.
        If Not IsArray(lvResult) AndAlso Left(lvResult, 1) = "#" Then
            psInfoText = Mid(lvResult, 2, 1000)
        End If

        '**** Conclusion
        ' PArrayDataIntoASheet replaces "OK" with its own text when it refuses or fails.
        psErrorText = "OK"
        ' With no address, the result is not written to any sheet.
        If lsStorageAddress <> "" Then
            Call PArrayDataIntoASheet(lvResult, "PasteTo=" & lsStorageAddress)
        End If

        ' This stops the code from falling into the error handlers below.
        Exit Sub

L0:
        '*** If the library is not registered: 
        pv1 = lsLibraryFileName
        psEN = "#1FLC:The library '" & lsLibraryFileName & "' IS NOT INSTALLED on this system and cannot be used here. {{/}}{{/}}Install it following instructions delivered by its vendor."
        psPL = "#1FLC: Biblioteka {{pv1}} nie jest poprawnie zainstalowana w systemie i nie może być użyta. {{/}}{{/}}Zainstaluj ją według instrukcji dostawcy."
        psErrorText = FMB()
        Exit Sub

' Any other error replaces "OK" with the "#0FLC:" prefix and the error text.
L1:
        '*** Conclusion
        psErrorText = "#0FLC:" & Err.Description

    End Sub

    Sub PRegisterDll(ByVal lsForeignLibraryName)
        Dim lsDllPath As String = ""
        Dim lsLibraryFileName As String = ""
        Dim lbServiceMessagesPresent As Boolean = False


        Exit Sub

        On Error GoTo L1
        '**** Load an external object
        lsLibraryFileName = lsForeignLibraryName & ".dll"

        '***** The library might be already loaded (not necessarily). If no, generates the error: 
        poSampleObj = CreateObject(lsForeignLibraryName & "." & lsForeignLibraryName)

        poForeignLibraryTable(0) = CreateObject(lsForeignLibraryName & "." & lsForeignLibraryName)


        If lbServiceMessagesPresent Then MsgBox(lsDllPath & " OK.")
        Exit Sub

L1:
        '***** Registering the DLL
        psEN = "Registering EvsaNia's DLL in the current folder. Wait 5s..."
        psEN = "Rejestruję bibliotekę DLL EvsaNia w bierzącym folderze. Czekaj 5s..."
        poExcelApp.StatusBar = FMB()

        ' The DLL is looked for in the folder of EvsaNia.xlam.
        lsDllPath = poExcelApp.Workbooks("EvsaNia.xlam").Path & "\" & lsLibraryFileName

        If lbServiceMessagesPresent Then MsgBox(lsDllPath)

        Shell("C:\Windows\Microsoft.NET\Framework\v4.0.30319\RegAsm.exe /codebase""" & lsDllPath & """", AppWinStyle.NormalFocus)

        '**** Verify whether DLL is installed correctly
        poSampleObj = CreateObject("SampleEvsaNiaLibrary.SampleEvsaNiaLibrary")

        '**** Conclusion
        pv1 = lsDllPath
        psEN = "The library {{pv1}} has been registered."
        psPL = "Biblioteka {{pv1}} została zainstalowana."
        MsgBox(FMB(), vbInformation, psApplSelbezaName)

        poExcelApp.StatusBar = ""


        Resume Next

    End Sub

    Sub PProcedure(lsBody As String, lsParameters As String)
        '*** The procedure supplyes C# with variables and variable values.

    End Sub

End Module
