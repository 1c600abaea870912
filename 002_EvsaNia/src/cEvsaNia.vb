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
#End Region

#Region "Menu commands (by their OnAction names)"
    Public Sub GetDefFromQuery()
        mQuery.PGetDefFromQuery()
    End Sub

    Public Sub WizardGetDataOdbc()
        mQuery.PWizardGetDataOdbc()
    End Sub
#End Region

#Region "Add-in workbook macros, called back through poExcelApp.Run"
    ''' <summary>Schedules the restart of the script at pvNextStartTime (Selbeza.ScriptManager|Restart).</summary>
    Public Function EvsaNiaOnTimeStart() As Object
        poExcelApp.OnTime(pvNextStartTime, "'EvsaNia.xlam'!PStartScript0")
        Return pvNextStartTime
    End Function

    ''' <summary>The query result through ADO into [lsWbk]lsSht!lsRng, named lsName; with lsSaveAsXml, into that XML file instead. Returns the status.</summary>
    Public Function AdoDbIntoASheet(ByVal lsConnStr As String, ByVal lsQueryText As String, ByVal lsWbk As String, ByVal lsSht As String,
                                    ByVal lsRng As String, ByVal lsName As String, ByVal lsSaveAsXml As String) As String
        If lsSaveAsXml <> "" Then
            mSql.PSaveAsXmlFile(lsConnStr, lsQueryText, lsSaveAsXml)
        Else
            mSql.PIntoASheetAdoDb("", lsConnStr, lsQueryText, "PasteTo=[" & lsWbk & "]" & lsSht & "!" & lsRng)
            On Error Resume Next
            If lsName <> "" And psErrorText = "OK" Then poExcelApp.Workbooks(lsWbk).Sheets(lsSht).Range(Replace(lsRng, "+", "")).CurrentRegion.Name = lsName
        End If
        Return psErrorText
    End Function

    ''' <summary>Runs the DML/DDL command through ADO; returns the status.</summary>
    Public Function AdoDbConnExecute(ByVal lsConnStr As String, ByVal lsQueryText As String) As String
        mSql.PExecuteSqlAdoDb("", lsConnStr, lsQueryText)
        Return psErrorText
    End Function

    ''' <summary>Imports the XML file's tables and data into the Access database, through Access.</summary>
    Public Function PAccessImportXml(ByVal lsAccessFileFullName As String, ByVal lsXmlFileFullName As String) As String
        Dim loAccess As Object = CreateObject("Access.Application")
        loAccess.OpenCurrentDatabase(lsAccessFileFullName)
        loAccess.ImportXML(lsXmlFileFullName, 1) ' 1: structure and data
        loAccess.CloseCurrentDatabase()
        loAccess.Quit()
        Return "OK"
    End Function
#End Region

End Class
