Imports System.CodeDom.Compiler
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Module mFunctions

	''' <summary>
	''' Loads the page in a hidden Internet Explorer, so text comes from the rendered DOM. A zero
	''' row or column number returns the whole table. Otherwise a single cell is returned.
	''' </summary>
	Public Function FGetHtmlTableIe3(strUrl As String, lngTableNo As Long, lsPatternsToRemove As String, llRowNo As Long, llColNo As Long) As Object
		' Gets the content of an HTML table. Slow but works as the doc is rendred - primary table is 1. (lngTableNo)

		' strUrl			the url to get the table from
		' lngTableNo		the table number to extract - 1 is the first
		' lsPatternsToRemove	items to be stripped rfrom the output - essentially non-printing characters
		' llRowNo			the row number to return - to save having to process the entire table when required (Row is 1st item)
		' llColNo			the column number to return - to save having to process the entire table when required (Column is 1st item)
		Dim lrReturn As Object

		Dim objIE As Object
		Dim objHTMLDocument As Object
		Dim objTable As Object
		Dim objTR As Object, objColumn As Object
		Dim objCollectionTR As Object

		Dim lngTableCount As Long
		Dim lngRowCount As Long, lngColumnCount As Long
		Dim lngMaxRowCount As Long, lngMaxColumnCount As Long
		Dim lngWaitCount As Long
		' This fixed buffer caps the table at 10001 rows by 101 columns. A larger table raises an
		' index error, which closes the browser and goes on to the caller.
		Dim larHTMLCells(10000, 100) As Object
		Dim larOutputArray As Object
		Dim llRowCounter As Long, llColCounter As Long

		On Error GoTo L0
		objIE = CreateObject("InternetExplorer.Application")
		objIE.Visible = False

		objIE.Navigate(strUrl)

		lngTableCount = 0
		lngRowCount = 0
		lngColumnCount = 0
		' Pause until page completely loads
		Do While objIE.readyState <> 4 AndAlso lngWaitCount < 10000 ' 4: complete
			lngWaitCount = lngWaitCount + 1
		Loop

		objHTMLDocument = objIE.Document

		' Get a collection of the TABLEs on objHTMLDocument 
		For Each objTable In objHTMLDocument.getElementsByTagName("table")

			' Only the requested table (1-based) is read. Every table is still counted, so the
			' position stays correct.
			If lngTableCount = lngTableNo - 1 Then
				' Get a collection of the TRs in objTable
				For Each objTR In objTable.getElementsByTagName("tr")

					' Loop through each TD in objTR
					For Each objColumn In objTR.getElementsByTagName("td")
						larHTMLCells(lngRowCount, lngColumnCount) = objColumn.innertext
						If lsPatternsToRemove <> "" Then larHTMLCells(lngRowCount, lngColumnCount) = FRegexpPatternsToReplace(objColumn.innertext, lsPatternsToRemove)
						lngColumnCount = lngColumnCount + 1
					Next
					' The widest row sets the output width. Cells missing from shorter rows stay
					' Nothing.
					If lngColumnCount > lngMaxColumnCount Then lngMaxColumnCount = lngColumnCount

					' Increment count of the rows
					lngRowCount = lngRowCount + 1
					' reset collumn count
					lngColumnCount = 0
				Next

			End If

			' Rows are only counted inside the requested table, so this maximum equals that
			' table's row count.
			If lngRowCount > lngMaxRowCount Then lngMaxRowCount = lngRowCount

			' increment table count
			lngTableCount = lngTableCount + 1
			lngRowCount = 0
		Next

		Dim C As Object
		' If fewer tables exist than requested, both maxima stay 0 and this becomes an empty
		' 0-by-0 array.
		C = New Object(lngMaxRowCount - 1, lngMaxColumnCount - 1) {}
		For llRowCounter = LBound(C, 1) To UBound(C, 1)
			For llColCounter = LBound(C, 2) To UBound(C, 2)
				C(llRowCounter, llColCounter) = larHTMLCells(llRowCounter, llColCounter)
			Next
		Next

		' The product is zero when either number is 0, which selects the whole table.
		If llRowNo * llColNo = 0 Then
			lrReturn = C
		Else
			lrReturn = C(llRowNo - 1, llColNo - 1)
		End If

		objIE.Quit()

		objIE = Nothing
		objHTMLDocument = Nothing
		Return lrReturn
L0:
		' The hidden browser is closed on failure too, and the error goes on to the caller.
		Dim liError As Integer = Err.Number, lsError As String = Err.Description
		If Not IsNothing(objIE) Then objIE.Quit()
		Err.Raise(liError, , lsError)

	End Function

	''' <summary>
	''' The third argument False makes the GET synchronous, so this call blocks until the response
	''' arrives.
	''' </summary>
	Private Function FTxtFromUrl(lsUrl As String) As Object
		'Function to Read Source Code from URL and return as Text

		Dim objXmlHttp As Object
		objXmlHttp = CreateObject("MSXML2.XMLHTTP")
		objXmlHttp.Open("GET", lsUrl, False)
		objXmlHttp.send()
		Return objXmlHttp.responsetext
	End Function

	''' <summary>
	''' Returns one string per element, running from "&lt;name" through the first following
	''' "&lt;/name&gt;". With no match the array is empty. An unclosed element ends the scan.
	''' </summary>
	Private Function FHtmlElementsToTable(lsText As String, ByVal lsElementName As String) As Object
		'Function to extract the html elements between the <element> and </element> tags - good for tables for tr and td
		Dim hits() As Object = New Object() {}
		Dim index As Integer = 1
		Dim tableStartLoc As Integer = 0
		Dim tableEndLoc As Integer = 0
		Dim counter As Integer = -1
		While True
			tableStartLoc = InStr(index, lsText, "<" & lsElementName)
			If tableStartLoc = 0 Then Exit While


			tableEndLoc = InStr(tableStartLoc + 1, lsText, "</" & lsElementName & ">")
			If (tableEndLoc > 0) Then
				' The extra length covers the closing tag. For "tr" that is 2 + 2 + 1 = 5
				' characters, the length of "</tr>".
				Dim tableHTML As String = Mid(lsText, tableStartLoc, tableEndLoc - tableStartLoc + 2 + Len(lsElementName) + 1)

				' Increase the length of the array and move the table into the array 
				counter = counter + 1
				ReDim Preserve hits(counter)
				hits(counter) = tableHTML

				' The next search resumes just after the closing tag, so elements are never
				' returned twice.
				index = tableEndLoc + 3 + Len(lsElementName)

			Else
				Exit While
			End If
		End While
		'TO RETURN AN ARRAY OF TABLES
		Return hits
	End Function

	Friend Function FGetHtmlTableDataset(lsUrl As String, Optional liTableNo As Long = 1, Optional lsPatternsToRemove As String = "") As Object
		Dim lasValues(0, 0) As Object

		'Declare new dataset objects
		Dim dsSource As DataSet
		Dim dtTable As System.Data.DataTable
		Dim drRow As System.Data.DataRow
		Dim dcCol As DataColumn
		Dim strDataString As String
		Dim intTableCtr, intRowCtr, intCellCtr As Short

		' get table and place in dataset

		On Error GoTo ErrorHandler

		dsSource = FConvertHtmlTablesToDataSet(lsUrl)

		intTableCtr = 0
		intRowCtr = 0
		intCellCtr = 0

		Dim lasRows() As Object
		For Each dtTable In dsSource.Tables
			' Tables are added to the DataSet unnamed, so they get the default names Table1,
			' Table2, and so on. That makes liTableNo 1-based.
			If dtTable.TableName = "Table" & CStr(liTableNo) Then
				ReDim lasValues(dtTable.Rows.Count - 1, dtTable.Columns.Count - 1)
				For Each drRow In dtTable.Rows

					For Each dcCol In dtTable.Columns
						If lsPatternsToRemove <> "" Then
							lasValues(intRowCtr, intCellCtr) = FRegexpPatternsToReplace(drRow(dcCol), lsPatternsToRemove)
						Else
							lasValues(intRowCtr, intCellCtr) = drRow(dcCol)
						End If
						intCellCtr = intCellCtr + 1
					Next
					intRowCtr = intRowCtr + 1
					intCellCtr = 0
				Next
				intTableCtr = intTableCtr + 1
				intRowCtr = 0
				intCellCtr = 0


			End If
		Next

		Dim C(0, 0) As Object
		ReDim C(UBound(lasValues), UBound(lasValues, 2))
		For rr As Integer = LBound(C, 1) To UBound(C, 1)
			For cc As Integer = LBound(C, 2) To UBound(C, 2)
				C(rr, cc) = lasValues(rr, cc) ' the patterns were applied above
				If C(rr, cc) = "#NULL" Then
					C(rr, cc) = "."
				End If
			Next
		Next

		FGetHtmlTableDataset = C
		GoTo Finish

' Errors are returned as "#0:" plus the message, so a formula cell shows a code instead of
' failing.
ErrorHandler:
		' only if error
		FGetHtmlTableDataset = "#0:" & Err().Description

Finish:
		dsSource = Nothing
		dtTable = Nothing
		drRow = Nothing
		dcCol = Nothing

	End Function
	'Function to Read Screen Scrape Online data into an xml or other format? 
	'Selects the tables in the source and converts them to datable objects using FConvertHTMLtablestoDataSet
	'It reads through the dataset populating the array with cell values
	'Each table object has a tablename and caption each of which could be used to mine the data and I could format extraction based on these
	'e.g. <tabe name=FX caption=GBP/USD>
	Private Function FConvertHtmlTablesToDataSet(ByVal HTML As String) As System.Data.DataSet

		' These patterns are non-greedy and run with Singleline, so "." crosses line breaks and
		' each match stops at the first closing tag. A nested table therefore ends at its inner
		' close.
		Dim tbl_pattern As String = "<table[^>]*>(.*?)</table>"
		Dim th_pattern As String = "<th[^>]*>(.*?)</th>"
		Dim tr_pattern As String = "<tr[^>]*>(.*?)</tr>"
		Dim td_pattern As String = "<td[^>]*>(.*?)</td>"

		'Declare new dataset objects
		Dim dsSource As New DataSet
		Dim dtTable As System.Data.DataTable
		Dim drRow As System.Data.DataRow

		Dim strDataString As String
		Dim intColCount As Integer
		Dim intRowCtr, intCellCtr As Short
		Dim blnHeader As Boolean = False
		Dim intRowCount As Integer = 0
		Dim intColumnCount As Integer = 0

		HTML = FGetDataText(HTML, "\s", "", "", "")

		Dim TableList As MatchCollection

		TableList = Regex.Matches(HTML, tbl_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

		For Each table As Match In TableList
			intRowCount = 0
			blnHeader = False

			dtTable = New DataTable()

			' When any <th> is present, header cells name the columns and the first <tr> is
			' skipped. Duplicate header texts make Columns.Add throw.
			If table.Value.Contains("<th") Then
				blnHeader = True

				Dim CellList As MatchCollection = Regex.Matches(table.Value, th_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

				For Each cell As Match In CellList
					dtTable.Columns.Add(cell.Groups(1).ToString)
				Next
			Else
				' Without headers, the width is the <td> count of the first <tr>. A table with no
				' <tr> throws on the (0) index.
				intColCount = Regex.Matches( _
							  Regex.Matches( _
							  Regex.Matches(table.Value, tbl_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)(0).ToString, tr_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)(0).ToString, td_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline).Count

				For i As Integer = 1 To intColCount
					dtTable.Columns.Add("Column " & i)
				Next
			End If

			Dim RowList As MatchCollection = Regex.Matches(table.Value, tr_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

			For Each row As Match In RowList
				If (intRowCount = 0 And blnHeader = True) Then
				Else
					drRow = dtTable.NewRow()
					intColumnCount = 0

					Dim ColList As MatchCollection = Regex.Matches(row.Value, td_pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline)

					For Each cell As Match In ColList
						' A row with more <td> cells than the table has columns throws here.
						drRow(intColumnCount) = cell.Groups(1).ToString
						intColumnCount = intColumnCount + 1
					Next

					dtTable.Rows.Add(drRow)
				End If

				intRowCount = intRowCount + 1
			Next

			dsSource.Tables.Add(dtTable)
		Next

		Return dsSource

	End Function

	''' <summary>
	''' Reads every &lt;tr&gt;/&lt;td&gt; in the page body and ignores liTableNo. llRowNo and
	''' llColNo are reset and reused as fill cursors.
	''' </summary>
	Private Function FGetHtmlTableError(lsUrl As String, Optional liTableNo As Long = 1, Optional llRowNo As Long = 0, Optional llColNo As Long = 0) As Object
		Dim larHTMLcells(0, 0) As Object
		Dim lsHtml As String
		Dim lsCellContents As String
		Dim ldRows As Long, ldCells As Long, cc As Long
		Dim lcColumns As Long
		Dim objHTML, objXML, objBody, objRows, objCells, objCell

		On Error GoTo ErrorHandler
		objHTML = CreateObject("htmlfile")
		objXML = CreateObject("MSXML2.XMLHTTP")

		llRowNo = 0
		llColNo = 0
		'set xml object And get HTML 
		objXML.Open("GET", lsUrl, False)

		objXML.send()
		lsHtml = objXML.responseText

		'set HTML doc With retrieved HTML 
		objHTML.body.innerHTML = lsHtml

		objXML = Nothing

		'keep references to rows In objHTML.body 
		objRows = objHTML.body.getElementsByTagName("tr")
		ldRows = objRows.Length

		'keep references to cells In objHTML.body 
		objCells = objHTML.body.getElementsByTagName("td")
		' The width is ldCells / ldRows rounded up, so that every cell has a place when rows differ
		' in length. For example, 10 cells over 4 rows gives 2.5, which becomes 3. Zero rows makes
		' the conversion overflow, which lands in ErrorHandler.
		ldCells = objCells.Length

		'calculate number of columns 
		lcColumns = Math.Ceiling(ldCells / ldRows)

		'create output array 
		ReDim larHTMLcells(ldRows - 1, lcColumns - 1)

		'loop each cell, store its contents into the output array 
		For Each objCell In objCells
			If InStr(1, objCell.outerHTML, "<", vbTextCompare) > 0 Then
				'grab cell content - a silly way to strip styling 
				lsCellContents = objCell.innerText


				'put the cell contents into the output array 
				larHTMLcells(llRowNo, llColNo) = lsCellContents

				'increas the cell count 
				llColNo = llColNo + 1

				'check for When to begin working With just columns 
				If llColNo > lcColumns - 1 Then
					' Cells fill the array row by row, wrapping after lcColumns.
					llColNo = 0
					llRowNo = llRowNo + 1
				End If
			End If
		Next objCell

		FGetHtmlTableError = larHTMLcells
		GoTo Finish

ErrorHandler:
		FGetHtmlTableError = "#0:" & Err().Description

Finish:
		objHTML = Nothing
		objXML = Nothing
		objRows = Nothing
		objCells = Nothing
		objCell = Nothing

	End Function

	''' <summary>
	''' Returns the raw HTML text of the nth table, not parsed cells. If liTableNo is 0 or the table
	''' is not found, the result is the string "0".
	''' </summary>
	Private Function FGetHtmlTable1(lsUrl As String, Optional liTableNo As Integer = 1, Optional liRowNo As Integer = 0, Optional liColNo As Integer = 0) As Object
		Dim lrReturn As Object
		Dim lsHtml As String
		Dim lsArrayOfTables() As String
		Dim lsCellContents As String = 0
		Dim objHttp As Object
		Dim liTagPos As Integer
		Dim liTableStart As Integer
		Dim liTableEnd As Integer
		Dim lsTagName As String
		Dim lsIndices() As String
		Dim llDoc As Long, llCtr As Long = 0

		On Error GoTo ErrorHandler
		lsTagName = "table"

		'Create XMLHTTP object
		objHttp = CreateObject("MSXML2.XMLHTTP")
		objHttp.Open("GET", lsUrl, False)

		objHttp.send()
		lsHtml = objHttp.responseText

		If liTableNo <> 0 Then
			For llCtr = 1 To liTableNo
				' The search is case-insensitive. Each pass starts one character past the previous
				' hit, so the loop lands on the nth "<table".
				liTagPos = InStr(liTagPos + 1, lsHtml, "<" & lsTagName, vbTextCompare)
				If liTagPos = 0 Then Exit For
			Next

			'get the table 
			If liTagPos > 0 Then
				liTableStart = liTagPos
				liTableEnd = InStr(liTableStart + 1, lsHtml, "</" & lsTagName, vbTextCompare)
				lsCellContents = Mid(lsHtml, liTableStart, liTableEnd - liTableStart + Len(lsTagName) + 2)
			End If
		End If

		FGetHtmlTable1 = lsCellContents
		GoTo Finish

ErrorHandler:
		FGetHtmlTable1 = "#0:" & Err().Description

Finish:

		objHttp = Nothing

	End Function

	''' <summary>
	''' Walks document.all in document order and identifies elements by the text of their default
	''' string.
	''' </summary>
	Private Function FGetHtmlTableIE(lsUrl As String, Optional liTableNo As Integer = 1, Optional liRowNo As Integer = 0, Optional liColNo As Integer = 0) As Object
		'Function to access IE to extract a table based on its order (col and row no currently ignored)
		Dim larHTMLcells As Object
		Dim larHTMLcellsFull As Object
		Dim lrReturn As Object
		Dim lsCellContents As String
		Dim objIE, objTag, objCol As Object
		Dim objEle As Object
		Dim lmCell, lmRow As Long, lmIECells As Long, lmCellRows As Long, lmCellCols As Long
		Dim lmCellRowsFull As Long, lmCellColsFull As Long
		Dim lmColCounter As Integer

		larHTMLcells = Nothing
		larHTMLcellsFull = Nothing

		On Error GoTo ErrorHandler

		lmCellRows = -1
		lmCellCols = -1
		'Open the URL in a hidden IE instance
		lmColCounter = 0

		objIE = CreateObject("InternetExplorer.Application")

		With objIE
			.AddressBar = False
			.StatusBar = False
			.MenuBar = False
			.Toolbar = 0
			.Visible = 0

			.Navigate(lsUrl)
		End With

		'Because presumably our page hasn't loaded yet, we need to pause until it has finally loaded:
		While objIE.Busy
		End While

		objEle = objIE.document.all

		For Each objTag In objEle.all
			'check With running code that tables (count tables that are encountered by TABLE TAG and increment COL counter for ROWS And cell counter For tables)
			If objTag = "[object HTMLTableElement]" Then
				lmColCounter = lmColCounter + 1
			End If

			' Rows and cells are recorded only while the running table count equals liTableNo. The
			' next table element ends the capture.
			If lmColCounter = liTableNo Then
				If objTag = "[object HTMLTableRowElement]" Then
					lmCellRows = lmCellRows + 1
					If lmCellRows > lmCellRowsFull Then lmCellRowsFull = lmCellRows
					lmCellCols = -1
				End If
				If objTag = "[object HTMLTableDataCellElement]" Then
					lmCellCols = lmCellCols + 1
					If lmCellCols > lmCellColsFull Then lmCellColsFull = lmCellCols
					' ReDim Preserve can only grow the last dimension, so rows stay fixed at 0 to
					' 100.
					ReDim Preserve larHTMLcells(100, lmCellColsFull)

					larHTMLcells(lmCellRows, lmCellCols) = objTag.innertext
				End If
			End If
		Next
		' The requested table was captured when the page has at least that many tables.
		If lmColCounter >= liTableNo Then
			' Trims the buffer to the rows and columns actually seen.
			ReDim Preserve larHTMLcellsFull(lmCellRowsFull, lmCellColsFull)

			For lmCellRows = LBound(larHTMLcellsFull, 1) To UBound(larHTMLcellsFull, 1)
				For lmCellCols = LBound(larHTMLcellsFull, 2) To UBound(larHTMLcellsFull, 2)
					larHTMLcellsFull(lmCellRows, lmCellCols) = larHTMLcells(lmCellRows, lmCellCols)
				Next
			Next
			FGetHtmlTableIE = larHTMLcellsFull
			GoTo Finish
		Else
			' When the page has fewer tables than requested, the result is "#" followed by the
			' requested number.
			FGetHtmlTableIE = "#" & liTableNo
			GoTo Finish
		End If

ErrorHandler:
		FGetHtmlTableIE = "#0:" & Err().Description
Finish:
		objEle = Nothing

		Call objIE.Quit()
		objIE = Nothing

	End Function

End Module
