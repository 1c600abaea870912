' Stand-ins for the Windows HTML DOM: HTMLFile (an HTML document made in memory) and
' InternetExplorer.Application, a plain browser that loads pages over HTTP into an AngleSharp DOM and
' fills and submits their forms. There is no rendering and no script.
Imports System.Net
Imports System.Runtime.InteropServices
Imports AngleSharp.Dom
Imports AngleSharp.Html.Parser

Namespace MSHTML
    ''' <summary>An element list: Length or Count, by index from 0 or by name, and For Each.</summary>
    Public Class HtmlCollection
        Implements IEnumerable
        ''' <summary>
        ''' A name shared by several elements gives only the first of them here, where MSHTML's item
        ''' gives a collection of them all.
        ''' </summary>
        Private ReadOnly moItems As List(Of HtmlElement)
        Friend Sub New(loItems As IEnumerable(Of HtmlElement))
            moItems = loItems.ToList()
        End Sub
        Public ReadOnly Property length As Integer
            Get
                Return moItems.Count
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return moItems.Count
            End Get
        End Property
        Default Public ReadOnly Property item(Index As Object) As HtmlElement
            Get
                If TypeOf Index Is String Then Return moItems.FirstOrDefault(Function(e) e.id = CStr(Index) OrElse e.name = CStr(Index))
                Return If(CInt(Index) < moItems.Count, moItems(CInt(Index)), Nothing)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moItems.GetEnumerator()
        End Function
    End Class

    Public Class HtmlElement
        Friend ReadOnly moElement As IElement
        Private ReadOnly moDocument As HtmlDocument
        Friend Sub New(loDocument As HtmlDocument, loElement As IElement)
            moDocument = loDocument
            moElement = loElement
        End Sub
        Public ReadOnly Property nodeName As String
            Get
                Return moElement.NodeName
            End Get
        End Property
        Public ReadOnly Property tagName As String
            Get
                Return moElement.TagName
            End Get
        End Property
        Public ReadOnly Property id As String
            Get
                Return If(moElement.Id, "")
            End Get
        End Property
        Public ReadOnly Property name As String
            Get
                Return If(moElement.GetAttribute("name"), "")
            End Get
        End Property
        Public ReadOnly Property type As String
            Get
                Return If(moElement.GetAttribute("type"), "")
            End Get
        End Property
        ''' <summary>The value of a form field; what the user typed goes to the page's form.</summary>
        Public Property value As Object
            Get
                Dim loInput = TryCast(moElement, AngleSharp.Html.Dom.IHtmlInputElement)
                If loInput IsNot Nothing Then Return loInput.Value
                Dim loArea = TryCast(moElement, AngleSharp.Html.Dom.IHtmlTextAreaElement)
                If loArea IsNot Nothing Then Return loArea.Value
                Return If(moElement.GetAttribute("value"), "")
            End Get
            Set(value As Object)
                Dim loInput = TryCast(moElement, AngleSharp.Html.Dom.IHtmlInputElement)
                If loInput IsNot Nothing Then loInput.Value = CStr(value) Else moElement.SetAttribute("value", CStr(value))
            End Set
        End Property
        Public ReadOnly Property text As String
            Get
                Return moElement.TextContent
            End Get
        End Property
        Public Property innerText As String
            Get
                ' Gives the DOM's text content trimmed, with any script and style text included,
                ' whereas a browser's innerText follows the rendered layout.
                Return moElement.TextContent.Trim()
            End Get
            Set(value As String)
                moElement.TextContent = value
            End Set
        End Property
        Public ReadOnly Property outerText As String
            Get
                Return innerText
            End Get
        End Property
        Public Property innerHTML As String
            Get
                Return moElement.InnerHtml
            End Get
            Set(value As String)
                moElement.InnerHtml = value
            End Set
        End Property
        Public ReadOnly Property outerHTML As String
            Get
                Return moElement.OuterHtml
            End Get
        End Property
        Public Function getElementsByTagName(v As String) As HtmlCollection
            Return moDocument.Wrap(moElement.GetElementsByTagName(v))
        End Function
        Public ReadOnly Property children As HtmlCollection
            Get
                Return moDocument.Wrap(moElement.Children)
            End Get
        End Property
        ''' <summary>The element's kind as the DOM names it, such as [object HTMLTableElement].</summary>
        Public Overrides Function ToString() As String
            Return "[object HTML" & moElement.GetType().Name.Substring(4) & "]"
        End Function
        ''' <summary>
        ''' Does nothing, as there is no rendered page to move focus on.
        ''' </summary>
        Public Sub focus()
        End Sub
        ''' <summary>A submit button or image sends its form; other elements do nothing without script.</summary>
        Public Sub click()
            Dim lsType = type.ToLowerInvariant()
            Dim lbSubmits = (moElement.LocalName = "button" AndAlso (lsType = "" Or lsType = "submit")) OrElse (moElement.LocalName = "input" AndAlso (lsType = "submit" Or lsType = "image"))
            Dim loForm = moElement.Closest("form")
            If lbSubmits AndAlso loForm IsNot Nothing Then moDocument.Submit(loForm, moElement)
        End Sub
        Public Sub submit()
            moDocument.Submit(moElement, Nothing)
        End Sub
    End Class

    <ComVisible(True), ProgId("HTMLFile")>
    Public Class HtmlDocument
        Friend moDocument As AngleSharp.Html.Dom.IHtmlDocument = New HtmlParser().ParseDocument("<html><body></body></html>")
        Private ReadOnly moWriting As New Text.StringBuilder()
        Friend Browser As SHDocVw.InternetExplorer

        Friend Function Wrap(loElements As IEnumerable(Of IElement)) As HtmlCollection
            Return New HtmlCollection(loElements.Select(Function(e) New HtmlElement(Me, e)))
        End Function
        Friend Sub Load(lsHtml As String)
            moDocument = New HtmlParser().ParseDocument(lsHtml)
        End Sub

        Public Sub open(Optional url As Object = Nothing, Optional name As Object = Nothing, Optional features As Object = Nothing, Optional replace As Object = Nothing)
            moWriting.Clear()
        End Sub
        Public Sub write(ParamArray psarray() As Object)
            For Each loText In psarray
                ' Text is only buffered here; the DOM stays as it was until close parses the whole
                ' of it, whereas a browser parses written markup as it arrives.
                moWriting.Append(CStr(loText))
            Next
        End Sub
        Public Sub close()
            Load(moWriting.ToString())
        End Sub
        Public ReadOnly Property body As HtmlElement
            Get
                Return New HtmlElement(Me, moDocument.Body)
            End Get
        End Property
        Public ReadOnly Property title As String
            Get
                Return moDocument.Title
            End Get
        End Property
        Public ReadOnly Property all As HtmlCollection
            Get
                Return Wrap(moDocument.All)
            End Get
        End Property
        Public ReadOnly Property forms As HtmlCollection
            Get
                Return Wrap(moDocument.Forms)
            End Get
        End Property
        Public Function getElementsByTagName(v As String) As HtmlCollection
            Return Wrap(moDocument.GetElementsByTagName(v))
        End Function
        Public Function getElementsByClassName(v As String) As HtmlCollection
            Return Wrap(moDocument.GetElementsByClassName(v))
        End Function

        ''' <summary>Sends the form's named fields (and the clicked button) to its action by its method, and shows the answer.</summary>
        Friend Sub Submit(loForm As IElement, loSubmitter As IElement)
            Dim loFields As New List(Of String)
            For Each loField In loForm.QuerySelectorAll("input, textarea, select")
                Dim lsName = loField.GetAttribute("name")
                Dim lsType = If(loField.GetAttribute("type"), "").ToLowerInvariant()
                If String.IsNullOrEmpty(lsName) OrElse ((lsType = "submit" Or lsType = "image" Or lsType = "button") AndAlso loField IsNot loSubmitter) Then Continue For
                ' Only the checked attribute in the markup counts, not a live checked state as in
                ' a browser.
                If (lsType = "checkbox" Or lsType = "radio") AndAlso Not loField.HasAttribute("checked") Then Continue For
                ' A select has no value of its own here, so its value attribute (empty when
                ' absent) is sent instead of the chosen option as a browser sends.
                Dim lsValue = New HtmlElement(Me, loField).value
                loFields.Add(Uri.EscapeDataString(lsName) & "=" & Uri.EscapeDataString(CStr(lsValue)))
            Next
            Dim lsAction = If(loForm.GetAttribute("action"), "")
            Dim lsUrl = New Uri(New Uri(If(Browser?.LocationURL, "http://localhost/")), lsAction).ToString()
            Dim lsBody = String.Join("&", loFields)
            If If(loForm.GetAttribute("method"), "get").ToLowerInvariant() = "post" Then
                Browser.Navigate(lsUrl, PostData:=lsBody)
            Else
                Browser.Navigate(lsUrl.Split("?"c)(0) & "?" & lsBody)
            End If
        End Sub
    End Class
End Namespace

Namespace SHDocVw
    <ComVisible(True), ProgId("InternetExplorer.Application")>
    Public Class InternetExplorer
        ''' <summary>The open browser windows, which GetObject(, "InternetExplorer.Application") attaches to.</summary>
        Public Shared ReadOnly Running As New List(Of InternetExplorer)
        Private ReadOnly moDocument As New MSHTML.HtmlDocument()

        Public Sub New()
            moDocument.Browser = Me
            Running.Add(Me)
        End Sub
        ''' <summary>
        ''' Setting it shows nothing, since no window exists.
        ''' </summary>
        Public Property Visible As Object = False
        ''' <summary>
        ''' Always False, since Navigate has loaded the page before it returns, unlike the browser,
        ''' which loads in the background.
        ''' </summary>
        Public ReadOnly Property Busy As Boolean = False
        ''' <summary>4 once a page has loaded, 0 before.</summary>
        Public Property ReadyState As Integer
        Public Property LocationURL As String = ""
        Public ReadOnly Property Document As MSHTML.HtmlDocument
            Get
                Return moDocument
            End Get
        End Property

        ''' <summary>Loads the page synchronously; a file path or file: URL is read from disk.</summary>
        Public Sub Navigate(URL As String, Optional Flags As Object = Nothing, Optional TargetFrameName As Object = Nothing, Optional PostData As Object = Nothing, Optional Headers As Object = Nothing)
            Dim lsHtml As String
            If IO.File.Exists(Scripting.FileSystemObject.Local(URL)) Then
                lsHtml = IO.File.ReadAllText(Scripting.FileSystemObject.Local(URL))
            Else
                Using loClient As New WebClient() With {.Encoding = Text.Encoding.UTF8}
                    If PostData IsNot Nothing Then
                        loClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                        lsHtml = loClient.UploadString(URL, CStr(PostData))
                    Else
                        lsHtml = loClient.DownloadString(URL)
                    End If
                End Using
            End If
            ' The requested URL is kept, not the one reached after any redirect, which a browser
            ' would report.
            LocationURL = URL
            moDocument.Load(lsHtml)
            ReadyState = 4
        End Sub
        Public Sub Quit()
            Running.Remove(Me)
        End Sub
    End Class
End Namespace
