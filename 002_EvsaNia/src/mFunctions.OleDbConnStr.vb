Option Explicit On
Imports System.Data.OleDb
Partial Module mFunctions

    ''' <summary>
    ''' Picks ACE OLE DB settings by file extension, compared case-insensitively.
    ''' </summary>
    Private Function LFnSetOleDbConnStr(ByVal lsFileName As String)

        If UCase(Right(lsFileName, 4)) = ".MDB" Or UCase(Right(lsFileName, 6)) = ".ACCDB" Then
            LFnSetOleDbConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsFileName & ";"
        ElseIf UCase(Right(lsFileName, 4)) = ".HTM" Or UCase(Right(lsFileName, 5)) = ".HTML" Then
            ' Chr(34) quotes the properties so their inner semicolons stay one value.
            LFnSetOleDbConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsFileName & ";Extended Properties=" & Chr(34) & "HTML Import;HDR=YES;IMEX=1" & Chr(34) & ";"
        ElseIf UCase(Right(lsFileName, 4)) = ".XLS" Or UCase(Right(lsFileName, 5)) = ".XLSX" Or UCase(Right(lsFileName, 5)) = ".XLSM" Or UCase(Right(lsFileName, 5)) = ".XLSB" Then
            ' "Excel 12.0 Xml" is for the XML workbooks only: a binary .xlsb takes "Excel 12.0" and an old .xls "Excel 8.0".
            LFnSetOleDbConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & lsFileName & ";Extended Properties=Excel " & IIf(UCase(Right(lsFileName, 4)) = ".XLS", "8.0", IIf(UCase(Right(lsFileName, 5)) = ".XLSB", "12.0", "12.0 Xml")) & ";"
        Else
            ' Any other extension, or none, is read as delimited text with headers. The text driver's
            ' data source is the file's folder, whose files are its tables.
            LFnSetOleDbConnStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & IO.Path.GetDirectoryName(lsFileName) & ";Extended Properties=" & Chr(34) & "text;HDR=Yes;FMT=Delimited" & Chr(34) & ";"
        End If

    End Function


End Module
