' Stand-in for Outlook (Outlook.Application), a host program with a mail server behind it: a sent mail is
' written as a file (.eml, with its attachments' names) into the outbox folder, $HOME/Outbox.
Imports System.Runtime.InteropServices

Namespace Outlook
    <ComVisible(True), ProgId("Outlook.Application")>
    Public Class Application
        Public Shared ReadOnly Property Outbox As String
            Get
                Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Outbox")
            End Get
        End Property
        ''' <summary>ItemType 0 is a mail.</summary>
        Public Function CreateItem(ItemType As Integer) As MailItem
            Return New MailItem()
        End Function
    End Class

    Public Class MailItem
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public ReadOnly Property Attachments As New Attachments
        Public Sub Send()
            IO.Directory.CreateDirectory(Application.Outbox)
            Dim lsFile = IO.Path.Combine(Application.Outbox, Date.Now.ToString("yyyyMMdd-HHmmss-fffffff") & ".eml")
            Dim loMail As New Text.StringBuilder()
            loMail.Append("To: " & [To] & vbCrLf & "Cc: " & CC & vbCrLf & "Subject: " & Subject & vbCrLf)
            For Each lsAttachment In Attachments.Files
                loMail.Append("X-Attachment: " & lsAttachment & vbCrLf)
            Next
            loMail.Append(vbCrLf & Body)
            IO.File.WriteAllText(lsFile, loMail.ToString())
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Files As New List(Of String)
        Public ReadOnly Property Count As Integer
            Get
                Return Files.Count
            End Get
        End Property
        ''' <summary>The file must exist, as Outlook reads it at once.</summary>
        Public Function Add(Source As String, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Object
            If Not IO.File.Exists(Scripting.FileSystemObject.Local(Source)) Then Throw New COMException("Cannot find this file. Verify the path and file name are correct.")
            Files.Add(Source)
            Return Nothing
        End Function
    End Class
End Namespace
