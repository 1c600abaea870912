''' <summary>
''' Publishes the active workbook as exported copies: PPublication reads its settings from the
''' "#afproperties#" sheet through GetSheetPropertyValue, saves the source and makes sure no
''' workbook with the target name is open. It then deletes the properties sheet, freezes "AFN"
''' formulas into values, and writes PDF, an .xlsx mirror, ODS and HTM files as the format list
''' asks, finally uploading the .htm with FFileUpload. Each SaveAs renames the open workbook in
''' place, so later exports act on the copy and the source is reopened from disk at the end. Message
''' text goes into psEN and psPL just before each FMB call.
''' </summary>
Module mPublication
    Public Sub PPublication()
        On Error Resume Next
        ' Untyped, so these are late-bound Objects and members such as name or UsedRange are
        ' resolved at run time.
        Dim lpoXlWbk, _
            lpoSht, _
            lpoCell 'XL objects
        Dim lsPath, lsFullName, lsName, lsNoAlerts, lsPublicationSuffix, lsXlsxName, lsFullXlsxName, lsActiveXlSheetName As String
        Dim lsPublicationFtpServer, lsPublicationFtpFolder, lsPublicationFtpUid, lsPublicationFtpPwd As String
        Dim lsPublicationFormatList As String
        Dim lsHtmlIndexName, lsLocalHtmlFullName, lsFtpHtmlFullName, lsHtmlBinFtpParm, lsSelbezaFtpResult, lsResultList As String
        Dim lsSuffixLessName As String
        Const lsPublicationSuffixConst As String = "_mirror"
        lsResultList = ""
        'Get file properties
        lsPath = poExcelApp.ActiveWorkbook.Path
        lsFullName = poExcelApp.ActiveWorkbook.FullName
        lsName = poExcelApp.ActiveWorkbook.Name
        ' From here until the target check, any error jumps to LError, which reopens the source
        ' file.
        On Error GoTo LError
        'Get publication parameters
        lsNoAlerts = GetSheetPropertyValue("afpPublicationNoAlerts", lsName)
        lsPublicationSuffix = GetSheetPropertyValue("afpPublicationSuffix", lsName)
        lsHtmlIndexName = GetSheetPropertyValue("afpPublicationFixedFullName", lsName)
        lsPublicationFtpServer = GetSheetPropertyValue("afpPublicationFtpServer", lsName)
        lsPublicationFtpFolder = GetSheetPropertyValue("afpPublicationFtpFolder", lsName)
        lsPublicationFtpUid = GetSheetPropertyValue("afpPublicationFtpUid", lsName)
        lsPublicationFtpPwd = GetSheetPropertyValue("afpPublicationFtpPwd", lsName)
        lsPublicationFormatList = GetSheetPropertyValue("afpPublicationFormatList", lsName)
        'Default suffix
        If Len(lsPublicationSuffix) = 0 Or Left(lsPublicationSuffix, 1) = "#" Then lsPublicationSuffix = lsPublicationSuffixConst
        'Confirmation
        If lsNoAlerts <> "1" Then
            psEN = "Start publication. Continue?"
            psPL = "Rozpoczynam publikację. Kontynuować?"
            If MsgBox(FMB, vbQuestion + vbYesNo, psApplSelbezaName) = vbNo Then GoTo LExit
        End If
        'Settings
        poExcelApp.StatusBar = "Settings"
        poExcelApp.Application.ScreenUpdating = False
        poExcelApp.Application.DisplayAlerts = False
        ' The source is saved here because later it is only renamed by SaveAs and closed without
        ' saving, then reopened from this saved state.
        poExcelApp.ActiveWorkbook.Save()
        ' Drops the last extension: "Budget.v2.xlsm" gives "Budget.v2"; a name with no dot makes
        ' Left fail and goes to LError.
        lsSuffixLessName = Left(lsName, InStrRev(lsName, ".") - 1)
        'Check if file is already a publication
        If Right(UCase(lsSuffixLessName), Len(lsPublicationSuffix)) = UCase(lsPublicationSuffix) Then
            psEN = "The file name suggests this file is already a publication. Continue?"
            psPL = "Nazwa pliku sugeruje, że ten plik sam jest już publikacją. Kontynuować?"
            If MsgBox(FMB, vbYesNo, psApplSelbezaName) = vbNo Then GoTo LExit
        End If
        ' Example: "Budget.xlsm" with "_mirror" gives "Budget_mirror.xlsx".
        lsXlsxName = lsSuffixLessName + lsPublicationSuffix + ".xlsx"
        lsFullXlsxName = lsPath + "\" + lsXlsxName
        lsActiveXlSheetName = poExcelApp.ActiveSheet.Name
        'Checkind target file
        Dim lbError As Boolean = False
        ' If no workbook of that name is open the lookup raises, LModworksXLSX sets lbError and
        ' execution resumes at the If, so lbError still False means a clashing workbook is open.
        On Error GoTo LModworksXLSX 'MODWORKS error point
        lpoXlWbk = poExcelApp.Workbooks(lsXlsxName)
        If Not lbError Then
            psEN = "This open workbook makes the publication impossible: "
            psPL = "Ten otwarty skoroszyt uniemożliwia działanie publikacji: "
            MsgBox(FMB() + lsXlsxName, vbCritical, "EvsaNia")
            poExcelApp.Workbooks(lsXlsxName).Activate()
            GoTo LExit
        End If
        'Continue publication
        On Error GoTo LError
        poExcelApp.StatusBar = "Start"
        poExcelApp.Workbooks(lsName).Sheets(1).Activate()
        'Reformulation of formulas and deleting #afproperties#
        poExcelApp.Workbooks(lsName).Save() 'Safety save
        For Each lpoSht In poExcelApp.Workbooks(lsName).Worksheets
            Select Case UCase(lpoSht.name)
                Case "#AFPROPERTIES#"
                    ' No prompt appears because DisplayAlerts was switched off above.
                    lpoSht.delete()
                Case Else
                    For Each lpoCell In lpoSht.UsedRange.Cells
                        ' A constant has Formula equal to Value and is left alone; a formula
                        ' mentioning "AFN" is replaced by its current result.
                        If InStr(1, UCase(lpoCell.Formula), "AFN") > 0 And CStr(lpoCell.Formula) <> CStr(lpoCell.value) Then lpoCell.Value = lpoCell.Value
                    Next lpoCell
            End Select
        Next lpoSht
        '#PDF
        If InStr(1, lsPublicationFormatList, "PDF") > 0 Then
            poExcelApp.StatusBar = "PDF wbk"
            lsFtpHtmlFullName = lsPath + "\" + lsSuffixLessName + lsPublicationSuffix + ".pdf"
            ' Quality 0 is standard, document properties are included, print areas are respected
            ' and the PDF is not opened afterwards.
            poExcelApp.Workbooks(lsName).ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, lsFtpHtmlFullName, 0, True, False, , , False)

            lsResultList = lsResultList + vbCr + vbCr + "PDF: " + vbCr + lsFtpHtmlFullName
        End If
        '#XLSX mirror
        poExcelApp.StatusBar = "XLSX (mirror)"
        If lsFullName = lsFullXlsxName Then lsFullXlsxName = Replace(lsFullXlsxName, ".xlsx", "_mirror.xlsx")
        lsFtpHtmlFullName = lsFullXlsxName
        ' 51 is the .xlsx format; after SaveAs the open workbook is the mirror, reachable as
        ' Workbooks(lsXlsxName).
        poExcelApp.Workbooks(lsName).SaveAs(lsFullXlsxName, 51)

        lsResultList = lsResultList + vbCr + vbCr + "XLSX (mirror): " + vbCr + lsFtpHtmlFullName

        '#ODS
        On Error GoTo LWrongName
        If InStr(1, lsPublicationFormatList, "ODS") > 0 Then
            poExcelApp.StatusBar = "ODS"
            lsFtpHtmlFullName = lsPath + "\" + lsSuffixLessName + lsPublicationSuffix + ".ods"
            ' 60 is the ODS format; this renames the open workbook again, hence the close and
            ' reopen of the mirror below.
            poExcelApp.Workbooks(lsXlsxName).SaveAs(lsFtpHtmlFullName, 60)

            lsResultList = lsResultList + vbCr + vbCr + "ODS: " + vbCr + lsFtpHtmlFullName
        End If
        'Switch to WEB CONTENT file
        On Error Resume Next
        ' Errors on close are ignored.
        poExcelApp.ActiveWorkbook.Close()
        On Error GoTo LWrongName
        poExcelApp.Workbooks.Open(lsFullXlsxName)
        '#HTM
        If InStr(1, lsPublicationFormatList, "HTM") > 0 Or _
            InStr(1, lsPublicationFormatList, "FTP") > 0 Then
            poExcelApp.StatusBar = "HTM"
            lsFtpHtmlFullName = lsPath + "\" + lsSuffixLessName + lsPublicationSuffix + ".htm"
            If lsHtmlIndexName = "index.htm" Then lsFtpHtmlFullName = lsPath + "\" + "index.htm"
            ' 44 is the HTML format.
            poExcelApp.Workbooks(lsXlsxName).SaveAs(lsFtpHtmlFullName, 44, , , False)

            lsResultList = lsResultList + vbCr + vbCr + "HTM: " + vbCr + lsFtpHtmlFullName
        End If

        'Publication part 2

        poExcelApp.ScreenUpdating = True
        poExcelApp.DisplayAlerts = True
        'Switch back to source file
        poExcelApp.ActiveWorkbook.Close(False)
        poExcelApp.Workbooks.Open(lsFullName)
        '#FTP
        If InStr(1, lsPublicationFormatList, "FTP") > 0 Then
            poExcelApp.StatusBar = "FTP..."
            Dim lsSelbezaFtpHtmlFullName, lsSelbezaFtpHtmlNameExtract, lsSelbezaFtpHtmlUsrString As String
            lsSelbezaFtpHtmlFullName = lsPath + "\" + lsSuffixLessName + lsPublicationSuffix + ".htm"
            ' Remote path joins folder and file with "/", e.g. "pub/Budget_mirror.htm".
            lsSelbezaFtpHtmlNameExtract = lsPublicationFtpFolder & "/" & lsSuffixLessName & lsPublicationSuffix & ".htm"
            lsFtpHtmlFullName = lsSelbezaFtpHtmlNameExtract
            lsSelbezaFtpHtmlUsrString = "ftp=" + lsPublicationFtpServer + _
                            ";uid=" + lsPublicationFtpUid + _
                            ";pwd=" + lsPublicationFtpPwd
            lsSelbezaFtpResult = FFileUpload(lsSelbezaFtpHtmlFullName, lsSelbezaFtpHtmlNameExtract, lsSelbezaFtpHtmlUsrString)
            ' The report then shows the "#FFU0:" error text in place of the remote path.
            If lsSelbezaFtpResult <> "OK" Then lsFtpHtmlFullName = lsSelbezaFtpResult ' the failure is listed instead

            lsResultList = lsResultList + vbCr + vbCr + "FTP: " + vbCr + lsFtpHtmlFullName
        End If
        'Final information
        If lsNoAlerts <> "1" Then
            psEN = "Ready." + "{{/}}" + "Published as:"
            psPL = "Gotowe." + "{{/}}" + "Opublikowano jako:"
            MsgBox(FMB() + lsResultList, vbInformation, psApplSelbezaName)
        End If
        GoTo LExit

' Reopens the source from disk so the user gets it back after a failure part-way through the
' exports.
LError: '#AFP0 Error handler
        poExcelApp.Workbooks.Open(lsFullName)
        MsgBox("#AFP0: " + Err.Description, vbCritical, psApplSelbezaName)
        GoTo LExit
LWrongName: '#AFP1 Error handler
        MsgBox("#AFP1: " + Err.Description, vbExclamation, psApplSelbezaName)
        Resume Next
LModworksXLSX:  'MODWORKS error point
        ' Marks that the lookup failed, i.e. no conflicting workbook is open.
        lbError = True
        Resume Next
LExit:  'Terminate
        ' Reached on every exit path; False hands the status bar back to Excel.
        poExcelApp.StatusBar = False
        poExcelApp.ScreenUpdating = True
        poExcelApp.DisplayAlerts = True
        lpoXlWbk = Nothing
        lpoSht = Nothing
        lpoCell = Nothing
    End Sub
    ''' <summary>
    ''' Scans column A of the used range on "#afproperties#" for the first cell starting with "AFP"
    ''' whose text matches the name case-insensitively and returns the cell to its right, e.g. A5
    ''' "afpPublicationSuffix" and B5 "_pub" give "_pub"; an empty B cell gives "".
    ''' </summary>
    Public Function GetSheetPropertyValue(strSheetPropertyName As String, strWbkName As String)
        On Error GoTo LError
        Dim loSheet, loCell
        Dim lsCell, lsValue As String

        loSheet = poExcelApp.Workbooks(strWbkName).Worksheets("#afproperties#")
        ' Set after the sheet lookup, so a missing sheet yields the error text instead of "#ND!".
        GetSheetPropertyValue = "#ND!"

        ' Intersect limits the scan to used cells of column A; if the used range misses column A
        ' the call fails and the error text is returned.
        For Each loCell In poExcelApp.Intersect(loSheet.Columns(1), loSheet.UsedRange).Cells
            lsCell = UCase(CStr(loCell.Value))
            If Left(lsCell, 3) = "AFP" Then
                If lsCell = UCase(strSheetPropertyName) Then
                    lsValue = loCell.Offset(0, 1).Value
                    If Len(lsValue) > 0 Then Return lsValue
                    Return ""
                End If
            End If
        Next

        GoTo LExit
LError: '#ND! Error handler
        ' Result starts with "#" so callers can tell it from a real value.
        GetSheetPropertyValue = "#" + Err.Description
LExit:
        loCell = Nothing
        loSheet = Nothing
    End Function

    ''' <summary>
    ''' Uploads the local file over FTP as lsRemoteName. lsFtpString holds "ftp=host;uid=user;pwd=password".
    ''' Returns "OK", or the error text starting with "#FFU0:".
    ''' </summary>
    Function FFileUpload(ByVal lsLocalFile As String, ByVal lsRemoteName As String, ByVal lsFtpString As String) As String
        On Error GoTo LError
        Dim loRequest As System.Net.FtpWebRequest
        loRequest = System.Net.WebRequest.Create("ftp://" & FGetParValue("ftp", lsFtpString, ";") & "/" & lsRemoteName)
        loRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile
        loRequest.Credentials = New System.Net.NetworkCredential(CStr(FGetParValue("uid", lsFtpString, ";")), CStr(FGetParValue("pwd", lsFtpString, ";")))
        ' The whole file is read into memory before the request stream is opened.
        Dim laBytes() As Byte = My.Computer.FileSystem.ReadAllBytes(lsLocalFile)
        Using loStream = loRequest.GetRequestStream()
            loStream.Write(laBytes, 0, laBytes.Length)
        End Using
        ' The upload completes only when the response is fetched; FTP errors from the write or
        ' here go to LError.
        loRequest.GetResponse().Close()
        Return "OK"
LError:
        Return "#FFU0:" & Err.Description
    End Function
End Module
