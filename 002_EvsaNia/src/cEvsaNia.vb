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
#End Region

#Region "Add-in workbook macros, called back through poExcelApp.Run"
    ''' <summary>Schedules the restart of the script at pvNextStartTime (Selbeza.ScriptManager|Restart).</summary>
    Public Function EvsaNiaOnTimeStart() As Object
        poExcelApp.OnTime(pvNextStartTime, "'EvsaNia.xlam'!PStartScript0")
        Return pvNextStartTime
    End Function
#End Region

End Class
