Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Procedures here share state through globals such as poExcelApp, psEvsaNiaDB, piDemo and
''' ptTableOfParameters. Each message is staged by setting psEN and psPL, with pv1 to pv3 filling
''' their {{pv1}}-style slots, just before FMB() is called.
''' </summary>
Public Module nGlobal


#Region "Program opening and closing"
    '########################################################################################################
    '########################################################################################################
    Sub PStartSelbeza()
        ' Opening EvsaNia(C) procedure
        Dim oWbk As Object
        Dim bTest As Boolean = False
        Dim dateTimeNow As Date
        Dim dateTimeExpired As Date
        ' Per-user text file read at step 70. Its content decides between the guest path, the old
        ' registered path and the online licence check.
        Dim sUserDataFile = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\EvsaNia\EvsaNiaUser.txt"
        ' Holds the current step (10 to 90). The lError handler prints it as "#0SA(n)", so a
        ' failure message shows which block was running.
        Dim ic As Short
        Dim bError As Boolean = True

        On Error GoTo lError
        ic = 10
        ' Resume Next lets startup go on if any of these reads fails, leaving the related global
        ' unset.
        On Error Resume Next
        poExcelApp.ScreenUpdating = False
        ' The version is compared as text from its first two characters. For example, "16.0" gives
        ' "16", which passes the "15" test below.
        psExcelVerNo = Left(poExcelApp.Version, 2)
        psMyDocumentsFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        psEvsaNiaDocumentsFolder = psMyDocumentsFolder & "\EvsaNia"
        ' " (DEMO)" is appended to this name later, but only on the guest/unverified path and the
        ' long-expired path.
        psApplSelbezaNameDemo = psApplSelbezaName ' Default is full name of add-in

        On Error GoTo lError
        ic = 20
        If psExcelVerNo >= "15" Then ' Only for version 2013(15) or higher
            With poExcelApp
                ' The new workbook gets explanatory text, a sheet name and a hidden window, so it
                ' stays open unseen until PEndSelbeza closes it.
                oWbk = .Workbooks.Add
                poHiddenWbk = oWbk ' Kept for PEndSelbeza, which closes it
                Dim oSht = oWbk.activesheet ' Hides the opened workbook
                pv1 = psApplSelbezaName
                psEN = "{{pv1}} message for those who have unhidden this sheet (workbook hidden):" ' 1
                psPL = "Wiadomość {{pv1}} dla tych, którzy odkryją ten arkusz (skoroszyt ukryty):" ' 1
                oSht.range("A1").value = FMB()
                psEN = "This is only for technical reason of exiting Excel by closing Excel window." ' 2
                psPL = "To jest wyłącznie dla celów technicznych zamykania okna Excela. Działamy normalnie dalej." ' 2
                oSht.range("A2").value = FMB()
                psEN = "It contains no macro, no hidden activity. Leave this workbook hidden for better Excel&{{pv1}} work." ' 3
                psPL = "Ten skoroszyt nie zawiera makr ani nie ma żadnej ukrytej akcji. Pozostaw ten skoroszyt jako ukryty dla lepszej pracy Excela i {{pv1}}." ' 3
                oSht.range("A3").value = FMB()
                psEN = "Info only"
                psPL = "Informacja"
                oSht.name = FMB()
                oSht = Nothing
                ' Criptically name of workbook, to NOT show guest in the taskbar while Excel works hidden
                psEN = "LeaveThisWorkbookHidden"
                psPL = "PozostawTenSkoroszytOtwarty"
                .ActiveWindow.Caption = FMB() ' Criptically name of widow, NOT show guest in the taskbar while Excel works hidden
                .ActiveWindow.Visible = False
                ' Marking it saved keeps Excel from asking to save this workbook when it closes.
                oWbk.Saved = True
            End With
        End If
        ic = 30
        On Error Resume Next
        psEvsaNiaProgramFolder = poExcelApp.ThisWorkbook.Path
        ic = 40
        ' If reading ActiveSheet raises an error, the handler adds a workbook and resumes at the
        ' next line, so the steps below have a workbook to work on.
        On Error GoTo lPStartSelbezaError
        Dim oWbk0 = poExcelApp.ActiveSheet
        If IsNothing(oWbk0) Then
            poExcelApp.Workbooks.Add()
        End If
        ic = 50
        psStartAddInName = poExcelApp.ThisWorkbook.FullName

        ic = 60
        pv1 = psApplSelbezaName
        pv2 = piDemo
        ' This is the share of commands that still run. For example, piDemo of 10 gives 1 - 0.1 =
        ' 0.9, formatted as "90%".
        pv3 = Format(1 - 1 / piDemo, "00%")
        psEN = _
            "{{pv1}} is a DEMO now." & _
            "{{/}}{{/}}It means (statistically): EVERY 1/{{pv2}} command/function will not execute" & _
            ". Functions will return the text value '#DEMO'.{{/}}No other actions nor restrictions. {{/}}{{/}}Keep it working to save {{pv3}} of {{pv1}} power!" ' 11
        psPL = _
            "{{pv1}} jest teraz wersją DEMO.{{/}}{{/}}To oznacza (statystycznie): KAŻDA 1/{{pv2}} komenda/funkcja nie zostaje poprawnie wykonana" & _
            ". Funkcje zwracają tekstową wartość '#DEMO'.{{/}}Nie ma żadnych innych ukrytych działań. {{/}}{{/}}Pracuj normalnie dalej, aby nadal wykorzystywać {{pv3}} funkcjonalności {{pv1}}!" ' 11
        psDemoInfoText = FMB()

        ' From here, any runtime error, including a failed lookup or an unparsable date, ends in
        ' the unregistered-user welcome message and the DEMO name.
        On Error GoTo lDemoOtherwise

        ic = 70
        psUserEmail = ""

        ' The result is judged by its first and last characters. A leading "#" means no file or no
        ' address, a trailing "#" marks an old registered entry, and anything else is checked
        ' online as an e-mail address.
        psUserEmail = FGetDataText(sUserDataFile, "", "", "", "") 'Get TISelbeza Key File from user profile
        If Left(psUserEmail, 1) = "#" Then
            ' No user file, No email address = Guest
            psUserEmail = "'Guest'"
            GoTo lDemoOtherwise
        ElseIf Right(psUserEmail, 1) = "#" Or False Then
            psUserEmail = Left(psUserEmail, Len(psUserEmail) - 1) ' Using old infor to generate DEMO text
            piDemo = 0 ' No DEMO for old registered users
            pbDemo = False ' Old entry Version 1.0.x.x, if cannot check for some reason
        Else
            poExpired = FGetDataText("http://licensing.example/script/Licences.txt", "", psUserEmail & ";.{10}", _
                                     psUserEmail & ";", "") ' OBSOLETE
            ' The lookup matches "email;" followed by ten characters. Only a result exactly ten
            ' characters long replaces psExpired; otherwise the date check uses whatever psExpired
            ' already held.
            psExpiredNew = FGetDataText("http://licensing.example/script/LicenceCheckTest.php", "", psUserEmail & ";.{10}", psUserEmail & ";(:) \s(:)", "")

            If Len(psExpiredNew) = 10 Then
                psExpired = psExpiredNew
            End If

            ic = 80
            dateTimeNow = DateTime.Now
            ' DateValue gives midnight of the expiry day. Text it cannot parse raises an error,
            ' which jumps to lDemoOtherwise.
            dateTimeExpired = DateValue(psExpired) ' NO time but 00:00:00
            pv1 = psExpired
            pv2 = psDemoInfoText
            ' There are three bands after expiry. More than eight days past: a notice and DEMO
            ' naming, with piDemo and pbDemo left as they were. Between one and eight days past:
            ' piDemo becomes 0, a renewal notice shows and the shop page opens. Otherwise: full
            ' use. For example, expiry three days ago lands in the middle band, and ten days ago
            ' in the first.
            If dateTimeNow > dateTimeExpired.AddDays(8) Then
                psEN = "The licence of {{psApplSelbezaName}} has expired on {{pv1}}." & _
                    "{{/}}{{/}}{{pv2}}" ' 12' INFO
                psPL = "Licencja {{psApplSelbezaName}} wygasła {{pv1}}." & _
                    "{{/}}{{/}}{{pv2}}" ' 12' INFO
                MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName & " (C) SELBEZA 2016+")
                psApplSelbezaNameDemo = psApplSelbezaName & " (DEMO)"
            ElseIf dateTimeNow > dateTimeExpired.AddDays(1) Then
                psEN = "The licence of {{psApplSelbezaName}} has expired on {{pv1}}." & _
                    "{{/}}{{/}}{{pv2}}But, fortunatelly, you have AN EXTRA WEEK of free {{psApplSelbezaName}} for complete your current tasks." & _
                    "{{/}}Renew the licence!" ' 12' INFO 2
                psPL = "Licencja {{psApplSelbezaName}} wygasła {{pv1}}." & _
                    "{{/}}{{/}}{{pv2}}Masz jeszcze dodatkowy tydzień pełnego użycia {{psApplSelbezaName}} aby skończyć bieżące działania." & _
                    "{{/}}Odnów licencję!" ' 12' INFO 2
                MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName & " (C) SELBEZA 2016+")
                piDemo = 0 ' Can use all function as material
                PGoToUrl("http://shop.example/produkt/licencja-script", "")
            Else
                piDemo = 0 ' Can use all function as material
                pbDemo = False
            End If
        End If

        ic = 90
        Dim bGotIniFile As Boolean = True
        Dim bGotDatabase As Boolean = True

        ' FOdczytPlikuIni runs for its effect on psLanguage, psAlwaysManual, psEvsaNiaDB and
        ' ptTableOfParameters. The value tested below comes from FSetEvsaNiaDB.
        bGotDatabase = FOdczytPlikuIni() ' Returns False if no EvsaNia.ON file, if .ini file is empty or no EvsaNiaDB found
        ' FSetEvsaNiaDB returns 1 whenever it completes, which converts to True, so the path below
        ' is set each time it returns.
        bGotDatabase = FSetEvsaNiaDB() ' Returns False if no EvsaNiaDB file or a problem loading it or updating listObjects

        If bGotDatabase = True Then
            psEvsaNiaDB = psEvsaNiaDocumentsFolder & "\EvsaNiaDb.xlsx"
        End If 'else see FOdczytPlikuIni

        Dim bContinue As Boolean = True

        ' After the add-ons open, psAlwaysManual, read from the ini file by FOdczytPlikuIni, is
        ' checked; the value "1" switches Excel to manual calculation.
        POpenAddOns()

        ' Ustawienia
        ' READY-TO-GO against erors in operating on cells
        If psAlwaysManual = "1" Then PSetCalculationManual()

        ' Skips the three handler blocks so a normal start goes straight to the final menu and
        ' screen setup.
        GoTo lAfterNoUserFile

' Reached on failures at steps 10 and 20. It shows the step code and still runs the final setup at
' lAfterNoUserFile.
lError:
        MsgBox("#0SA(" & CStr(ic) & "):" & Err.Description, MsgBoxStyle.Critical, psApplSelbezaName)
        GoTo lAfterNoUserFile

lPStartSelbezaError:

        ' Covers an Excel instance started with no workbook. Resume Next continues right after the
        ' line that failed.
        poExcelApp.Workbooks.Add() 'for an empty Excel app running at start
        Resume Next

' Reached by GoTo for guests and by errors after step 70. It falls through to lAfterNoUserFile, so
' the ini, parameters and add-on steps are skipped on this route.
lDemoOtherwise:
        pv1 = psApplSelbezaName
        pv2 = psUserEmail
        pv3 = psDemoInfoText
        psEN = "Welcome to {{pv1}}!{{/}}{{/}}{{pv2}} is not a registered user. {{/}}(...or cannot be verified - test your internet connection){{/}}{{/}}{{pv3}}" ' 8
        psPL = "Witamy w {{pv1}}!{{/}}{{/}}{{pv2}} nie jest zarejestrowanym użytkownikiem. {{/}}(...lub nie może zostać poprawnie zweryfikowany - sprawdź połączenie internetowe){{/}}{{/}}{{pv3}}" ' 8
        MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName & " (C) SELBEZA 2016+")
        psApplSelbezaNameDemo = psApplSelbezaName & " (DEMO)"

' Each of the three routes above ends here. Setting StatusBar to False hands the status bar back
' to Excel's own text.
lAfterNoUserFile:

        PContextMenuAdd()
        poExcelApp.ScreenUpdating = True
        poExcelApp.StatusBar = False

    End Sub
    '########################################################################################################

    Sub PEndSelbeza()
        ''Ending Sub for TISelbeza
        ''===========================================================================================================

        poEvsaNiaWorksheet = Nothing
        ' Global object references are released before the workbooks are closed and Excel quits.
        poCurrentInputBoxText = Nothing
        poExpired = Nothing
        poForeignLibraryTable = Nothing
        poMyTimer = Nothing
        poSampleObj = Nothing

        ' poHiddenWbk is set in PStartSelbeza's branch for Excel version 15 or higher. False
        ' closes it without saving.
        poHiddenWbk.Close(False)
        poHiddenWbk = Nothing

        If poEvsaNiaWorksheet IsNot Nothing AndAlso Not IsError(poEvsaNiaWorksheet.name) Then MsgBox(2)

        ' CLOSE ALL OPENED WORKBOOKS
        Dim oWb As Object
        Dim oClosed As Object
        ' Close is called on each open workbook with no arguments, so Excel may ask about unsaved
        ' changes before Quit.
        For Each oWb In poExcelApp.Workbooks
            oClosed = oWb.close
        Next
        oWb = Nothing

        poExcelApp.Quit()

    End Sub

    ''' <summary>
    ''' Reads three ini settings, then fills ptTableOfParameters. It returns 1 when the
    ''' documents-folder parameters sheet was read and 2 after falling back to the example workbook.
    ''' It returns 0 when table setup raised an error, and Nothing when the ini reads raised one,
    ''' with psEvsaNiaDB set to "#".
    ''' </summary>
    Function FOdczytPlikuIni()

        Dim oDataArr As Object
        Dim i As Integer
        Dim j As Integer
        Dim bEvsaNiaDBexternally As Boolean = True

        On Error GoTo lError

        ' Each key is searched from "Key=" to the line end. A result starting with "#" is treated
        ' below as a missing ini file.
        psEvsaNiaDB = FGetDataText(psEvsaNiaDocumentsFolder & "\EvsaNia.ini", "", _
            "EvsaNiaDB=.*\r?", _
            "EvsaNiaDB= \r", "")

        psLanguage = FGetDataText(psEvsaNiaDocumentsFolder & "\EvsaNia.ini", "", _
            "InterfaceLanguage=.*\r?", _
            "InterfaceLanguage= \r", "")

        psAlwaysManual = FGetDataText(psEvsaNiaDocumentsFolder & "\EvsaNia.ini", "", _
            "AlwaysManual=.*\r?", _
            "AlwaysManual= \r", "")

        ' From here, errors show the parameters-table message and the function returns 0.
        On Error GoTo lErr2

        If Left(psEvsaNiaDB, 1) = "#" Then ' no INI file
            pv1 = psApplSelbezaName
            psEN = "No EvsaNia.ini file in the {{pv1}} documents folder. " & _
                "{{/}}{{/}}Try to find EvsaNia(example).ini file in folder ...\UserDocs\EvsaNia and change its name as above. " & _
                "{{/}}{{pv1}} works normally except INI-specified functionality. " & _
                "{{/}}See documentation." ' #Error 1
            psPL = "Brak pliku EvsaNia.ini w folderze dokumentów {{pv1}}. " & _
                "{{/}}{{/}}Odszukaj plik EvsaNia(example).ini w folderze ...\Dokumenty\EvsaNia i zmień mu nazwę, jak wyżej. " & _
                "{{/}}{{pv1}} działa normalnie, oprócz funkcjonalności, sterowanej plikiem INI. " & _
                "{{/}}Patrz: dokumentacja." ' 01' ERROR
            MsgBox(FMB(), MsgBoxStyle.Exclamation, psApplSelbezaName)

        Else 'Preparing the TableOfParameters for the TISelbeza_FReadParameter function


            ' A value starting with "\" is taken as relative to the documents folder. For example,
            ' "\Data\Db.xlsx" becomes the documents folder & "\EvsaNia\Data\Db.xlsx".
            If Left(psEvsaNiaDB, 1) = "\" Then
                psEvsaNiaDB = psEvsaNiaDocumentsFolder & psEvsaNiaDB
            End If

            ' An empty setting, or a read below that gives no array, falls back to the example
            ' workbook in the program folder.
            If psEvsaNiaDB = "" Then GoTo lErr1 ' Go to take the file from the installation folder

            If bEvsaNiaDBexternally Then
                ' With bEvsaNiaDBexternally True, rows come from range A1:B200 of tParameters in
                ' EvsaNiaDb.xlsx in the documents folder, not from the file named in the ini.
                oDataArr = AFnExternalFileData(psEvsaNiaDocumentsFolder, "EvsaNiaDb.xlsx", "tParameters", "A1:B200")
            Else
                oDataArr = FGetDataOdbcNetOK(psEvsaNiaDB, "SELECT DISTINCT ParName, ParValue " & vbCrLf & _
                                     "                                                     FROM [tParameters$] " & vbCrLf & _
                                     "                                                     WHERE ParName IS NOT NULL AND ParValue IS NOT NULL")
            End If
            If IsArray(oDataArr) Then
                ' True counts as -1 in arithmetic, so the table is one smaller in each dimension
                ' and every cell shifts up and left. For a 1-based 200x2 source, oDataArr(1,1)
                ' lands in ptTableOfParameters(0,0), and the table spans 0..199 by 0..1.
                ReDim ptTableOfParameters(UBound(oDataArr, 1) + bEvsaNiaDBexternally, UBound(oDataArr, 2) + bEvsaNiaDBexternally)
                For i = LBound(oDataArr, 1) To UBound(oDataArr, 1)
                    For j = LBound(oDataArr, 2) To UBound(oDataArr, 2)
                        ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally) = oDataArr(i, j)
                        ' A length of exactly 255 is taken as a value cut at that limit. The user
                        ' is told, and copying carries on.
                        If Len(ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally)) = 255 Then
                            pv1 = ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally)
                            psEN = "The parameter name or its value of {{pv1}}" & _
                                "{{/}}is probably too long (over 255 chars). Check it with =AFnVAR() (old:=GETVAR) function." ' 01' ERROR
                            psPL = "Nazwa lub wartość parametru {{pv1}}" & _
                                "{{/}}jest prawdopodobnie za długa (powyżej 255 znaków). Sprawdź to funkcją =AFnVAR() (poprz:=GETVAR)." ' 01' ERROR
                            MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName)
                        End If
                    Next
                Next
            Else
                GoTo lErr1
            End If
            Return 1
        End If

lErr1:
        ' The fallback result is stored exactly as the ODBC query returns it, without the index
        ' shift used above.
        psEvsaNiaDB = psEvsaNiaProgramFolder & "\EvsaNiaDB_Example.xlsx"

        ptTableOfParameters = FGetDataOdbcNetOK(psEvsaNiaDB, "SELECT DISTINCT ParName, ParValue " & vbCrLf & _
                                "                                                 FROM [tParameters$] " & vbCrLf & _
                                "                                                 WHERE ParName IS NOT NULL AND ParValue IS NOT NULL")
        Return 2

lError:
        ' Marks the database path as missing. Exit Function leaves the return value unset, so the
        ' result is Nothing.
        psEvsaNiaDB = "#" ' No INI file
        Exit Function
lErr2:
        psEN = "Something went wrong while setting up the parameters table.{{/}}{{/}}Ignore this error or fix it following instructions to deactivate the 'EvsaNiaDB=' parameter in EvsaNiaDB.ini file{{/}}Error description: " ' 08' ERROR (parsing GetNextName)
        psPL = "Coś poszło nie tak podczas wgrywania tablicy parametrów.{{/}}{{/}}Zignoruj ten błąd lub go napraw, zgodnie z instrukcją, jak deaktywować parametr 'EvsaNiaDB=' w pliku EvsaNiaDB.ini{{/}}Opis błędu: " ' 08' ERROR (parsing GetNextName)
        MsgBox(FMB() & Err.Description, MsgBoxStyle.Exclamation, psApplSelbezaName)

        Return 0

    End Function

    ''' <summary>
    ''' Repeats the documents-folder load without reading the ini, replacing ptTableOfParameters
    ''' only when the read returns an array. It then points psEvsaNiaDB at that workbook and returns
    ''' 1 either way. With no handler here, a runtime error goes to the caller's active handler.
    ''' </summary>
    Function FSetEvsaNiaDB()

        Dim oArr As Object
        Dim i As Integer
        Dim j As Integer
        Dim bEvsaNiaDBexternally As Boolean = True

        oArr = AFnExternalFileData(psEvsaNiaDocumentsFolder, "EvsaNiaDb.xlsx", "tParameters", "A1:B200")
        If IsArray(oArr) Then
            ' Same -1 shift as in FOdczytPlikuIni: source (i, j) is stored at (i-1, j-1).
            ReDim ptTableOfParameters(UBound(oArr, 1) + bEvsaNiaDBexternally, UBound(oArr, 2) + bEvsaNiaDBexternally)
            For i = LBound(oArr, 1) To UBound(oArr, 1)
                For j = LBound(oArr, 2) To UBound(oArr, 2)
                    ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally) = oArr(i, j)
                    If Len(ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally)) = 255 Then
                        pv1 = ptTableOfParameters(i + bEvsaNiaDBexternally, j + bEvsaNiaDBexternally)
                        psEN = "The parameter name or its value of {{pv1}}" & _
                            "{{/}}is probably too long (over 255 chars). Check it with =AFnVAR() (old:=GETVAR) function." ' 01' ERROR
                        psPL = "Nazwa lub wartość parametru {{pv1}}" & _
                            "{{/}}jest prawdopodobnie za długa (powyżej 255 znaków). Sprawdź to funkcją =AFnVAR() (poprz:=GETVAR)." ' 01' ERROR
                        MsgBox(FMB(), MsgBoxStyle.Information, psApplSelbezaName)
                    End If
                Next
            Next
        End If

        psEvsaNiaDB = psEvsaNiaDocumentsFolder & "\EvsaNiaDb.xlsx"

        Return 1

    End Function

    Sub POpenAddOns()

        Dim sFolderPath As String
        Dim oAddOnFileArray As Object = ""
        Dim sFile

        On Error GoTo lError

        ' Create an array of file names * For the whole add-ons (only file with no DEM or DEV extensions)
        sFolderPath = psEvsaNiaDocumentsFolder & "\AddOns" ' an existing directory => AddOns

        ' Lists the .xlam files in the AddOns subfolder of the documents folder.
        oAddOnFileArray = FGetDataFso(sFolderPath, ".xlam")

        For Each sFile In oAddOnFileArray
            If InStr(1, sFile, ".xlam") > 0 Then
                ' Only names starting with "AF_" open, and "~" names are skipped. For example,
                ' "AF_Tools.xlam" opens, while "~AF_Tools.xlam" and "Tools.xlam" do not.
                If Left(sFile, 1) <> "~" And Left(sFile, 3) = "AF_" Then
                    poExcelApp.Workbooks.Open(sFolderPath & "\" & sFile)
                End If
            End If
        Next

        Exit Sub

' Any error, such as a missing folder, ends the loop, so the remaining add-ons stay closed.
lError:
        psEN = "Error while loading add-ons{{/}}{{/}}Error description: " ' 05' ERROR
        psPL = "Błąd podczas ładowania dodatków Add-On{{/}}{{/}}Opis błędu: " ' 05' ERROR
        MsgBox(FMB() & Err.Description, MsgBoxStyle.Exclamation, psApplSelbezaName)
    End Sub

    '########################################################################################################

#End Region

#Region "Menu Commands"

    ''' <summary>
    ''' Called at startup when the ini sets AlwaysManual=1. Turning off CalculateBeforeSave also
    ''' stops saving from forcing a recalculation.
    ''' </summary>
    Sub PSetCalculationManual()
        'To set Excel to manual cscalculation
        With poExcelApp
            .Calculation = XlCalculation.xlCalculationManual
            .CalculateBeforeSave = False
        End With
    End Sub
#End Region

End Module
