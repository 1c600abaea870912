Imports Microsoft
Imports System.Net
Imports System.IO

Partial Module mFunctions

    ''' <summary>
    ''' The result depends on myReturn. "1" or "" gives the parsed table with fill-down, and "0"
    ''' gives it without fill-down. "?" or any value ending in ":" gives the source text. Anything
    ''' else is used as a JScript property path on the parsed object, such as "rates[0].mid".
    ''' </summary>
    Public Function FGetDataJson(ByVal myUrl As String, Optional ByVal myReturn As String = "1")
        Dim objs
        Dim objd As New System.Net.WebClient
        Dim SourceStr As String
        ' Any runtime error, including a failed download or text that fails FIsJsonText, ends at
        ' L0. The result is "#FGDJ0:" plus the description, which is also kept in psErrorText.
        On Error GoTo L0

        ' An address or a file is read; JSON text given directly may hold addresses of its own.
        If InStr(1, myUrl, "http://", CompareMethod.Text) = 1 _
           Or
           InStr(1, myUrl, "https://", CompareMethod.Text) = 1 _
           Or
           InStr(1, myUrl, "file:///", CompareMethod.Text) = 1 _
           Or
           My.Computer.FileSystem.FileExists(myUrl) Then

            Dim reader As New StreamReader(objd.OpenRead(myUrl))
            ' Word files take their text from FGetWordText instead of from the opened stream.
            If UCase(Right(myUrl, 4)) = ".DOC" Or UCase(Right(myUrl, 5)) = ".DOCX" Then
                SourceStr = FGetWordText(myUrl)
            Else
                SourceStr = reader.ReadToEnd()
            End If
            reader.Close()
        Else
            SourceStr = myUrl
        End If

        If myReturn = "1" Or myReturn = "" Then
            Return (FGetDataJsonTableParser(SourceStr, True))
        ElseIf myReturn = "0" Then
            Return (FGetDataJsonTableParser(SourceStr, False))
        ElseIf myReturn = "?" Or Right(myReturn, 1) = ":" Then
            ' Text over 1000 characters is cut to its first 1000, behind a "#LONG! (1000): "
            ' marker.
            If Len(SourceStr) > 1000 Then
                Return ("#LONG! (1000): " + Left(SourceStr, 1000))
            Else
                Return (SourceStr)
            End If
        Else

            objs = CreateObject("scriptcontrol")
            objs.UseSafeSubset = True
            objs.Language = "JScript"
            ' Only text made of JSON tokens reaches the JScript Eval.
            If Not FIsJsonText(SourceStr) Then Err.Raise(5)
            objs.Eval("var obj=(" + SourceStr + ")")
            ' myReturn is appended after "obj." as it stands, so it must form a valid JScript
            ' member path.
            objs.AddCode("function myFun1(){return obj." + myReturn + ";}")

            Return (objs.Run("myFun1"))
        End If

        Exit Function
L0:
        psErrorText = "#FGDJ0:" + Err.Description
        Return psErrorText
    End Function

    ''' <summary>
    ''' Turns JSON text into a 2D array by repeatedly jumping to the nearest structural character.
    ''' Row 0 holds dotted column names, each "{" begins a new row and each "," moves one column
    ''' right. ba counts open lists, lKeys holds each list's key and lSKeys the column where that
    ''' list started.
    ''' </summary>
    Function FGetDataJsonTableParser(lsJson As String, Optional lbFillDown As Boolean = True)
        Dim llindex As Integer
        Dim llc, llb, lli, llS, llD, llv, llcol, llaux, lbc As Long
        Dim lResult, lResult2, lsfinal, lKeys, lSKeys
        Dim vl As String
        Dim ltitulo As String = ""
        Dim ba, lbb, lbf As Long
        Dim lbsubtitle As Boolean = False

        On Error GoTo L3

        ' Capacity is fixed at 1001 rows by 101 columns. Going past it raises an error that ends
        ' in the "#0:" result.
        ReDim lResult(1000, 100)
        ReDim lKeys(100)
        ReDim lSKeys(100)

        llc = 0
        ba = 0
        llc = 0
        llcol = 0
        llaux = 0
        lbc = 0

        ' Line feeds are removed so that values never carry them. Other whitespace is trimmed
        ' value by value.
        lsJson = LTrim(RTrim(Replace(lsJson, vbLf, "")))

        ' A top-level array gets the key "main" so it is handled like a named list. "main" is
        ' later stripped from column names.
        If Left(lsJson, 1) = "[" Then
            lsJson = "{main:" + lsJson + "}"
        End If

        Do            'Administrar Json

            lResult2 = ""
            ' InStr gives 0 for a missing character. Mapping that to Integer.MaxValue keeps it
            ' from winning the smallest-position tests below.
            llS = InStr(llindex + 1, lsJson, "{")
            If llS = 0 Then llS = Integer.MaxValue
            llD = InStr(llindex + 1, lsJson, "}")
            If llD = 0 Then llD = Integer.MaxValue
            llv = InStr(llindex + 1, lsJson, "[")
            If llv = 0 Then llv = Integer.MaxValue
            lli = InStr(llindex + 1, lsJson, "]")
            If lli = 0 Then lli = Integer.MaxValue
            llb = InStr(llindex + 1, lsJson, ",")
            If llb = 0 Then llb = Integer.MaxValue

            ' The average can equal Integer.MaxValue only when all five characters are missing.
            If (llS + llD + llv + lli + llb) / 5 = Integer.MaxValue Then Exit Do  'Termina Parseo

            If llS < llD And llS < llv And llS < lli And llS < llb Then 'Hay un Objeto

                llc = llc + 1

                llindex = llS

            ElseIf llD < llv And llD < lli And llD < llb And llD < llS Then 'Corte de un objeto

                ' The text since the last structural character is the object's final pair.
                vl = LTrim(RTrim(Mid(lsJson, llindex + 1, llD - llindex - 1)))

                If InStr(1, vl, ":") > 0 Then
                    lResult2 = Split(vl, ":", 2)
                    ' Only the first name seen fills a header cell, so later rows keep that name.
                    If Len(lResult(0, llcol)) = 0 Then
                        lResult(0, llcol) = ltitulo & IIf(Len(ltitulo) > 0, ".", "") & Replace(lResult2(0), Chr(34), "")
                    End If
                    lResult(llc, llcol) = lResult2(1)
                    ' The column is set to one before the list's start column. The "," that
                    ' follows a "}" then brings the next object back to that start column.
                    llcol = lSKeys(ba) - 1
                End If

                llindex = llD

            ElseIf llv < lli And llv < llb And llv < llS And llv < llD Then 'Hay una Lista

                ba = ba + 1

                vl = LTrim(RTrim(Mid(lsJson, llindex + 1, llv - llindex - 1)))

                If InStr(1, vl, ":") > 0 Then

                    lResult2 = Split(vl, ":", 2)

                    lKeys(ba) = Replace(ltitulo & IIf(Len(ltitulo) > 0, ".", "") & Replace(lResult2(0), Chr(34), ""), " ", "")
                    lSKeys(ba) = llcol
                    ' The prefix for nested names is built from every stored list key, with spaces
                    ' removed.
                    Dim result As String = Join(lKeys, " ")

                    ltitulo = Replace(Trim(result), " ", "")
                    ltitulo = Replace(ltitulo, "main", "")

                End If

                ' This offsets the increment made by the "{" that follows, so a list's first
                ' object stays on the current row.
                llc = llc - 1

                llindex = llv

            ElseIf lli < llb And lli < llS And lli < llD And lli < llv Then 'Corte de una lista, se reinicia

                vl = LTrim(RTrim(Mid(lsJson, llindex + 1, lli - llindex - 1)))

                If Len(vl) > 0 Then
                    If InStr(1, vl, ":") > 0 Then 'Hay un Par Atributo - Valor

                        lResult2 = Split(vl, ":", 2)

                        If Len(lResult(0, llcol)) = 0 Then
                            lResult(0, llcol) = Replace(ltitulo & IIf(Len(ltitulo) > 0, ".", "") & Replace(lResult2(0), Chr(34), ""), " ", "")
                        End If

                        lResult(llc, llcol) = lResult2(1)

                    Else
                        ' A bare value inside a list gets its own row, under the list's key.
                        llc = llc + 1
                        If Len(lResult(0, llcol)) = 0 Then
                            lResult(0, llcol) = lKeys(ba) ' a plain value has no key of its own, as in the "," branch
                        End If
                        lResult(llc, llcol) = vl
                        llcol = lSKeys(ba) - 1

                    End If
                Else
                    llcol = lSKeys(ba) - 1
                End If
                ba = ba - 1

                ' After leaving a list, the column goes to one before the enclosing list's start
                ' column.
                llcol = lSKeys(ba) - 1

                llindex = lli

            ElseIf llb < llS And llb < llD And llb < llv And llb < lli Then 'Estamos en medio de un item normal.

                vl = LTrim(RTrim(Mid(lsJson, llindex + 1, llb - llindex - 1)))

                If Len(vl) > 0 Then
                    If InStr(1, vl, ":") > 0 Then
                        lResult2 = Split(vl, ":", 2)
                        If Len(lResult(0, llcol)) = 0 Then
                            lResult(0, llcol) = Replace(ltitulo & IIf(Len(ltitulo) > 0, ".", "") & Replace(lResult2(0), Chr(34), ""), " ", "")
                        End If
                        lResult(llc, llcol) = lResult2(1)
                    Else
                        llc = llc + 1
                        If Len(lResult(0, llcol)) = 0 Then
                            lResult(0, llcol) = lKeys(ba)
                        End If

                        lResult(llc, llcol) = vl
                        llcol = lSKeys(ba) - 1
                    End If
                End If

                ' Each comma advances one column. lbc keeps the widest column reached, which later
                ' sizes the result.
                llcol = llcol + 1

                If llcol > lbc Then lbc = llcol

                llindex = llb

            End If

        Loop

        ' Fill-down copies the cell above into each empty cell. Values from an outer object
        ' therefore repeat on every row of its inner list.
        If lbFillDown Then
            ReDim lsfinal(llc, lbc)
            For lbf = 0 To llc
                For lbb = 0 To lbc

                    If Len(lResult(lbf, lbb)) = 0 Then
                        lResult(lbf, lbb) = lResult(lbf - 1, lbb)
                    End If
                    lsfinal(lbf, lbb) = LTrim(RTrim(lResult(lbf, lbb)))

                Next
            Next

            FGetDataJsonTableParser = lsfinal
        Else
            FGetDataJsonTableParser = lResult
        End If

        lResult = 0
        Exit Function

L3:
        ' Errors give a "#0:" string in place of an array.
        Return ("#0:" + Err.Description)

    End Function

End Module
