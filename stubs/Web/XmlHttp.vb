' Stand-in for the Windows HTTP objects (MSXML2.XMLHTTP, MSXML2.ServerXMLHTTP, WinHttp.WinHttpRequest.5.1),
' handing on to HttpWebRequest, so the proxy settings of the run apply.
Imports System.Net
Imports System.Runtime.InteropServices

Namespace MSXML2
    <ComVisible(True), ProgId("MSXML2.XMLHTTP")>
    Public Class XMLHTTP
        Private moRequest As HttpWebRequest
        Private msBody As String = ""
        Public ReadOnly Property readyState As Integer
            Get
                Return If(moRequest Is Nothing, 0, If(status = 0, 1, 4))
            End Get
        End Property
        Public Property status As Integer
        Public Property responseText As String = ""

        ''' <summary>
        ''' varAsync, bstrUser and bstrPassword are ignored: send always blocks and sends no
        ''' credentials, where MSXML honours them.
        ''' </summary>
        Public Sub open(bstrMethod As String, bstrUrl As String, Optional varAsync As Object = Nothing, Optional bstrUser As Object = Nothing, Optional bstrPassword As Object = Nothing)
            moRequest = CType(WebRequest.Create(bstrUrl), HttpWebRequest)
            moRequest.Method = bstrMethod.ToUpperInvariant()
            status = 0
        End Sub
        Public Sub setRequestHeader(bstrHeader As String, bstrValue As String)
            If bstrHeader.Equals("User-Agent", StringComparison.OrdinalIgnoreCase) Then
                moRequest.UserAgent = bstrValue
            ElseIf bstrHeader.Equals("Content-Type", StringComparison.OrdinalIgnoreCase) Then
                moRequest.ContentType = bstrValue
            Else
                moRequest.Headers(bstrHeader) = bstrValue
            End If
        End Sub
        ''' <summary>Sends synchronously; an HTTP error status is kept in status, as the object does.</summary>
        Public Sub send(Optional varBody As Object = Nothing)
            ' A Byte() body, which MSXML sends as is, fails at CStr here.
            Dim lsBody = If(varBody Is Nothing, "", CStr(varBody))
            ' HttpWebRequest sends no body with GET, as servers ignore one there.
            If lsBody <> "" And moRequest.Method <> "GET" Then
                Dim laBytes = Text.Encoding.UTF8.GetBytes(lsBody)
                Using loStream = moRequest.GetRequestStream()
                    loStream.Write(laBytes, 0, laBytes.Length)
                End Using
            End If
            Dim loResponse As HttpWebResponse
            Try
                loResponse = CType(moRequest.GetResponse(), HttpWebResponse)
            Catch loError As WebException When loError.Response IsNot Nothing
                loResponse = CType(loError.Response, HttpWebResponse)
            End Try
            Using loReader As New IO.StreamReader(loResponse.GetResponseStream())
                responseText = loReader.ReadToEnd()
            End Using
            status = CInt(loResponse.StatusCode)
            loResponse.Close()
        End Sub
    End Class

    <ComVisible(True), ProgId("MSXML2.ServerXMLHTTP")>
    Public Class ServerXMLHTTP
        Inherits XMLHTTP
    End Class
End Namespace

Namespace WinHttp
    <ComVisible(True), ProgId("WinHttp.WinHttpRequest.5.1")>
    Public Class WinHttpRequest
        Inherits MSXML2.XMLHTTP
    End Class
End Namespace
