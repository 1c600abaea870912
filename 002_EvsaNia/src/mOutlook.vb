''' <summary>
''' Routes Outlook-type script commands. POutlookCommands reads the object, command and parameter
''' strings, shows a bilingual usage box for INFO and passes SEND on to PSendMailOutlook. Sending
''' goes through the shared Excel application object, either by running a macro in the EvsaNia.xlam
''' add-in or by having an open workbook mail itself. Results are reported through the shared
''' psErrorText, which holds "OK" on success or a "#0"-prefixed error description. The INFO path
''' also fills psInfoText from the psEN and psPL texts.
''' </summary>
Module mOutlook
    ''' <summary>
    ''' pOutlook.Info
    ''' </summary>
    ''' <remarks>Show information about how to use pOutlook's commands.</remarks>
    Sub PInfo()
        ' Both language texts are set before FMB() is called to supply the message shown in the
        ' box.
        psEN = "SelbeZa.Outlook library offers (object|command|parameters):{{/}}" + _
            "{{/}}1. [Mail body] / Send / Title=; Attachment={{/}}2. (...)" + _
            "{{/}}Would you like to get more info?"
        psPL = "Biblioteka SelbeZa.Outlook oferuje (obiekt|komenda|parametry):{{/}}" + _
            "{{/}}1. [Treść mejla] / Send / Title=; Attachment={{/}}2. (...)" + _
            "{{/}}Czy potrzebujesz więcej informacji?"
        Dim liAnswer As Integer
        liAnswer = MsgBox(FMB(), MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, _
            psApplSelbezaName)
        ' Only a Yes opens the help page; No is the default button.
        If liAnswer = vbYes Then PGoToUrl("http://help.example/scripting", "")
    End Sub 'PInfo
    ''' <param name="lsObject">Can be something like "[Mail body]"</param>
    ''' <param name="lsParameters">Can be something like "To=...; Title=...; Attachment=..."</param>
    Sub POutlookCommands(PustyArgument As String, lsObject As String, lsCommand As String, lsParameters As String)
        On Error GoTo L0
        ' INFO in any of the three fields, compared case-insensitively through UCase, takes the
        ' help path; otherwise only SEND does anything, and any other command returns without
        ' touching psErrorText.
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or
                UCase(lsParameters) = "INFO" Then
            PInfo()
            ' After the dialog closes, psEN and psPL are reset to the stopping-script notice, so
            ' psInfoText carries that notice rather than the usage text.
            psEN = psInfoAboutStoppingScriptEn : psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        ElseIf UCase(lsCommand) = "SEND" Then
            PSendMailOutlook(lsObject, lsParameters)
        End If
        Exit Sub
L0:
    End Sub 'POutlookCommands
    Sub PSendMailOutlook(lsBody As String, lsParameters As String)
        On Error GoTo L0
        Dim lsTo As String
        ' Each value is read from the semicolon-separated Key=Value list in lsParameters.
        lsTo = FGetParValue("To", lsParameters, ";")
        Dim lsCc As String
        lsCc = FGetParValue("Cc", lsParameters, ";")
        Dim lsSubj As String
        lsSubj = FGetParValue("Subject", lsParameters, ";")
        Dim lsTitle As String
        lsTitle = FGetParValue("Title", lsParameters, ";")
        Dim lsAttachment As String
        lsAttachment = FGetParValue("Attachment", lsParameters, ";")
        ' Application.Run calls the PSendMailOutlook macro in the EvsaNia.xlam add-in, and the
        ' Subject and Title values are joined into its single subject argument; for example,
        ' Subject=Weekly and Title= report give "Weekly report".
        poExcelApp.Run("'EvsaNia.xlam'!PSendMailOutlook", lsTo, lsCc, lsSubj & lsTitle, lsBody,
            lsAttachment)
        psErrorText = "OK"
        Exit Sub
L0:
        ' Failures here carry the #0PSMO: prefix, so callers can tell this routine's errors from
        ' others.
        psErrorText = "#0PSMO:" & Err.Description
    End Sub 'PSendMailOutlook
    ''' <summary>
    ''' Mails a whole open workbook rather than a separate attachment: the workbook name is taken
    ''' from the Attachment address, and Excel's Workbook.SendMail sends it to the To value with
    ''' Title as the subject.
    ''' </summary>
    Sub PSendMailExcel(lsBody As String, lsParameters As String)
        ' Set this to True to show progress boxes at the start, before the send and at the end.
        Dim lbDebug As Boolean = False
        On Error GoTo L0
        If lbDebug Then MsgBox("mOutlook.pSendMailExcel.Start")
        Dim lsTo As String
        lsTo = FGetParValue("To", lsParameters, ";")
        Dim lsCc As String
        lsCc = FGetParValue("Cc", lsParameters, ";")
        Dim lsTitle As String
        lsTitle = FGetParValue("Title", lsParameters, ";")
        Dim lsAttachment As String
        lsAttachment = FGetParValue("Attachment", lsParameters, ";")
        Dim lsWbName As String
        lsWbName = FGetPartFromAddress("WBK", lsAttachment)
        If lbDebug Then MsgBox("mOutlook.pSendMailExcel.1")
        poExcelApp.Workbooks(lsWbName).SendMail(lsTo, lsTitle)
        psErrorText = "OK"
        If lbDebug Then MsgBox("mOutlook.pSendMailExcel.End")
        Exit Sub
L0:
        psErrorText = "#0:" & Err.Description
    End Sub 'PSendMailExcel
End Module 'mOutlook
