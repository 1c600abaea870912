' Handles the Access-related script commands: help, creating an empty database file, compacting
' one, and importing XML. PAccessCommands matches the command without regard to case, then hands
' off to a worker: ADOX or Access automation for creation, DAO for compaction, or an Excel add-in
' macro for the import. Every worker reports back through the shared psErrorText, which holds "OK"
' or a message that starts with a code. Bilingual messages are built by setting psEN and psPL
' first and then calling FMB.
Option Explicit On
Module mAccess
    ''' <summary>
    ''' Shows the bilingual help through FMB, with No as the default button, and opens the help page
    ''' only when the user answers Yes.
    ''' </summary>
    Sub PInfo()
        psEN = "Selbeza.Access library offers (object|command|parameters):" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "1. {Full path to an unexisting access file} | CreateFile | no parameters yet, ideas?" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "2. (Compact)" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "3. (ImportXml)" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "Would you like to get more help from internet site?"
        psPL = "Selbeza.Access library oferuje (obiekt|komenda|parametry):" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "1. {Pełna ścieżka do nieistniejącego pliku Accessa} | CreateFile | mode=[1,2]" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "2. (Compact)" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "3. (ImportXml)" & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & Chr(123) & Chr(123) & "/" & Chr(125) & Chr(125) & "Czy potrzebujesz więcej informacji ze strony internetowej?"
        Dim msgBoxResult As Integer
        msgBoxResult = MsgBox(FMB(), MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Information, psApplSelbezaName)
        If msgBoxResult = vbYes Then PGoToUrl("http://scripttools.example/help", "")
    End Sub
    ''' <summary>
    ''' lsObject carries the database path, and lsParameters holds ";"-separated named values read
    ''' by FGetParValue. The checks run in order and the first match exits. A command that matches
    ''' nothing leaves psErrorText as it was.
    ''' </summary>
    Sub PAccessCommands(ByVal PustyArgument As String, ByVal lsObject As String, ByVal lsCommand As String, ByVal lsParameters As String)
        Dim lsMode As String = "2"

        On Error GoTo L0
        ' INFO in any of the three arguments shows the help, then stores the stop-script notice in
        ' psInfoText.
        If UCase(lsObject) = "INFO" Or UCase(lsCommand) = "INFO" Or UCase(lsParameters) = "INFO" Then
            Call PInfo()
            psEN = psInfoAboutStoppingScriptEn
            psPL = psInfoAboutStoppingScriptPl
            psInfoText = FMB()
            psErrorText = "OK"
            Exit Sub
        End If

        If UCase(lsCommand) = "CREATEFILE" Or UCase(lsCommand) = "CREATE FILE" Then
            ' An empty Method selects ADOX (1), and 2 selects Access automation. Any other value,
            ' such as 3, produces "#0:Unknown method." and nothing is created.
            lsMode = FGetParValue("Method", lsParameters, ";")
            If lsMode = "" Then
                lsMode = "1"
            End If
            If lsMode = "1" Then
                Call PCreateDatabaseFile1(lsObject)
            ElseIf lsMode = "2" Then
                Call PCreateDatabaseFile2(lsObject)
            Else
                psEN = "#0:Unknown method."
                psPL = "#0:Nieznana metoda."
                psErrorText = FMB()
                Exit Sub
            End If
            Exit Sub
        End If

        If UCase(lsCommand) = "COMPACT" Then
            Call PCompactAccessDatabase(lsObject)
            Exit Sub
        End If

        ' Spaces are removed first, so "Import Xml" matches as well.
        If Replace(UCase(lsCommand), " ", "") = "IMPORTXML" Then
            Dim lsXmlFileFullName As String = FGetParValue("XmlFile", lsParameters, ";")
            Call PAccessImportXml(lsObject, lsXmlFileFullName)
            Exit Sub
        End If
        Exit Sub
L0:
        psErrorText = "#0AC:" & Err.Description
        Exit Sub
    End Sub

    ''' <summary>
    ''' Picks the OLE DB provider from the extension, compared in upper case: ".mdb" uses Jet 4.0
    ''' and ".Accdb" uses ACE 12.0.
    ''' </summary>
    Sub PCreateDatabaseFile1(ByVal lsDbFullName As String)
        Dim Debuging As Boolean = False
        Dim oADOX, oADO
        On Error GoTo L0
        ' An existing database file at this path is deleted, so the catalog always creates a fresh
        ' database; a file of another kind is kept, and no database is created (L1).
        If Dir(lsDbFullName) <> "" And (UCase(Microsoft.VisualBasic.Right(lsDbFullName, 4)) = ".MDB" Or UCase(Microsoft.VisualBasic.Right(lsDbFullName, 6)) = ".ACCDB") Then Kill(lsDbFullName)
        oADOX = CreateObject("ADOX.Catalog")
        ' oADO starts as a string so the cleanup at L2 can tell whether Create returned a
        ' connection object; only such an object gets closed.
        oADO = ""
        If UCase(Microsoft.VisualBasic.Right(lsDbFullName, 4)) = ".MDB" Then
            oADO = oADOX.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & lsDbFullName)
        ElseIf UCase(Microsoft.VisualBasic.Right(lsDbFullName, 6)) = ".ACCDB" Then
            oADO = oADOX.Create("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsDbFullName)
        Else
            GoTo L1
        End If
        psErrorText = "OK"
        GoTo L2
L0:
        psErrorText = "#CDF0:" & Err.Description
        GoTo L2
L1:
        psEN = "#CDF1:No database created."
        psPL = "#CDF1:Nie utworzono pliku bazy danych."
        psErrorText = FMB()
L2:
        If oADO IsNot Nothing AndAlso Not TypeOf oADO Is String Then oADO.close()
        oADO = Nothing : oADOX = Nothing
        If Debuging Then MsgBox("mAccess.pCreateDatabaseFile2.End")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Deletes any file at the path, whatever its extension, then lets Access create the database.
    ''' Access is quit on both the success and the error path, so no instance stays open.
    ''' </summary>
    Sub PCreateDatabaseFile2(ByVal lsDbFullName As String)
        Dim Debuging As Boolean = False
        Dim oAccess, oADO
        On Error GoTo L0
        psErrorText = "OK"
        If Dir(lsDbFullName) <> "" Then Kill(lsDbFullName)
        oAccess = CreateObject("Access.Application")
        oADO = oAccess.NewCurrentDatabase(lsDbFullName)
        oAccess.Quit()
        psErrorText = "OK"
        GoTo L1
L0:
        psErrorText = "#0CDF2:" & Err.Description
        If Not IsNothing(oAccess) Then oAccess.Quit()
L1:
        oADO = Nothing : oAccess = Nothing
        Exit Sub
    End Sub

    ''' <summary>
    ''' Unlike the two Subs, this returns True or False. It always uses the ACE provider and deletes
    ''' nothing first. Only COMException is caught; any other exception reaches the caller.
    ''' </summary>
    Function PCreateDatabaseFile3(ByVal lsDbFullName As String) As Boolean
        psErrorText = "OK"
        Dim oADOX
        Try
            oADOX = CreateObject("ADOX.Catalog")
            oADOX.Create("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsDbFullName)
            Return True
        Catch aExcept As System.Runtime.InteropServices.COMException
            psErrorText = "#0CDF3:" & aExcept.Message
            Return False
        Finally
            oADOX = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compacts into a sibling file and then swaps it in. For example, "D:\x\Data.mdb" is compacted
    ''' to "D:\x\Data_Compacted.MDB", because the match ignores case but the replacement text is
    ''' upper case. Any other extension goes straight to the error branch.
    ''' </summary>
    Sub PCompactAccessDatabase(ByVal lsDbFullName As String)
        Dim oEngine As Object = ""
        Dim lsCompactedDbFullName As String = ""

        On Error GoTo L0
        If UCase(Microsoft.VisualBasic.Right(lsDbFullName, 4)) = ".MDB" Then
            lsCompactedDbFullName = Replace(lsDbFullName, ".MDB", "_Compacted.MDB", , , vbTextCompare)
            ' The DAO engine version follows the format: 36 for .mdb and 120 for .accdb.
            oEngine = CreateObject("DAO.DBEngine.36")
        ElseIf UCase(Microsoft.VisualBasic.Right(lsDbFullName, 6)) = ".ACCDB" Then
            lsCompactedDbFullName = Replace(lsDbFullName, ".ACCDB", "_Compacted.ACCDB", , , vbTextCompare)
            oEngine = CreateObject("DAO.DBEngine.120")
        Else
            GoTo L0
        End If
        ' CompactDatabase fails when the destination already exists, so a leftover compacted file
        ' is removed first.
        If Dir(lsCompactedDbFullName) <> "" Then Kill(lsCompactedDbFullName)

        oEngine.CompactDatabase(lsDbFullName, lsCompactedDbFullName)

        '-- Podmiana nieskompresowanego pliku na skompresowany
        Dim oFso As Object = CreateObject("Scripting.FileSystemObject")
        ' The original is deleted, the compacted copy is copied over its name, and then the copy
        ' is removed. If the original vanished during compaction, the compacted file is left in
        ' place.
        If oFso.FileExists(lsDbFullName) = True Then
            oFso.deletefile(lsDbFullName) 'usunięcie nieskompresowanego pliku
            oFso.copyfile(lsCompactedDbFullName, lsDbFullName) 'wrzucenie skompresowanego pliku
            oFso.deletefile(lsCompactedDbFullName) 'usunięcie skompresowanego pliku
        End If
        psErrorText = "OK"
        GoTo L1
L0:
        psErrorText = "#0CAD:" & Err.Description
L1:
        oEngine = Nothing : oFso = Nothing
    End Sub

    Sub PAccessImportXml(ByVal lsAccessFileFullName As String,
        ByVal lsXmlFileFullName As String)
        On Error GoTo L0
        ' Runs the macro of the same name in the EvsaNia add-in through the shared poExcelApp. The
        ' macro's return value is not inspected; only a raised error changes the outcome.
        Dim lsResult As String = poExcelApp.Run("'EvsaNia.xlam'!PAccessImportXml", lsAccessFileFullName, lsXmlFileFullName)
        psErrorText = "OK"
        Exit Sub
L0:
        psErrorText = "1PAX:" & Err.Description
        Exit Sub
    End Sub

End Module
