' Stand-in for Windows' Scripting.FileSystemObject, handing on to System.IO. Paths may use "\".
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting
    <ComVisible(True), ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Friend Shared Function Local(lsPath As String) As String
            Return lsPath.Replace("\"c, "/"c)
        End Function

        ''' <summary>IOMode 1 reads, 2 writes (replacing), 8 appends; Format -1 is Unicode (UTF-16), 0 ASCII, -2 the system default.</summary>
        Public Function OpenTextFile(FileName As String, Optional IOMode As Integer = 1, Optional Create As Boolean = False, Optional Format As Integer = 0) As TextStream
            Dim lsFile = Local(FileName)
            If IOMode = 1 Then
                If Not IO.File.Exists(lsFile) Then Throw New FileNotFoundException("File not found", FileName)
                Return New TextStream(New StreamReader(lsFile, If(Format = -1, Text.Encoding.Unicode, Text.Encoding.Default), True))
            End If
            If Not Create AndAlso Not IO.File.Exists(lsFile) Then Throw New FileNotFoundException("File not found", FileName)
            Return New TextStream(New StreamWriter(lsFile, IOMode = 8, If(Format = -1, Text.Encoding.Unicode, Text.Encoding.Default)))
        End Function
        Public Function FileExists(FileSpec As String) As Boolean
            Return IO.File.Exists(Local(FileSpec))
        End Function
        Public Sub DeleteFile(FileSpec As String, Optional Force As Boolean = False)
            ' Windows' DeleteFile accepts wildcards in the last part of FileSpec; here FileSpec is
            ' one literal path.
            If Not IO.File.Exists(Local(FileSpec)) Then Throw New FileNotFoundException("File not found", FileSpec)
            IO.File.Delete(Local(FileSpec))
        End Sub
        Public Sub CopyFile(Source As String, Destination As String, Optional OverWriteFiles As Boolean = True)
            ' Windows' CopyFile accepts wildcards and a Destination ending in a separator as a
            ' folder; here both paths are taken literally.
            IO.File.Copy(Local(Source), Local(Destination), OverWriteFiles)
        End Sub
        Public Function GetFolder(FolderPath As String) As Folder
            If Not Directory.Exists(Local(FolderPath)) Then Throw New DirectoryNotFoundException("Path not found")
            Return New Folder(New DirectoryInfo(Local(FolderPath)))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly moReader As StreamReader
        Private ReadOnly moWriter As StreamWriter
        Friend Sub New(loReader As StreamReader)
            moReader = loReader
        End Sub
        Friend Sub New(loWriter As StreamWriter)
            moWriter = loWriter
        End Sub
        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                Return moReader.EndOfStream
            End Get
        End Property
        Public Function ReadAll() As String
            Return moReader.ReadToEnd()
        End Function
        ''' <summary>The next line; past the end it raises "Input past end of file", as Windows' TextStream does.</summary>
        Public Function ReadLine() As String
            If moReader.EndOfStream Then Throw New EndOfStreamException("Input past end of file")
            Return moReader.ReadLine()
        End Function
        Public Sub Write(Text As String)
            moWriter.Write(Text)
        End Sub
        Public Sub WriteLine(Optional Text As String = "")
            moWriter.Write(Text & vbCrLf)
        End Sub
        Public Sub Close()
            If moReader IsNot Nothing Then moReader.Close()
            If moWriter IsNot Nothing Then moWriter.Close()
        End Sub
    End Class

    ''' <summary>A file or a folder, with the members that FileSystemObject gives both.</summary>
    Public Class File
        Protected ReadOnly moInfo As FileSystemInfo
        Friend Sub New(loInfo As FileSystemInfo)
            moInfo = loInfo
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return moInfo.Name
            End Get
        End Property
        Public ReadOnly Property Path As String
            Get
                Return moInfo.FullName
            End Get
        End Property
        Public ReadOnly Property DateCreated As Date
            Get
                Return moInfo.CreationTime
            End Get
        End Property
        Public ReadOnly Property DateLastAccessed As Date
            Get
                Return moInfo.LastAccessTime
            End Get
        End Property
        Public ReadOnly Property DateLastModified As Date
            Get
                Return moInfo.LastWriteTime
            End Get
        End Property
        ''' <summary>FileAttribute values: 16 a folder, 32 a file to archive.</summary>
        Public ReadOnly Property Attributes As Integer
            Get
                ' Windows gives the item's real attribute bits, such as read-only or hidden; here
                ' only these two fixed values.
                Return If(TypeOf moInfo Is DirectoryInfo, 16, 32)
            End Get
        End Property
        Public Overridable ReadOnly Property Type As String
            Get
                ' Windows gives the registered type description; here it is built from the
                ' extension alone.
                Return If(moInfo.Extension = "", "File", moInfo.Extension.Substring(1).ToUpperInvariant() & " File")
            End Get
        End Property
        Public Overridable ReadOnly Property Size As Long
            Get
                Return CType(moInfo, FileInfo).Length
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits File
        Friend Sub New(loInfo As DirectoryInfo)
            MyBase.New(loInfo)
        End Sub
        Public Overrides ReadOnly Property Type As String
            Get
                Return "File folder"
            End Get
        End Property
        ''' <summary>The bytes of every file below the folder.</summary>
        Public Overrides ReadOnly Property Size As Long
            Get
                Return CType(moInfo, DirectoryInfo).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
            End Get
        End Property
        Public ReadOnly Property SubFolders As List(Of Folder)
            Get
                Return CType(moInfo, DirectoryInfo).GetDirectories().OrderBy(Function(d) d.Name).Select(Function(d) New Folder(d)).ToList()
            End Get
        End Property
        Public ReadOnly Property Files As List(Of File)
            Get
                Return CType(moInfo, DirectoryInfo).GetFiles().OrderBy(Function(f) f.Name).Select(Function(f) New File(f)).ToList()
            End Get
        End Property
    End Class
End Namespace
