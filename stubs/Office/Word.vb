' Stand-in for a Word document as GetObject(path) gives it (Word is a host program): it reads the .docx with
' System.IO.Compression and System.Xml. WordOpenXML gives the document part as Word writes it (each
' paragraph carries w:rsidRDefault); a table cell's Range.Text ends with Chr(13) & Chr(7), as in Word.
Imports System.IO.Compression
Imports System.Xml.Linq

Namespace Word
    Public Class Document
        Private Shared ReadOnly W As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Private ReadOnly moBody As XElement

        Friend Sub New(lsFile As String)
            Using loZip = ZipFile.OpenRead(Scripting.FileSystemObject.Local(lsFile)), loStream = loZip.GetEntry("word/document.xml").Open()
                moBody = XDocument.Load(loStream).Root.Element(W + "body")
            End Using
        End Sub

        Public ReadOnly Property WordOpenXML As String
            Get
                ' Word's WordOpenXML is a flat OPC package with every part of the document; here
                ' it is the body element alone, with the w namespace declared on it.
                Dim loCopy As New XElement(moBody)
                loCopy.SetAttributeValue(XNamespace.Xmlns + "w", W.NamespaceName)
                For Each loParagraph In loCopy.Descendants(W + "p")
                    If loParagraph.Attribute(W + "rsidRDefault") Is Nothing Then loParagraph.SetAttributeValue(W + "rsidRDefault", "00000000")
                Next
                Return loCopy.ToString(SaveOptions.DisableFormatting)
            End Get
        End Property
        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(moBody.Descendants(W + "tbl").ToList())
            End Get
        End Property
        ''' <summary>The Word that GetObject(path) started for the document: one of its own, not shown.</summary>
        Public ReadOnly Property Application As New Application()

        Friend Shared Function TextOf(loElement As XElement) As String
            Return String.Join(vbCr, loElement.Elements(W + "p").Select(Function(p) String.Concat(p.Descendants(W + "t").Select(Function(t) t.Value))))
        End Function
        Friend Shared ReadOnly Property Ns As XNamespace
            Get
                Return W
            End Get
        End Property
    End Class

    ''' <summary>A Word with the document read into memory: there is no file to release when it quits.</summary>
    Public Class Application
        ''' <summary>
        ''' Word's Visible can be set; here it is read-only and always False.
        ''' </summary>
        Public ReadOnly Property Visible As Boolean = False
        Public Sub Quit(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Tables
        Private ReadOnly moTables As List(Of XElement)
        Friend Sub New(loTables As List(Of XElement))
            moTables = loTables
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moTables.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Table
            Get
                Return New Table(moTables(CInt(Index) - 1))
            End Get
        End Property
    End Class

    Public Class Table
        Private ReadOnly moRows As List(Of List(Of XElement))
        Friend Sub New(loTable As XElement)
            moRows = loTable.Elements(Document.Ns + "tr").Select(Function(r) r.Elements(Document.Ns + "tc").ToList()).ToList()
        End Sub
        Public ReadOnly Property Rows As Counted
            Get
                Return New Counted(moRows.Count)
            End Get
        End Property
        Public ReadOnly Property Columns As Counted
            Get
                Return New Counted(moRows.Select(Function(r) r.Count).DefaultIfEmpty(0).Max())
            End Get
        End Property
        Public Function Cell(Row As Integer, Column As Integer) As Cell
            Return New Cell(Document.TextOf(moRows(Row - 1)(Column - 1)) & vbCr & Chr(7))
        End Function
    End Class

    Public Class Counted
        Friend Sub New(liCount As Integer)
            Count = liCount
        End Sub
        Public ReadOnly Property Count As Integer
    End Class

    Public Class Cell
        Friend Sub New(lsText As String)
            Range = New Range With {.Text = lsText}
        End Sub
        Public ReadOnly Property Range As Range
    End Class

    Public Class Range
        Public Property Text As String
    End Class
End Namespace
