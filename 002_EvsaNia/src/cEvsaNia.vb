Imports System.Runtime.InteropServices

''' <summary>
''' The class that EvsaNia.xlam creates: CreateObject("EvsaNia.EvsaNia"). Each member forwards to the
''' module that holds the job. It also holds the add-in workbook's macros that the modules call back
''' through poExcelApp.Run("'EvsaNia.xlam'!Name", ...).
''' </summary>
<ComVisible(True), ProgId("EvsaNia.EvsaNia")>
Public Class cEvsaNia

#Region "Add-in life and script"
    Public Sub PStartSelbeza()
        nGlobal.PStartSelbeza()
    End Sub

    Public Sub PEndSelbeza()
        nGlobal.PEndSelbeza()
    End Sub

    ''' <summary>
    ''' An omitted parameter list reaches mStartScript.PStartScript0 as the empty string, the same
    ''' default EvsaNiaOnTimeStart relies on when Excel runs PStartScript0 with no arguments.
    ''' </summary>
    Public Sub PStartScript0(Optional ByVal lsParameters As String = "")
        mStartScript.PStartScript0(lsParameters)
    End Sub
#End Region

#Region "Worksheet functions"
    Public Function FGetExcelValue(ByVal lsWbkName As String, ByVal lsShtName As String, ByVal lsRngAddr As String) As Object
        Return mExcelObjects.FGetExcelValue(lsWbkName, lsShtName, lsRngAddr)
    End Function

    Public Function FGetDataOdbcNetOK(ByVal lsConnStr As String, ByVal lsQueryText As String) As Object
        Return mSql.FGetDataOdbcNetOK(lsConnStr, lsQueryText)
    End Function

    Public Function FGetDataOdbcNet(ByVal lsConnStr As String, ByVal lsQueryText As String) As Object
        Return mSql.FGetDataOdbcNet(lsConnStr, lsQueryText)
    End Function

    Public Function FGetDataOdbc(ByVal lsConnStr As String, ByVal lsQueryText As String) As Object
        Return mSql.FGetDataOdbc(lsConnStr, lsQueryText)
    End Function

    Public Function FGetDataOledbNet(ByVal lsConnStr As String, ByVal lsQueryText As String) As Object
        Return mSql.FGetDataOledbNet(lsConnStr, lsQueryText)
    End Function

    Public Function FGetDataOledbNet2(ByVal lsConnStr As String, ByVal lsQueryText As String) As Object
        Return mSql.FGetDataOledbNet2(lsConnStr, lsQueryText)
    End Function

    Public Function ListOfTablesOleDb(ByVal lsFileName As String) As Object
        Return mFunctions.ListOfTablesOleDb(lsFileName)
    End Function

    Public Function ListOfColumnsOleDb(ByVal lsFileName As String) As Object
        Return mFunctions.ListOfColumnsOleDb(lsFileName)
    End Function

    ''' <summary>
    ''' All four optional pattern arguments default to the empty string and are passed on in the
    ''' same order, so a sheet formula can give only the leading ones it needs.
    ''' </summary>
    Public Function FGetDataText(ByVal lsTextSource As String, Optional ByVal lsPatternToReplaceBefore As String = "", Optional ByVal lsPatternToMatch As String = "",
                                 Optional ByVal lsPatternToReplaceAfter As String = "", Optional ByVal lsWhatToDoWithTableReturned As String = "") As Object
        Return mFunctions.FGetDataText(lsTextSource, lsPatternToReplaceBefore, lsPatternToMatch, lsPatternToReplaceAfter, lsWhatToDoWithTableReturned)
    End Function

    Public Function FGetDataJson(ByVal lsSource As String, Optional ByVal lsReturn As String = "1") As Object
        Return mFunctions.FGetDataJson(lsSource, lsReturn)
    End Function

    Public Function FGetDataXml(ByVal lsXmlOrFileOrUrl As String, Optional ByVal lsXPath As String = "", Optional ByVal lsParameters As String = "") As Object
        Return mFunctions.FGetDataXml(lsXmlOrFileOrUrl, lsXPath, lsParameters)
    End Function

    Public Function FGetDataXml2(ByVal lsXmlOrFileOrUrl As String, Optional ByVal lsXPath As String = "") As Object
        Return mFunctions.FGetDataXml2(lsXmlOrFileOrUrl, lsXPath)
    End Function

    Public Function FGetHtmlTable(ByVal lsUrl As String, Optional ByVal liTableNo As Integer = 1, Optional ByVal liMode As Integer = 1, Optional ByVal lsPatternsToReplace As String = "",
                                  Optional ByVal llRowNo As Integer = 0, Optional ByVal llColNo As Integer = 0) As Object
        Return mFunctions.FGetHtmlTable(lsUrl, liTableNo, liMode, lsPatternsToReplace, llRowNo, llColNo)
    End Function

    ''' <summary>
    ''' mFunctions.FGetHtmlTableIE2 returns a text summary, not table cells: for a page with 3
    ''' tables whose last has 5 rows ending in a 2-cell row, the result is "t=3, r=5, c=2". A
    ''' failure gives "#0:" plus the message.
    ''' </summary>
    Public Function FGetHtmlTableIE2(ByVal lsUrl As String, Optional ByVal liTableNo As Integer = 1, Optional ByVal liRowNo As Integer = 0, Optional ByVal liColNo As Integer = 0) As Object
        Return mFunctions.FGetHtmlTableIE2(lsUrl, liTableNo, liRowNo, liColNo)
    End Function

    Public Function FGetDataGSheets(ByVal lsGoogleSheetId As String, Optional ByVal lsSheetName As String = "", Optional ByVal lsRange As String = "", Optional ByVal lsQuery As String = "") As Object
        Return mFunctions.FGetDataGSheets(lsGoogleSheetId, lsSheetName, lsRange, lsQuery)
    End Function

    Public Function FGetRateNbp(ByVal lsCurrency As String, ByVal lsDate As String) As Object
        Return mFunctions.FGetRateNbp(lsCurrency, lsDate)
    End Function

    Public Function FGetTranslation(ByVal lsText As String, ByVal lsLangFrom As String, Optional ByVal lsLangTo As String = "en", Optional ByVal liMode As Integer = 0) As Object
        Return mFunctions.FGetTranslation(lsText, lsLangFrom, lsLangTo, liMode)
    End Function

    Public Function FUnionAll(ByVal loRanges As Object) As Object
        Return mFunctions.FUnionAll(loRanges)
    End Function

    ''' <summary>
    ''' The range object itself is passed, so mFunctions.FUnpivot can read its Value or fall back to
    ''' treating the argument as an array. liFixedColumns must lie from 0 to the column count minus
    ''' 1; otherwise the result is "#".
    ''' </summary>
    Public Function FUnpivot(ByVal loTableRange As Object, Optional ByVal liFixedColumns As Integer = 1) As Object
        Return mFunctions.FUnpivot(loTableRange, liFixedColumns)
    End Function

    ''' <summary>
    ''' This passes the argument's Value, not the object, so the argument must expose Value, as a
    ''' range does. A 1-row by 4-column range comes back as a zero-based 0..3 by 0..0 column.
    ''' </summary>
    Public Function FTranspose(ByVal laArrayIn As Object) As Object
        Return mFunctions.FTranspose(laArrayIn.Value)
    End Function

    Public Function FVal2Str(ByVal ldValue As Double, Optional ByVal lsLanguage As String = "EN", Optional ByVal lsCurrency As String = "EUR", Optional ByVal lsCents As String = "/100",
                             Optional ByVal lbThreeLetters As Boolean = False) As Object
        Return mFunctions.FVal2Str(ldValue, lsLanguage, lsCurrency, lsCents, lbThreeLetters)
    End Function

    Public Function FUrlEncode(ByVal lsText As String) As Object
        Return mFunctions.FUrlEncode(lsText)
    End Function

    Public Function FUrlDecode(ByVal lsText As String) As Object
        Return mFunctions.FUrlDecode(lsText)
    End Function

    ''' <summary>
    ''' An empty lsPath means the folder of the workbook holding the calling cell. The result has a
    ''' header row and seven columns per item, with subfolders before files. Errors come back with
    ''' the prefix "0:", without "#".
    ''' </summary>
    Public Function FGetDataFso(ByVal lsPath As String, Optional ByVal lsMatch As String = "") As Object
        Return mFunctions.FGetDataFso(lsPath, lsMatch)
    End Function

    ''' <summary>
    ''' loTextOrTableOrRange is passed as received, so a range, an array or a plain string all reach
    ''' mFunctions.FPutDataText unchanged.
    ''' </summary>
    Public Function FPutDataText(ByVal lsPath As String, ByVal loTextOrTableOrRange As Object) As Object
        Return mFunctions.FPutDataText(lsPath, loTextOrTableOrRange)
    End Function

    Public Function FGetFromShell(ByVal lsShellCommand As String) As Object
        Return mShell.FGetFromShell(lsShellCommand)
    End Function

    Public Function FGetWordText(ByVal lsWordFileName As String) As Object
        Return mWord.FGetWordText(lsWordFileName)
    End Function

    Public Function FGetWordTable(ByVal lsWordFileName As String, Optional ByVal liTableNo As Object = 1, Optional ByVal liRowNo As Object = 0, Optional ByVal liColNo As Object = 0) As Object
        Return mWord.FGetWordTable(lsWordFileName, liTableNo, liRowNo, liColNo)
    End Function

    Public Function FGetVar(Optional ByVal lsWhatToGet As String = "") As Object
        Return mFunctions.FGetVar(lsWhatToGet)
    End Function
#End Region

#Region "Menu commands (by their OnAction names)"
    Public Sub GetDefFromQuery()
        mQuery.PGetDefFromQuery()
    End Sub

    Public Sub WizardGetDataOdbc()
        mQuery.PWizardGetDataOdbc()
    End Sub

    Public Sub PPublication()
        mPublication.PPublication()
    End Sub

    Public Sub PasteSpecialOnlyValues()
        nOther.PPasteSpecialOnlyValues()
    End Sub

    Public Sub BrowseForFile()
        nOther.PBrowseForFile()
    End Sub

    Public Sub BrowseForFolder()
        nOther.PBrowseForFolder()
    End Sub

    Public Sub pMakeGroupOfSheets()
        nOther.pMakeGroupOfSheets()
    End Sub

    Public Sub pHideGroupOfSheets()
        nOther.pHideGroupOfSheets()
    End Sub

    Public Sub pUnhideGroupOfSheets()
        nOther.pUnhideGroupOfSheets()
    End Sub

    Public Sub pDeleteGroupOfSheets()
        nOther.pDeleteGroupOfSheets()
    End Sub

    Public Sub ClearFieldSums()
        nOther.PClearFieldSums()
    End Sub

    Public Sub WizardGetDataOdbcFromPivot()
        nOther.PWizardGetDataOdbcFromPivot()
    End Sub

    Public Sub PDataStructureCollapse()
        nOther.PDataStructureCollapse()
    End Sub

    Public Sub PDataStructureExpand()
        nOther.PDataStructureExpand()
    End Sub

    Public Sub POpenTheBasicTemplate()
        nOther.POpenTheBasicTemplate()
    End Sub

    Public Sub POpenEvsaNiaDB()
        nOther.POpenEvsaNiaDB()
    End Sub

    Public Sub PResetEvsaNiaUserVariables()
        nOther.PResetEvsaNiaUserVariables()
    End Sub

    Public Sub PHelp()
        nInterface.PHelp()
    End Sub

    Public Sub PCalc()
        nInterface.PCalc()
    End Sub

    Public Sub PSetCalculationManual()
        nGlobal.PSetCalculationManual()
    End Sub

    Public Function EvsaNiaTemporalFunction(ByVal loArgsArray As Object) As Object
        Return nOther.FEvsaNiaTemporalFunction(loArgsArray)
    End Function
#End Region

#Region "Add-in workbook macros, called back through poExcelApp.Run"
    ''' <summary>Schedules the restart of the script at pvNextStartTime (Selbeza.ScriptManager|Restart).</summary>
    Public Function EvsaNiaOnTimeStart() As Object
        ' pvNextStartTime is read here, not set, so it must already hold the wanted time. The
        ' macro name is qualified with the add-in workbook, so Excel runs PStartScript0 from
        ' EvsaNia.xlam, whichever workbook is active then. The same time is returned to the
        ' caller.
        poExcelApp.OnTime(pvNextStartTime, "'EvsaNia.xlam'!PStartScript0")
        Return pvNextStartTime
    End Function

    ''' <summary>The query result through ADO into [lsWbk]lsSht!lsRng, named lsName; with lsSaveAsXml, into that XML file instead. Returns the status.</summary>
    Public Function AdoDbIntoASheet(ByVal lsConnStr As String, ByVal lsQueryText As String, ByVal lsWbk As String, ByVal lsSht As String,
                                    ByVal lsRng As String, ByVal lsName As String, ByVal lsSaveAsXml As String) As String
        ' With a non-empty lsSaveAsXml, the rows go to that file only, and lsWbk, lsSht, lsRng and
        ' lsName are not used.
        If lsSaveAsXml <> "" Then
            mSql.PSaveAsXmlFile(lsConnStr, lsQueryText, lsSaveAsXml)
        Else
            ' The target is packed into a single spec. For lsWbk "Book1.xlsx", lsSht "Data" and
            ' lsRng "A1", this gives "PasteTo=[Book1.xlsx]Data!A1".
            mSql.PIntoASheetAdoDb("", lsConnStr, lsQueryText, "PasteTo=[" & lsWbk & "]" & lsSht & "!" & lsRng)
            ' From here on, errors are ignored, so a failed naming step (a missing sheet, or a
            ' name Excel rejects) leaves psErrorText as the status that is returned.
            On Error Resume Next
            ' The name is given only when the shared status psErrorText is "OK" after the paste.
            ' Any "+" is stripped for the Range lookup only, so "A1+" names the region around A1.
            ' CurrentRegion covers the whole contiguous block touching that cell, so blank rows or
            ' columns cut it short.
            If lsName <> "" And psErrorText = "OK" Then poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Range(Replace(lsRng, "+", "")).CurrentRegion.Name = lsName
        End If
        ' psErrorText is shared state written by the mSql call above. It must be read right after
        ' that call, before anything else can overwrite it.
        Return psErrorText
    End Function

    ''' <summary>The HTML table number lngTableNo of the page as a 0-based 2-D array of cell texts, through FGetHtmlTableDataset.</summary>
    Public Function FGetHtmlTableHtmlFile(ByVal strUrl As String, ByVal lngTableNo As Long) As Object
        ' No patterns are passed, so cells keep their text. Cells that read "#NULL" are still
        ' turned into ".". A failure is returned as a "#0:" text rather than raised, so the macro
        ' caller must check the result's type.
        Return mFunctions.FGetHtmlTableDataset(strUrl, lngTableNo)
    End Function

    ''' <summary>Runs the DML/DDL command through ADO; returns the status.</summary>
    Public Function AdoDbConnExecute(ByVal lsConnStr As String, ByVal lsQueryText As String) As String
        ' The result is whatever mSql.PExecuteSqlAdoDb left in psErrorText. Reading it after the
        ' call is what ties the status to this command.
        mSql.PExecuteSqlAdoDb("", lsConnStr, lsQueryText)
        Return psErrorText
    End Function

    ''' <summary>Sends the mail through Outlook; the attachment is a file path, if any.</summary>
    Public Function PSendMailOutlook(ByVal lsTo As String, ByVal lsCc As String, ByVal lsSubject As String, ByVal lsBody As String, ByVal lsAttachment As String) As String
        ' Outlook is bound late, so a machine without it fails here at run time, and the error
        ' goes to the caller.
        Dim loOutlook As Object = CreateObject("Outlook.Application")
        Dim loMail As Object = loOutlook.CreateItem(0) ' 0: a mail
        loMail.To = lsTo
        loMail.CC = lsCc
        loMail.Subject = lsSubject
        loMail.Body = lsBody
        ' An empty lsAttachment means no attachment. A non-empty path is handed to Outlook as
        ' given, and a missing file raises from Attachments.Add before anything is sent.
        If lsAttachment <> "" Then loMail.Attachments.Add(lsAttachment)
        loMail.Send()
        ' "OK" is the only value returned: every failure above leaves the function as an
        ' exception, so reaching this line means Send was called without error.
        Return "OK"
    End Function

    ''' <summary>Imports the XML file's tables and data into the Access database, through Access.</summary>
    Public Function PAccessImportXml(ByVal lsAccessFileFullName As String, ByVal lsXmlFileFullName As String) As String
        Dim loAccess As Object = CreateObject("Access.Application")
        ' The database must be opened before ImportXML, which imports into the current database.
        loAccess.OpenCurrentDatabase(lsAccessFileFullName)
        loAccess.ImportXML(lsXmlFileFullName, 1) ' 1: structure and data
        loAccess.CloseCurrentDatabase()
        ' Quit ends the Access instance created above. The steps run strictly in order, and any
        ' failing step raises to the caller before this line, so "OK" means all of them completed.
        loAccess.Quit()
        Return "OK"
    End Function
#End Region

End Class
