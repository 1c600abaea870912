' Stand-in for Visual Basic's GetObject, which fails here: in the global namespace, so that it shadows
' Interaction.GetObject for the add-in's code without a change of the call.
Imports Microsoft.Office.Interop

Public Module GetObjectStandIn
    ''' <summary>With a class and no path: the running stand-in of that class, or error 429 as Windows raises it.
    ''' With a file path: the document, opened through the stand-in of its kind (a Word document).</summary>
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If String.IsNullOrEmpty(PathName) Then
            Dim loRunning As Object = Nothing
            Select Case UCase([Class])
                Case "EXCEL.APPLICATION" : loRunning = Excel.Application.Running
                Case "INTERNETEXPLORER.APPLICATION" : loRunning = SHDocVw.InternetExplorer.Running.LastOrDefault()
            End Select
            If loRunning Is Nothing Then Err.Raise(429, , "ActiveX component can't create object")
            Return loRunning
        End If
        If PathName.EndsWith(".docx", StringComparison.OrdinalIgnoreCase) Or PathName.EndsWith(".doc", StringComparison.OrdinalIgnoreCase) Then Return New Word.Document(PathName)
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module
