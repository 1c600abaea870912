' Gathers helper routines for an Excel add-in: fetching a web page, resolving named variables to
' text, choosing a save-format code, expanding short ODBC connection strings and writing text
' files. FGetVar and FCorrectTextVariable call each other, so text such as "{{ACTIVESHEET_NAME}}"
' is expanded key by key through FGetVar. Messages pass through the module-wide psEN and psPL,
' which each caller sets before calling FMB, because FMB reads them and picks one by psLanguage.
' FGetVar also reads and appends to psVariablesFromUser, so a value the user typed once is reused
' by later calls.
Imports System.Math
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography

Imports System.Xml.Serialization
Imports System.Web

Imports System.Data.OleDb

Partial Module mFunctions

    ''' <summary>
    ''' Downloads the resource at the given address with a blocking request and returns its whole
    ''' body as text. The Using block disposes both the reader and the response, and any network or
    ''' protocol error reaches the caller because nothing catches it here.
    ''' </summary>
    Public Function FGetHtml(adress As String) As String
        Dim html As String = ""

        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(adress)
        Using response As System.Net.WebResponse = request.GetResponse(), re As System.IO.StreamReader = New StreamReader(response.GetResponseStream())
            html = re.ReadToEnd()
        End Using

        Return html
    End Function

    ''' <summary>
    ''' Resolves a variable name to text. Every If below is tested in turn rather than as an
    ''' else-chain, so a later match replaces an earlier one. A value remembered in
    ''' psVariablesFromUser wins over all of them, and if nothing matched, the user is asked for the
    ''' value.
    ''' </summary>
    Public Function FGetVar(Optional ByVal WhatToGet As String = "") As String

        Dim sOut As String
        Dim s2 As String
        Dim sHelp As String
        Dim i As Integer
        Dim lbIsItHiddenPar As Boolean = False

        ' Until the Caller block, any runtime error jumps to L1, and the method returns "#FGV0:"
        ' with the error text instead of raising.
        On Error GoTo L1
        psEN = "#No value for the variable "
        psPL = "#Brak wartości dla zmiennej "
        ' This is the default result, kept when no branch below matches; its leading "#" is what
        ' later triggers the input prompt.
        sOut = FMB() & " '" & WhatToGet & "'."

        'Moody showing from variable
        If InStr(1, WhatToGet, "{{") > 0 And InStr(1, WhatToGet, "}}") > 0 Then
            ' Any name containing both brace pairs is treated as a template and expanded, which
            ' calls back into this function for each key.
            Return FCorrectTextVariable(WhatToGet)
        End If

        If UCase(WhatToGet) = "SAMPLE" Or UCase(WhatToGet) = "SAMPLES" Or UCase(WhatToGet) = "?" Then
            MsgBox("Samples (list of arguments):" & vbCr & vbCr & _
                   "active cell: " & vbCr & _
                   "ACTIVECELL_ADDRESS, ACTIVECELL_FONT_SIZE, ACTIVECELL_ROW, ACTIVECELL_COLUMN" & vbCr & vbCr & _
                   "ranges: " & vbCr & _
                   "SELECTION_ADDRESS, CALLER_ADDRESS, ACTIVESHEET_USEDRANGE_ADDRESS, CALLER_PARENT_ADDRESS" & vbCr & vbCr & _
                   "sheets: " & vbCr & _
                   "ACTIVESHEET_NAME, CALLER_PARENT_NAME" & vbCr & vbCr & _
                    "workbooks: " & vbCr & _
                   "ACTIVEWORKBOOK_NAME, ACTIVEWORKBOOK_PATH, ACTIVEWORKBOOK_DRIVE, ACTIVEWORKBOOK_FULLNAME, ACTIVEWORKBOOK_FULLNAMEURLENCODED, " & _
                       "(THISWORKBOOK=Caller.Parent.Parent=Caller function's worbook) THISWORKBOOK_PATH, THISWORKBOOK_DRIVE, THISWORKBOOK_NAME, THISWORKBOOK_FULLNAME, THISWORKBOOK_FULLNAMEURLENCODED" & vbCr & vbCr & _
                   "folders: " & vbCr & _
                   "CURRENTFOLDER, EVSANIAFOLDER, MYDOCUMENTSFOLDER, DESKTOPFOLDER, PROGRAMFILESFOLDER", MsgBoxStyle.Information, psApplSelbezaName)
            ' The warning has no leading "#", so asking for samples never falls through to the
            ' input prompt.
            psEN = "This function shows the message box when calculated!"
            psPL = "Uwaga! Ta funkcja wyświetla okienko 'Message Box' przy przeliczeniu!"
            sOut = FMB()
        End If

        If UCase(WhatToGet) = "ACTIVECELL_ADDRESS" Then
            sOut = poExcelApp.ActiveCell.Address()
        End If

        If UCase(WhatToGet) = "ACTIVECELL_FONT_SIZE" Then
            sOut = poExcelApp.ActiveCell.Font.Size
        End If

        If UCase(WhatToGet) = "ACTIVECELL_ROW" Then
            sOut = poExcelApp.ActiveCell.Row
        End If

        If UCase(WhatToGet) = "ACTIVECELL_COLUMN" Then
            sOut = poExcelApp.ActiveCell.Column
        End If

        If UCase(WhatToGet) = "SELECTION_ADDRESS" Then
            sOut = poExcelApp.Selection.Address()
        End If

        If UCase(WhatToGet) = "ACTIVESHEET_USEDRANGE_ADDRESS" Then
            sOut = poExcelApp.ActiveSheet.usedrange.Address()
        End If

        If UCase(WhatToGet) = "ACTIVESHEET_NAME" Then
            sOut = poExcelApp.ActiveSheet.Name
        End If

        If UCase(WhatToGet) = "ACTIVEWORKBOOK_NAME" Then
            sOut = poExcelApp.ActiveWorkbook.Name
        End If

        If UCase(WhatToGet) = "ACTIVEWORKBOOK_PATH" Then
            sOut = poExcelApp.ActiveWorkbook.Path
        End If

        If UCase(WhatToGet) = "ACTIVEWORKBOOK_DRIVE" Then
            ' Cuts the path after its drive colon: for "C:\Data", InStr finds ":\" at 2 and Left
            ' gives "C:"; a path without ":\" yields an empty string.
            sOut = Left(poExcelApp.ActiveWorkbook.Path, InStr(1, poExcelApp.ActiveWorkbook.Path, ":\"))
        End If

        If UCase(WhatToGet) = "ACTIVEWORKBOOK_FULLNAME" Then
            sOut = poExcelApp.ActiveWorkbook.FullName
        End If

        If UCase(WhatToGet) = "ACTIVEWORKBOOK_FULLNAMEURLENCODED" Then
            sOut = poExcelApp.ActiveWorkbook.FullNameURLEncoded
        End If

        'Os files
        If UCase(WhatToGet) = "CURRENTFOLDER" Then
            sOut = My.Computer.FileSystem.CurrentDirectory
        End If

        If UCase(WhatToGet) = "EVSANIAFOLDER" Then
            ' Looks up the add-in workbook by its fixed file name; if that workbook is not open,
            ' the error goes to L1.
            sOut = poExcelApp.Workbooks("EvsaNia.xlam").Path
        End If

        If UCase(WhatToGet) = "DESKTOPFOLDER" Then
            sOut = My.Computer.FileSystem.SpecialDirectories.Desktop
        End If

        If UCase(WhatToGet) = "PROGRAMFILESFOLDER" Then
            sOut = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        End If

        If UCase(WhatToGet) = "MYDOCUMENTSFOLDER" Then
            sOut = psMyDocumentsFolder
        End If

        If UCase(WhatToGet) = "EVSANIADOCUMENTSFOLDER" Then
            sOut = psEvsaNiaDocumentsFolder
        End If

        ' Object "Caller"
        On Error GoTo L0

        ' Caller is not valid in every context, so errors in these three branches go to L0, which
        ' returns a hint instead of the raw error text.
        If UCase(WhatToGet) = "CALLER_ADDRESS" Then
            sOut = poExcelApp.Caller.Address
        End If

        If UCase(WhatToGet) = "CALLER_PARENT_ADDRESS" Then
            sOut = poExcelApp.Caller.parent.usedrange.Address
        End If

        If UCase(WhatToGet) = "CALLER_PARENT_NAME" Then
            sOut = poExcelApp.Caller.parent.Name
        End If

        ' Restores the general handler for the rest of the method.
        On Error GoTo L1

        'Os variables
        If Left(UCase(WhatToGet), 8) = "ENVIRON:" Then
            ' Takes the text after the 8-character "ENVIRON:" prefix as the variable name, in its
            ' original case; an empty or unset variable leaves sOut unchanged.
            s2 = Environ(Mid(WhatToGet, 9))
            If s2 <> "" Then
                sOut = s2
            End If
        End If

        If UCase(WhatToGet) = "NEXTSTARTTIME" Then
            sOut = pvNextStartTime
        End If

        If UCase(WhatToGet) = "EVSANIAWORKSHEET" Then
            sOut = "[" & poEvsaNiaWorksheet.parent.name & _
                   "]" & _
                    poEvsaNiaWorksheet.name
        End If

        If UCase(WhatToGet) = "REGISTEREDTO" Then
            sOut = psUserEmail & " / " & _
                    psExpired
        End If

        If Not IsNothing(ptTableOfParameters) Then
            ' Rows from 1 up hold name/value pairs in columns 0 and 1, matched case-insensitively;
            ' row 0 is skipped and the first matching row wins.
            For i = 1 To UBound(ptTableOfParameters, 1)
                If UCase(ptTableOfParameters(i, 0)) = UCase(WhatToGet) Then
                    sOut = ptTableOfParameters(i, 1)
                    Exit For
                End If
            Next
        End If

        ' User params values
        If UCase(WhatToGet) = "#RESET#" Then
            ' "#RESET#" clears the remembered answers and returns a confirmation, discarding any
            ' value found above.
            psVariablesFromUser = ""
            psEN = "#User parameters list HAS BEEN RESET."
            psPL = "#Lista parametrów użytkownika została zresetowana."
            Return FMB()
        Else
            ' Looks the name up among the remembered answers separated by ";"; a non-empty hit is
            ' returned at once and overrides the built-in and table values.
            sHelp = FGetParValue(WhatToGet, psVariablesFromUser, ";")

            If sHelp <> "" Then
                Return sHelp
            Else
                If Left(sOut, 1) = "#" Then
                    ' A name ending in "!" or "!?" asks for a hidden entry.
                    If Right(WhatToGet, 1) = "!" Or Right(WhatToGet, 2) = "!?" Then
                        lbIsItHiddenPar = True
                    Else
                    End If

                    psEN = "Type a value for the " & IIf(lbIsItHiddenPar, "hidden ", "") & "user parameter:  "
                    psPL = "Wprowadź wartość " & IIf(lbIsItHiddenPar, "ukrytego ", "") & "parametru użytkownika:  "
                    PFormInputBoxShow(FMB() & vbCr & vbCr & WhatToGet, lbIsItHiddenPar, psApplSelbezaName)

                    ' When the input box left no string, the "#No value" message is returned.
                    If VarType(poCurrentInputBoxText) <> vbString Then
                        Return sOut
                    Else
                        ' Whitespace-only input is ignored, so the "#No value" message stays the
                        ' result.
                        If Replace(poCurrentInputBoxText, " ", "") <> "" Then
                            sOut = poCurrentInputBoxText

                            ' Names ending in "?" or "?!" are asked for every time; others are
                            ' appended as "; name=value" so the next call finds them. For example,
                            ' "pwd!" is hidden and remembered, while "pwd!?" is hidden and asked
                            ' for again.
                            If Right(WhatToGet, 1) <> "?" And Right(WhatToGet, 2) <> "?!" Then
                                'Wstawienie zmiennej użytkownika do kolekcji zmiennych:
                                psVariablesFromUser = psVariablesFromUser & "; " & WhatToGet & "=" & poCurrentInputBoxText
                            End If
                        End If
                    End If
                End If
            End If
        End If

        FGetVar = sOut
        Exit Function

' Reached only from errors in the Caller branches; returns the hint in the current language.
L0:
        psEN = "#FGV1: No 'Parent' nor 'Caller' object in this context. Use 'ActiveWorkbook', not 'ThisWorkbook'."
        psPL = "#FGV1: Obiekty 'Parent' and 'Caller' nie są obsługiwane w tym kontekście. Użyj 'ActiveWorkbook', zamiast 'ThisWorkbook'."
        FGetVar = FMB()
        Exit Function

L1:
        FGetVar = "#FGV0:" & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' Shows the Excel application's name in a message box.
    ''' </summary>
    Public Sub Okienko()
        MsgBox(poExcelApp.Name)
    End Sub


    ''' <summary>
    ''' Returns a save-format code. A non-empty lsFileFormat is converted with Val, so "56" gives 56
    ''' and non-numeric text gives 0. Otherwise the extension picks the code case-insensitively, and
    ''' an unlisted extension keeps the default 51; for example, "report.xlsb" ends in ".XLSB" and
    ''' yields 50.
    ''' </summary>
    Public Function FFileFormatType(ByVal lsFileName As String, _
                                    ByVal lsFileFormat As String)

        If lsFileFormat <> "" Then
            FFileFormatType = Val(lsFileFormat)
        Else
            FFileFormatType = 51
            If UCase(Right(lsFileName, 4)) = ".XLS" Then
                FFileFormatType = 56
            ElseIf UCase(Right(lsFileName, 4)) = ".CSV" Then
                FFileFormatType = 6
            ElseIf UCase(Right(lsFileName, 5)) = ".XLSX" Then
                FFileFormatType = 51
            ElseIf UCase(Right(lsFileName, 5)) = ".XLSB" Then
                FFileFormatType = 50
            ElseIf UCase(Right(lsFileName, 5)) = ".XLSM" Then
                FFileFormatType = 52
            End If
        End If

    End Function

    ''' <summary>
    ''' Expands each "{{key}}" in the text with FGetVar(key). Each pass searches from one past the
    ''' last "{{" found, finds the next "}}" after it, and replaces every occurrence of that marker
    ''' case-insensitively. For "Path={{ACTIVESHEET_NAME}}", "{{" is at 6 and "}}" at 24, so the key
    ''' length is 24-6-2=16; on a sheet named Data the result is "Path=Data". An empty key such as
    ''' "{{}}", or a marker without a closing "}}", is left in place.
    ''' </summary>
    Public Function FCorrectTextVariable(ByVal lsToCorrect As String)

        ' Defines parts of strings which should be marked with {{constant}} 
        Dim sKey As String

        Dim liOpenBraket As Integer = 0
        Dim liCloseBraket As Integer = 0
        While InStr(liOpenBraket + 1, lsToCorrect, "{{") <> 0
            liOpenBraket = InStr(liOpenBraket + 1, lsToCorrect, "{{")
            If liOpenBraket > 0 Then
                liCloseBraket = InStr(liOpenBraket + 1, lsToCorrect, "}}", CompareMethod.Text)
                If liCloseBraket > 0 Then
                    sKey = Mid(lsToCorrect, liOpenBraket + 2, liCloseBraket - liOpenBraket - 2)
                    If Len(sKey) > 0 Then
                        lsToCorrect = _
                            Replace(lsToCorrect, "{{" & sKey & "}}", FGetVar(sKey), , , CompareMethod.Text)
                    End If
                End If
            End If
        End While

        Return lsToCorrect

    End Function

    ''' <summary>
    ''' Returns psPL when psLanguage is "PL" and psEN otherwise, with placeholders filled. Callers
    ''' set both texts first; for example, with pv1 set to "3", "#Rows: {{pv1}}" becomes "#Rows: 3",
    ''' and "{{/}}" becomes a carriage return.
    ''' </summary>
    Public Function FMB() As String
        Dim liOpenBraket As Integer
        Dim liCloseBraket As Integer
        Dim sKey As String
        Dim lsToCorrect As String


        liOpenBraket = 0
        If psLanguage = "PL" Then
            lsToCorrect = psPL
        Else
            lsToCorrect = psEN
        End If

        ' The replacements run only once a "{{" with a non-empty key is found; text without
        ' markers is returned unchanged.
        While InStr(liOpenBraket + 1, lsToCorrect, "{{") <> 0

            liOpenBraket = InStr(liOpenBraket + 1, lsToCorrect, "{{")
            If liOpenBraket > 0 Then
                liCloseBraket = InStr(liOpenBraket + 1, lsToCorrect, "}}", CompareMethod.Text)
                If liCloseBraket > 0 Then
                    sKey = Mid(lsToCorrect, liOpenBraket + 2, liCloseBraket - liOpenBraket - 2)
                    If Len(sKey) > 0 Then
                        ' Only pv1 to pv5, psApplSelbezaName and "/" (a line break) are filled. Other
                        ' keys stay as written, and the search moves past them.
                        lsToCorrect = Replace(lsToCorrect, "{{pv1}}", pv1, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{pv2}}", pv2, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{pv3}}", pv3, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{pv4}}", pv4, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{pv5}}", pv5, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{psApplSelbezaName}}", psApplSelbezaName, , , CompareMethod.Text)
                        lsToCorrect = Replace(lsToCorrect, "{{/}}", vbCr, , , CompareMethod.Text)
                    End If
                End If
            End If
        End While

        Return lsToCorrect

    End Function

    ''' <summary>
    ''' Expands a short form into a full ODBC connection string. Text that already contains
    ''' "DRIVER=", "DSN=" or "PROVIDER=" anywhere, in any case, is kept as it is. Otherwise a prefix
    ''' such as "ACCDB=" is stripped and replaced by the matching driver text, so
    ''' "ACCDB=C:\db\a.accdb" keeps "C:\db\a.accdb" after "DBQ=". A bare path is matched by its
    ''' extension instead, and anything else is returned unchanged.
    ''' </summary>
    Public Function FCorrectShortConnString(ByVal lsCSCorrected As String, Optional ByVal lbPrefixForMsQuery As Boolean = False)

        If (InStr(lsCSCorrected, "DRIVER=", vbTextCompare) = 0) And _
           (InStr(lsCSCorrected, "DSN=", vbTextCompare) = 0) And _
           (InStr(lsCSCorrected, "PROVIDER=", vbTextCompare) = 0) Then
            If UCase(Left(lsCSCorrected, 5)) = "XLSX=" Or _
               UCase(Left(lsCSCorrected, 5)) = "XLSM=" Or _
               UCase(Left(lsCSCorrected, 5)) = "XLSB=" Then
                lsCSCorrected = _
                    "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};ReadOnly=0;UID=admin;DBQ=" & _
                    Mid(lsCSCorrected, 6)

            ElseIf UCase(Left(lsCSCorrected, 6)) = "ACCDB=" Then
                lsCSCorrected = _
                    "Driver={Microsoft Access Driver (*.mdb, *.accdb)};ReadOnly=0;UID=admin;DBQ=" & _
                    Mid(lsCSCorrected, 7)

            ElseIf UCase(Left(lsCSCorrected, 4)) = "XLS=" Then
                lsCSCorrected = _
                    "Driver={Microsoft Excel Driver (*.xls)};ReadOnly=False;DBQ=" & _
                    Mid(lsCSCorrected, 5)

            ElseIf UCase(Left(lsCSCorrected, 4)) = "MDB=" Then
                lsCSCorrected = _
                    "Driver={Microsoft Access Driver (*.mdb)};DBQ=" & _
                    Mid(lsCSCorrected, 5)

            Else
                ' With no prefix, the whole text is the file path and the extension chooses the
                ' driver; here ".xls" gets the same multi-format Excel driver as the newer
                ' extensions, unlike the "XLS=" prefix.
                If UCase(Right(lsCSCorrected, 4)) = ".MDB" Then
                    'Database
                    lsCSCorrected = _
                        "Driver={Microsoft Access Driver (*.mdb, *.accdb)};ReadOnly=0;UID=admin;DBQ=" & _
                        lsCSCorrected
                ElseIf UCase(Right(lsCSCorrected, 6)) = ".ACCDB" Then
                    'Database
                    lsCSCorrected = _
                        "Driver={Microsoft Access Driver (*.mdb, *.accdb)};ReadOnly=0;UID=admin;DBQ=" & _
                        lsCSCorrected
                ElseIf UCase(Right(lsCSCorrected, 4)) = ".XLS" Then
                    'Database
                    lsCSCorrected = _
                        "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};ReadOnly=0;UID=admin;DBQ=" & _
                        lsCSCorrected
                ElseIf UCase(Right(lsCSCorrected, 5)) = ".XLSX" Or _
                       UCase(Right(lsCSCorrected, 5)) = ".XLSM" Or _
                       UCase(Right(lsCSCorrected, 5)) = ".XLSB" Then
                    'Database
                    lsCSCorrected = _
                        "Driver={Microsoft Excel Driver (*.xls, *.xlsx, *.xlsm, *.xlsb)};ReadOnly=0;UID=admin;DBQ=" & _
                        lsCSCorrected
                End If
            End If
        End If

        FCorrectShortConnString = lsCSCorrected
        ' Callers that need the MS Query form get "ODBC;" in front of the final string.
        If lbPrefixForMsQuery Then
            FCorrectShortConnString = "ODBC;" & FCorrectShortConnString
        End If

    End Function

    ''' <summary>
    ''' Writes the text as one line of the file: "A" appends it, any other mode replaces the file.
    ''' </summary>
    Public Sub SaveToFile(ByVal lsFileName As String, ByVal lsText As String, Optional ByVal lsMode As String = "W")
        ' The append flag comes from a case-insensitive test, so "a" also appends; a line break is
        ' always added after the text.
        My.Computer.FileSystem.WriteAllText(lsFileName, lsText & vbCrLf, UCase(lsMode) = "A")
    End Sub

End Module
