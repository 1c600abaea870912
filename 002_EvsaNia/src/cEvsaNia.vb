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

End Class
