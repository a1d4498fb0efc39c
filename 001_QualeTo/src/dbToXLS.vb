' Converts a delimited text file into a one-sheet Excel package with the OfficeOpenXml library,
' turning each field into a typed cell value with a matching number format. convertCSVtoXLS runs
' the whole process. It builds the shared culture object and reads the file line by line. For each
' cell it either applies the caret-separated per-column settings held in the public fields, or
' guesses numbers, currency, percentages and dates through IsDBNumeric, dbIsCurrency, IsPercentage
' and dbIsDate. Only convertCSVtoXLS creates the culture object, so the helpers that read it
' depend on that call having run first. ProcessInputString can fill the public fields by name from
' a "key = value | key = value" string before conversion.
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Table


''' <summary>
''' Settings live in public fields. The column-related string settings are lists separated by "^",
''' and the n-th entry applies to the n-th column of every data row.
''' </summary>
Public Class dbToXLS
    Public csvPath As String = ""
    Public excelPath As String = ""
    Public wks As String = ""
    Public firstRowIsHeader As Boolean = True
    Public presentTable As Boolean = False
    ''' <summary>
    ''' tableFormat, formatDelimiter, textDelimiterASCI and rowDelimiterASCI have no declared type,
    ''' so they are Object, and a value assigned through ProcessInputString stays a string.
    ''' </summary>
    Public tableFormat = ""
    Public formatDelimiter = ","
    ''' <summary>
    ''' Character code of the text qualifier; 0 means fields are not quoted.
    ''' </summary>
    Public textDelimiterASCI = 0
    Public rowDelimiterASCI = 13
    ''' <summary>
    ''' Culture name used for number separators, the currency symbol added in dbIsCurrency, and the
    ''' pattern lists built by getDateMasks.
    ''' </summary>
    Public dataCulture As String = "en-AU"
    ''' <summary>
    ''' Per-column type codes handled in the cell loop: "S" text, "D" date, "T" time, "N" number; an
    ''' empty entry lets the type be guessed.
    ''' </summary>
    Public columnType As String = ""
    Public dateFormat As String = ""
    Public timeFormat As String = ""
    ''' <summary>
    ''' Per-column count of fixed decimal places, e.g. an entry "2" yields the format part "0.00".
    ''' </summary>
    Public decimals As String = ""
    ''' <summary>
    ''' Prefix and suffix entries are literal text that is stripped from the value before parsing
    ''' and shown again through the number format.
    ''' </summary>
    Public prefix As String = ""
    Public groupSeparator As String = ""
    Public decimalSeparator As String = ""
    Public suffix As String = ""
    Public textEncoding As String = "UTF8"
    Private textDelimiter As String = ""
    Private delimiter As String = ""
    Private lastDateFormat As String = ""
    Private lastTimeFormat As String = ""
    Private dateFormatList() As String
    ''' <summary>
    ''' Shared culture. Column group and decimal separators are written into it, so a separator set
    ''' for one column stays in effect for every later column and row of the same run.
    ''' </summary>
    Dim myCultureInfo As System.Globalization.CultureInfo
    ''' <summary>
    ''' Filled by getDateMasks from the current culture.
    ''' </summary>
    Private dates As List(Of String)
    Private times As List(Of String)
    Private datesandtimes As List(Of String)
    Private combinedList As List(Of String)

    ''' <summary>
    ''' Reads csvPath, writes excelPath with one worksheet named wks, and returns "OK" once the
    ''' package is saved; errors from reading, number conversion or saving are not caught here.
    ''' </summary>
    Public Function convertCSVtoXLS() As String
        
        Dim rowCount As Integer = 1
        Dim colCount As Integer = 1
        Dim myParams As New ExcelTextFormat()


        ' Must come before getDateMasks and before any cell is processed, because both read
        ' myCultureInfo.
        myCultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture(dataCulture)
        getDateMasks()
        myParams.Culture = myCultureInfo

        ' Removes any existing output so the package starts from a fresh file; a failed delete is
        ' ignored and processing continues.
        Try
            If System.IO.File.Exists(excelPath) Then
                System.IO.File.Delete(excelPath)
            End If
        Catch ex As Exception

        End Try

        Dim fPath = "-"
        colCount = 1
        rowCount = 1
        Dim cellValue = Nothing
        If textDelimiterASCI = 0 Then
            textDelimiter = ""
        Else
            textDelimiter = Chr(textDelimiterASCI)
        End If

        ' With a qualifier, fields are split on qualifier+delimiter+qualifier, e.g. code 34 with
        ' "," splits on the three-character sequence `","`. Commas inside quoted fields survive,
        ' and the outer qualifiers on the first and last fields are trimmed in the loop.
        If textDelimiter = "" Then
            delimiter = formatDelimiter
        Else
            delimiter = textDelimiter & formatDelimiter & textDelimiter
        End If

        myParams.Delimiter = formatDelimiter
        myParams.EOL = Chr(rowDelimiterASCI)
        If textDelimiter <> "" Then
            myParams.TextQualifier = textDelimiter
        End If
        Dim package = New ExcelPackage(New IO.FileInfo(excelPath))
        Dim ws As ExcelWorksheet
        ws = package.Workbook.Worksheets.Add(wks)

        ' Only the exact value "UTF8" is recognised; anything else reads with Encoding.Default.
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        If textEncoding = "UTF8" Then enc = System.Text.Encoding.UTF8
        Dim columnFormat = Nothing
        ' Each per-column setting is split once before reading. An empty setting leaves its array
        ' Nothing, which the cell loop treats as not configured for any column.
        If Len(columnType) > 0 Then
            columnFormat = Split(columnType, "^")
        End If
        Dim columnDateFormat = Nothing
        If Len(dateFormat) > 0 Then
            columnDateFormat = Split(dateFormat, "^")
        End If
        Dim columnTimeFormat = Nothing
        If Len(timeFormat) > 0 Then
            columnTimeFormat = Split(timeFormat, "^")
        End If
        Dim columnNumbers = Nothing
        If Len(decimals) > 0 Then
            columnNumbers = Split(decimals, "^")
        End If
        Dim columnGroupSeparator = Nothing
        If Len(groupSeparator) > 0 Then
            columnGroupSeparator = Split(groupSeparator, "^")
        End If
        Dim columnDecimalSeparator = Nothing
        If Len(decimalSeparator) > 0 Then
            columnDecimalSeparator = Split(decimalSeparator, "^")
        End If
        Dim columnPrefix = Nothing
        If Len(prefix) > 0 Then
            columnPrefix = Split(prefix, "^")
        End If
        Dim columnSuffix = Nothing
        If Len(suffix) > 0 Then
            columnSuffix = Split(suffix, "^")
        End If

        Using reader As New StreamReader(csvPath, enc)
            Dim iRowCounter As Integer = 0
            Dim csvRow As String
            ' ReadLine returns Nothing at end of file. iRowCounter serves as the worksheet row, so
            ' sheet rows match file lines one to one.
            Do
                csvRow = reader.ReadLine
                If Not IsNothing(csvRow) Then
                    iRowCounter += 1
                    Dim csvSplit As Object = Split(csvRow, delimiter)
                    ' The width is taken from each line, so rows may differ. The value left after
                    ' the last line sizes the table range.
                    colCount = UBound(csvSplit) + 1
                    For i = 1 To colCount
                        cellValue = csvSplit(i - 1)
                        If textDelimiter <> "" Then
                            ' A field that is only the qualifier is what remains of an empty
                            ' quoted field at either end, e.g. `"a",""` splits into `"a` and `"`,
                            ' and the second becomes empty.
                            If cellValue = textDelimiter Then
                                cellValue = ""
                            Else
                                ' Only the first field still carries a leading qualifier and only
                                ' the last a trailing one, because the split consumed the inner
                                ' ones: `"a","b"` gives `"a` and `b"`, trimmed to a and b.
                                If i = 1 Then cellValue = Mid(cellValue, 2)
                                If i = colCount And Len(cellValue) > 0 Then cellValue = Left(cellValue, Len(cellValue) - 1)
                            End If
                        End If
                        Dim cSymbol = ""
                        Dim cVal As Double = Nothing
                        Dim cPos = 1
                        Dim cNegative = ""
                        Dim defCurPrefix = "#,##0.########"
                        Dim defCurSuffix = "#,##0"
                        Dim columnDateMask As String = Nothing
                        Dim columnTimeMask As String = Nothing
                        Dim myDate As Date = Nothing
                        Dim myTime As Date = Nothing
                        ' The starting currency mask depends on whether the raw text has a ".":
                        ' "#,##0.########" if so, otherwise "#,##0".
                        Dim curMask = defCurPrefix
                        If InStr(cellValue, ".") < 1 Then
                            curMask = defCurSuffix
                        End If
                        If (firstRowIsHeader = False Or (firstRowIsHeader = True And iRowCounter > 1)) AndAlso Len(cellValue) > 0 Then
                            Dim bColumnFormat = False
                            ' A column counts as typed only when columnType has a non-empty entry
                            ' at this position.
                            If Not IsNothing(columnFormat) Then
                                If columnFormat(i - 1).Length > 0 Then bColumnFormat = True
                            End If
                            If bColumnFormat = True Then
                                Select Case columnFormat(i - 1)
                                    Case "S"
                                        cellValue = CStr(cellValue)
                                    Case "D"
                                        ' The mask comes from getDateFormat and the text is parsed
                                        ' exactly with the current culture (provider Nothing). On
                                        ' success the cell holds a Date and reuses the mask as its
                                        ' Excel format, with .NET "tt" rewritten to Excel's
                                        ' "AM/PM" and a space appended. Otherwise the text is
                                        ' kept.
                                        columnDateMask = getDateFormat(cellValue, i - 1)
                                        Dim dateMask As Object = columnDateMask
                                        If Not IsNothing(dateMask) Then
                                            If DateTime.TryParseExact(cellValue, dateMask, Nothing, Globalization.DateTimeStyles.None, myDate) Then

                                                cellValue = myDate
                                                ws.Cells(iRowCounter, i).Style.Numberformat.Format = Replace(dateMask & " ", "tt", "AM/PM")
                                            Else
                                                cellValue = CStr(cellValue)
                                            End If
                                        Else
                                            cellValue = CStr(cellValue)
                                        End If
                                    Case "T"
                                        ' Same as the date case but with the time mask and no
                                        ' trailing space.
                                        columnTimeMask = getTimeFormat(cellValue, i - 1)
                                        Dim timeMask As Object = columnTimeMask
                                        If Not IsNothing(timeMask) Then
                                            If DateTime.TryParseExact(cellValue, timeMask, Nothing, Globalization.DateTimeStyles.None, myTime) Then
                                                cellValue = myTime
                                                ws.Cells(iRowCounter, i).Style.Numberformat.Format = Replace(timeMask, "tt", "AM/PM")
                                            Else
                                                cellValue = CStr(cellValue)
                                            End If
                                        Else
                                            cellValue = CStr(cellValue)
                                        End If
                                    Case "N"
                                        Dim bDecimals = False
                                        Dim bGroups = False
                                        Dim bCurrency = False
                                        Dim curDecimals = "0"
                                        Dim iDecimalCount As Object = Nothing
                                        Dim curPrefix = ""
                                        Dim curSuffix = ""
                                        ' Builds the fixed-decimal part, e.g. entry "3" gives
                                        ' "0.000" and sets bCurrency; "0" or an empty entry leaves
                                        ' "0".
                                        If Not IsNothing(columnNumbers) Then
                                            Dim icolDecimals = columnNumbers(i - 1)
                                            If icolDecimals.Length > 0 Then
                                                If icolDecimals > 0 Then
                                                    curDecimals = curDecimals & "."
                                                    bCurrency = True
                                                    For d As Integer = 1 To icolDecimals
                                                        curDecimals = curDecimals & "0"
                                                    Next
                                                End If
                                            End If
                                        End If

                                        ' Writes the separator into the shared culture and adds
                                        ' grouping, so two decimals become "#,##0.00".
                                        If Not IsNothing(columnGroupSeparator) Then
                                            Dim icolGS = columnGroupSeparator(i - 1)
                                            If icolGS.Length > 0 Then
                                                myCultureInfo.NumberFormat.NumberGroupSeparator = icolGS
                                                curDecimals = "#,##" & curDecimals
                                            End If
                                        End If
                                        If Not IsNothing(columnDecimalSeparator) Then
                                            Dim icolDS = columnDecimalSeparator(i - 1)
                                            If icolDS.Length > 0 Then
                                                myCultureInfo.NumberFormat.NumberDecimalSeparator = icolDS
                                            End If
                                        End If
                                        ' The prefix is removed from every place in the value and
                                        ' put back as escaped format text, e.g. prefix "R" turns
                                        ' "R12" into "12" with format part "\R".
                                        If Not IsNothing(columnPrefix) Then
                                            Dim icolPrefix = columnPrefix(i - 1)
                                            If icolPrefix.Length > 0 Then
                                                bDecimals = True
                                                curPrefix = "\" & icolPrefix
                                                cellValue = Replace(cellValue, icolPrefix, "")

                                            End If
                                        End If
                                        If Not IsNothing(columnSuffix) Then
                                            Dim icolSuffix = columnSuffix(i - 1)
                                            If icolSuffix.Length > 0 Then
                                                bGroups = True
                                                curSuffix = "\" & icolSuffix
                                                cellValue = Replace(cellValue, icolSuffix, "")
                                            End If
                                        End If
                                        ' Automatic symbol detection is used only when neither
                                        ' prefix nor suffix is configured. A symbol found at the
                                        ' start becomes the format prefix, otherwise the suffix,
                                        ' and it is then removed from the text.
                                        Dim bisCur As Object = (Not bDecimals And Not bGroups)
                                        Dim isCur = dbIsCurrency(cellValue, cSymbol, cVal, cPos, cNegative)
                                        If bisCur And isCur Then
                                            If cPos = 1 Then
                                                curPrefix = "\" & cSymbol
                                            Else
                                                curSuffix = "\" & cSymbol
                                            End If
                                            cellValue = Replace(cellValue, cSymbol, "")
                                        End If
                                        ' The culture's decimal separator decides Double or Int64.
                                        ' For example, decimals "2", group ",", "$1,234.50": when
                                        ' dbIsCurrency accepts it, this gives format "\$#,##0.00"
                                        ' and value 1234.5. Without configured decimals ".###" is
                                        ' appended, giving up to three optional places.
                                        If (InStr(cellValue, myCultureInfo.NumberFormat.NumberDecimalSeparator) > 0) Then
                                            If bCurrency Then
                                                ws.Cells(iRowCounter, i).Style.Numberformat.Format = curPrefix & curDecimals & curSuffix
                                                cellValue = Convert.ToDouble(cellValue, myCultureInfo.NumberFormat)
                                            Else
                                                curDecimals = curDecimals & ".###"
                                                ws.Cells(iRowCounter, i).Style.Numberformat.Format = curPrefix & curDecimals & curSuffix
                                                cellValue = Convert.ToDouble(cellValue, myCultureInfo.NumberFormat)
                                            End If

                                        Else
                                            ws.Cells(iRowCounter, i).Style.Numberformat.Format = curPrefix & curDecimals & curSuffix
                                            ' Group separators are removed before the Int64
                                            ' conversion, e.g. "1,234" with "," becomes 1234.
                                            cellValue = CStr(cellValue).Replace(myCultureInfo.NumberFormat.NumberGroupSeparator, "")
                                            cellValue = Convert.ToInt64(cellValue, myCultureInfo.NumberFormat)
                                        End If
                                End Select
                            Else
                                ' The guessed plain number is stored as Double or Int64 in the
                                ' same way as the "N" case, but no number format is set.
                                If IsDBNumeric(cellValue) Then
                                    If InStr(cellValue, myCultureInfo.NumberFormat.NumberDecimalSeparator) > 0 Then
                                        cellValue = Convert.ToDouble(cellValue, myCultureInfo.NumberFormat)
                                    Else
                                        cellValue = CStr(cellValue).Replace(myCultureInfo.NumberFormat.NumberGroupSeparator, "")
                                        cellValue = Convert.ToInt64(cellValue, myCultureInfo.NumberFormat)

                                    End If
                                Else

                                    ' Currency guess: the mask gets as many zero places as the
                                    ' text after the first "." has characters, e.g. "€12.345"
                                    ' gives "#,##0.000" and format "€#,##0.000". The cell takes
                                    ' cVal, which gets the symbol-free text written back through
                                    ' the ByRef Object parameter.
                                    Dim prefixAndSuffix = dbIsCurrency(cellValue, cSymbol, cVal, cPos, cNegative)
                                    If prefixAndSuffix Then

                                        Dim myDecimals() As String = Split(curMask, ".")
                                        Dim myNumber() As String = Split(cellValue, ".")
                                        If myNumber.Length > 1 Then
                                            curMask = myDecimals(0) & "." & Replace(Space(Len(myNumber(1))), " ", "0")
                                        Else
                                            curMask = defCurSuffix
                                        End If

                                        If cPos = 1 Then
                                            ws.Cells(iRowCounter, i).Style.Numberformat.Format = cSymbol & curMask
                                        Else
                                            ws.Cells(iRowCounter, i).Style.Numberformat.Format = curMask & cSymbol

                                        End If
                                        cellValue = cVal

                                    ElseIf IsPercentage(cellValue, cPos) Then
                                        Dim myDecimals() As String = Split(curMask, ".")
                                        Dim myNumber() As String = Split(cellValue, ".")
                                        If myNumber.Length > 1 Then
                                            curMask = myDecimals(0) & "." & Replace(Space(Len(myNumber(1))), " ", "0")
                                        Else
                                            curMask = defCurSuffix
                                        End If

                                        If cPos = 2 Then
                                            cellValue = Left(cellValue, Len(cellValue) - 1) / 100
                                            ws.Cells(iRowCounter, i).Style.Numberformat.Format = curMask & "%"
                                        End If
                                        If cPos = 1 Then
                                            cellValue = Mid(cellValue, 2) / 100
                                            ws.Cells(iRowCounter, i).Style.Numberformat.Format = "%" & curMask
                                        End If

                                    Else
                                        ' The date fallback works only when a date mask exists for
                                        ' this column, or one mask exists for all columns;
                                        ' otherwise dbIsDate returns False and the text stays.
                                        Dim isDateTime = dbIsDate(cellValue, columnDateMask, myDate, i - 1)
                                        If isDateTime Then
                                            If Not IsNothing(columnDateMask) Then
                                                cellValue = myDate
                                                ws.Cells(iRowCounter, i).Style.Numberformat.Format = Replace(columnDateMask, "tt", "AM/PM")
                                            Else
                                                cellValue = CStr(cellValue)
                                            End If
                                        Else
                                            cellValue = CStr(cellValue)

                                        End If
                                    End If

                                End If

                            End If
                        End If
                        ' Every written cell, header and empty cells included, is aligned to the
                        ' top.
                        ws.Cells(iRowCounter, i).Style.VerticalAlignment = OfficeOpenXml.Style.ExcelVerticalAlignment.Top
                        If Type.GetTypeCode(cellValue.GetType) = TypeCode.String Then

                            ' "|CSV1310|" marks an embedded line break. It is replaced by CR LF,
                            ' and the cell is set to wrap and filled as rich text so the break
                            ' shows.
                            If InStr(cellValue, "|CSV1310|") > 0 Then
                                ws.Cells(iRowCounter, i).Style.WrapText = True
                                cellValue = Replace(cellValue, "|CSV1310|", Chr(13).ToString & Chr(10).ToString)
                                ws.Cells(iRowCounter, i).RichText.Add(cellValue)
                            Else
                                ws.Cells(iRowCounter, i).Value = cellValue
                            End If
                        Else
                            ws.Cells(iRowCounter, i).Value = cellValue
                        End If
                        ' Empty text is cleared to Nothing so blank fields leave truly empty
                        ' cells.
                        If Len(ws.Cells(iRowCounter, i).Value) < 1 Then

                            ws.Cells(iRowCounter, i).Value = Nothing

                        End If

                    Next
                End If
            Loop While csvRow IsNot Nothing
            ' Counts every line read, header included; this sets the table's last row.
            rowCount = iRowCounter
            reader.Close()
        End Using

        If firstRowIsHeader = True Then
            ws.HeaderFooter.FirstHeader.LeftAlignedText = ""
            ws.HeaderFooter.FirstHeader.RightAlignedText = ""

        End If
        ' The table spans A1 to (rowCount, colCount) and is always named "table1". The style is
        ' looked up by name, and an unmatched name gives 0.
        If presentTable = True And Len(tableFormat) > 0 Then
            If LCase(tableFormat) <> "none" Then
                Dim tStyle As Integer = GetTableStyleConstant(GetType(TableStyles), tableFormat)
                Dim myRange = ws.Cells(1, 1, rowCount, colCount)
                Dim myTable = ws.Tables.Add(myRange, "table1")

                myTable.TableStyle = tStyle
            End If
        End If
        ' Repeated header texts get a suffix whenever tableFormat is set, is not "none" and there
        ' is a header row, even without presentTable. One counter serves all duplicates: headers
        ' A, A, B, B become A, A_1, B, B_2.
        If LCase(tableFormat) <> "none" And tableFormat <> "" And firstRowIsHeader Then
            Dim iStart As ExcelCellAddress = ws.Dimension.Start
            Dim iEnd As ExcelCellAddress = ws.Dimension.End
            Dim iCounter As Integer = 0
            For i = 1 To iEnd.Column
                For j = 1 To iEnd.Column
                    If i <> j And ws.Cells(1, i).Text = ws.Cells(1, j).Text Then
                        iCounter = iCounter + 1
                        ws.Cells(1, j).Value = ws.Cells(1, j).Text & "_" & CStr(iCounter)
                    End If
                Next
            Next
        End If
        ' Column widths are fitted to the content of the whole used range, so this needs at least
        ' one written cell.
        ws.Cells(ws.Dimension.Address).AutoFitColumns()

        ' Writes to the FileInfo given when the package was created.
        package.Save()
        Return "OK"

    End Function

    ''' <summary>
    ''' Rejects text containing "%", "$" or an upper-case "E", leaving percentages, dollar amounts
    ''' and exponent forms to the other detectors. The result is the Integer flag boxed as Object:
    ''' -1 for numeric (True converted), 0 otherwise. Callers test it with If.
    ''' </summary>
    Public Function IsDBNumeric(thisVal) As Object
        If InStr(thisVal, "%") > 0 Or InStr(thisVal, "$") > 0 Or InStr(thisVal, "E") > 0 Then Return False

        Dim iTest As Integer = 0
        Dim bTest As Integer = 0
        Try
            ' Double.TryParse uses the current thread culture; only its success flag is used, and
            ' the parsed value lands in an Integer that is ignored.
            bTest = Double.TryParse(thisVal.ToString, iTest)
        Catch ex As Exception
            Return False
        End Try
        If bTest Then
            Dim newValue As Object
            Try

                ' A second check by conversion type picks CDbl when a "." is present and CLng
                ' otherwise, e.g. "12.5" and "1200". A conversion failure turns the result to 0.
                If InStr(thisVal, ".") > 0 Then
                    newValue = CDbl(thisVal)
                Else
                    newValue = CLng(thisVal)

                End If
            Catch ex As Exception
                bTest = False
            End Try

        End If
        IsDBNumeric = bTest

    End Function
    ''' <summary>
    ''' A trailing "%" sets curPos to 2 and a leading one sets it to 1. The remaining text must pass
    ''' IsDBNumeric. curPos may be changed even when False is returned, so callers read it only
    ''' after a True result.
    ''' </summary>
    Private Function IsPercentage(myCellText As String, ByRef curPos As Integer) As Boolean
        If Right(myCellText, 1) = "%" Then
            curPos = 2
            Dim isNum As String = Left(myCellText, Len(myCellText) - 1)
            If IsDBNumeric(isNum) Then Return True
            Return False
        ElseIf Left(myCellText, 1) = "%" Then
            curPos = 1
            Dim isNum As String = Mid(myCellText, 2)
            If IsDBNumeric(isNum) Then Return True
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Outputs are reset first, so a False result leaves "", 0, 0 and "". The text is only
    ''' inspected, and the caller strips the symbol itself.
    ''' </summary>
    Public Function dbIsCurrency(thisVal As Object, ByRef sSymbol As Object, ByRef sVal As Object, ByRef iPos As Object, ByRef curNegative As Object) As Object
        sSymbol = ""
        sVal = 0
        iPos = 0

        curNegative = ""
        Dim currencySymbols() As String = {
                "$", "€", "¥", "£",
                "₽", "₹", "₱", "₩",
                  "₺", "฿", "₿", "₴",
                    "₸", "₮", "₡", "₫",
                    "₵", "₭", "₾", "₦"
            }

        ' The sign is recorded and removed before the symbol check, so "-$5" gives symbol "$",
        ' position 1 and value "-5".
        If Left(thisVal, 1) = "-" Then
            curNegative = "-"
            thisVal = Mid(thisVal, 2)
        End If
        ' Grows the list by one slot for the culture's own symbol. Only one character is compared
        ' at each end, so a symbol longer than one character never matches.
        ReDim Preserve currencySymbols(currencySymbols.Length)
        currencySymbols(currencySymbols.Length - 1) = myCultureInfo.NumberFormat.CurrencySymbol

        Dim leftChar As String = Left(thisVal, 1)
        Dim rightChar As String = Right(thisVal, 1)

        Dim symbolIndex As Integer = Array.IndexOf(currencySymbols, leftChar)
        Dim symbolIndex2 As Integer = Array.IndexOf(currencySymbols, rightChar)

        If symbolIndex < 0 And symbolIndex2 < 0 Then Return False

        Dim mySymbol As String = ""
        ' When both ends hold a symbol, the leading one wins; every occurrence of the chosen
        ' symbol is then removed.
        If symbolIndex > -1 Then
            iPos = 1
            mySymbol = leftChar
        Else
            iPos = 2
            mySymbol = rightChar
        End If

        Dim myVal = curNegative & Replace(thisVal.ToString, mySymbol, "")

        ' sVal is returned as text with the sign restored, and the caller converts it.
        If IsDBNumeric(myVal) Then
            sSymbol = mySymbol
            sVal = myVal
            Return True
        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Builds date, time and combined pattern lists from myCultureInfo, which must already be set.
    ''' Fixed extra patterns are added: the en-US branch adds month-first numeric forms such as
    ''' "M/dd/yyyy", the other branch day-first forms.
    ''' </summary>
    Public Sub getDateMasks()
        dates = myCultureInfo.DateTimeFormat.GetAllDateTimePatterns("d"c).ToList
        times = myCultureInfo.DateTimeFormat.GetAllDateTimePatterns("t"c).ToList
        datesandtimes = myCultureInfo.DateTimeFormat.GetAllDateTimePatterns().ToList
        If myCultureInfo.Name <> "en-US" Then
            dates.Add("d/MMM/yyyy")
            dates.Add("d/MMMM/yyyy")
            dates.Add("d/MMM/yy")
            dates.Add("d/MMMM/yy")
            dates.Add("dd/MMM/yyyy")
            dates.Add("dd/MMMM/yyyy")
            dates.Add("dd/MMM/yy")
            dates.Add("dd/MMMM/yy")
            dates.Add("MMMM/yy")
            dates.Add("MMMM/yyyy")
            dates.Add("MMM/dd/yyyy")
            dates.Add("MMM/d/yyyy")
            dates.Add("MMM/dd/yy")
            dates.Add("MMM/d/yy")
            dates.Add("yyyy/MMM/d")
            dates.Add("yyyy/MMM/dd")
            dates.Add("yyyy/M/dd")
            dates.Add("yyyy/M/d")
            dates.Add("yyyy/MM/dd")
            dates.Add("yyyy/MM/d")
            dates.Add("dddd, d/MMMM/yy")
            dates.Add("dddd, d/MMMM/yyyy")
            dates.Add("dddd, dd/MMMM/yy")
            dates.Add("dddd, dd/MMMM/yyyy")
            dates.Add("dddd d/MMMM/yy")
            dates.Add("dddd d/MMMM/yyyy")
            dates.Add("dddd dd/MMMM/yy")
            dates.Add("dddd dd/MMMM/yyyy")

            times.Add("h:mm:ss tt")
            times.Add("hh:mm:ss tt")
            times.Add("H:mm:ss")
            times.Add("HH:mm:ss")
            times.Add("h:mm tt")
            times.Add("hh:mm tt")
            times.Add("H:mm")
            times.Add("HH:mm")
        Else
            dates.Add("MMM/d/yyyy")
            dates.Add("MMMM/d/yyyy")
            dates.Add("MMM/d/yy")
            dates.Add("MMMM/d/yy")
            dates.Add("MMM/dd/yyyy")
            dates.Add("MMMM/dd/yyyy")
            dates.Add("M/dd/yyyy")
            dates.Add("M/dd/yy")
            dates.Add("dd/MMM/yy")
            dates.Add("dd/MMM/yyyy")
            dates.Add("dd/MMMM/yy")
            dates.Add("d/MMMM/yy")
            dates.Add("d/MMM/yy")
            dates.Add("d/MMM/yyyy")
            dates.Add("d/MMMM/yyyy")
            dates.Add("MMMM/yy")
            dates.Add("MMMM/yyyy")
            dates.Add("MMM/dd/yyyy")
            dates.Add("MMM/d/yyyy")
            dates.Add("MMM/dd/yy")
            dates.Add("MMM/d/yy")
            dates.Add("yyyy/MMM/d")
            dates.Add("yyyy/MMM/dd")
            dates.Add("yyyy/M/dd")
            dates.Add("yyyy/M/d")
            dates.Add("yyyy/MM/dd")
            dates.Add("yyyy/MM/d")
            dates.Add("dddd, d/MMMM/yy")
            dates.Add("dddd, d/MMMM/yyyy")
            dates.Add("dddd, dd/MMMM/yy")
            dates.Add("dddd, dd/MMMM/yyyy")
            dates.Add("dddd d/MMMM/yy")
            dates.Add("dddd d/MMMM/yyyy")
            dates.Add("dddd dd/MMMM/yy")
            dates.Add("dddd dd/MMMM/yyyy")

            times.Add("h:mm:ss tt")
            times.Add("hh:mm:ss tt")
            times.Add("H:mm:ss")
            times.Add("HH:mm:ss")
            times.Add("h:mm tt")
            times.Add("hh:mm tt")
            times.Add("H:mm")
            times.Add("HH:mm")
        End If


        ' Each date pattern is copied with "-" and with a space in place of "/", tripling the
        ' list, e.g. "d/MMM/yyyy" also yields "d-MMM-yyyy" and "d MMM yyyy".
        Dim datesDash As List(Of String) = dates.ToList
        Dim datesSpace As List(Of String) = dates.ToList
        For i As Integer = 0 To dates.Count - 1

            datesDash(i) = datesDash(i).Replace("/", "-")
            datesSpace(i) = datesSpace(i).Replace("/", " ")

        Next
        dates = dates.Concat(datesDash).Concat(datesSpace).ToList
        ' combinedList puts the culture's full patterns first, then the dates, then the times.
        combinedList = datesandtimes.Concat(dates).Concat(times).ToList
    End Sub

    ''' <summary>
    ''' A dateFormat without "^" applies to every column. Otherwise the entry at colIndex is used,
    ''' and an empty entry or an empty setting gives Nothing.
    ''' </summary>
    Public Function getDateFormat(inputString As String, colIndex As Long) As String
        If Len(dateFormat) > 0 Then
            If InStr(dateFormat, "^") < 1 Then Return dateFormat
           
            Dim dateFormatList() As String = Split(dateFormat, "^")
            Dim myFormat As String = dateFormatList(colIndex)
            If myFormat.Length > 0 Then
                Return myFormat
            End If

        End If
        Return Nothing
        
    End Function

    ''' <summary>
    ''' Always indexed by column; an empty entry or empty setting gives Nothing.
    ''' </summary>
    Public Function getTimeFormat(inputString As String, colIndex As Long) As String
        If Len(timeFormat) > 0 Then

            Dim timeFormatList() As String = Split(timeFormat, "^")
            Dim myTime As String = timeFormatList(colIndex)
            If myTime.Length > 0 Then
                Return myTime
            End If
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Searches the public static fields of the type, which for the TableStyles enum are its
    ''' members, for one whose text equals value (case-sensitive). It returns GetHashCode, which for
    ''' an Integer-based enum member is its numeric value, or 0 when no name matches.
    ''' </summary>
    Public Function GetTableStyleConstant(type As Type, value As String) As Integer
        Dim fields = type.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public)
        Dim constVal As String
        For Each field In fields
            constVal = field.GetValue(Nothing).ToString
            If constVal = value Then Return field.GetValue(Nothing).GetHashCode()
        Next

        Return 0
    End Function
    ''' <summary>
    ''' The mask is passed back through myDateFormat so the caller can reuse it as the cell format.
    ''' Parsing is exact and uses the current culture.
    ''' </summary>
    Private Function dbIsDate(myCellText As String, ByRef myDateFormat As String, ByRef myDate As Date, colIndex As Long) As Boolean
        myDateFormat = getDateFormat(myCellText, colIndex)
        If IsNothing(myDateFormat) Then Return False
        If myDateFormat.Length > 0 Then
           
            Dim trySuccess As Boolean = System.DateTime.TryParseExact(myCellText, myDateFormat, Nothing, System.Globalization.DateTimeStyles.None, myDate)
            Return trySuccess

        Else

            Return False
        End If


    End Function
    ''' <summary>
    ''' Example: "wks = Data | firstRowIsHeader = False" sets wks to "Data" and firstRowIsHeader to
    ''' False. The separators must include the spaces. A piece that does not split into exactly two
    ''' parts is skipped, and names that match no public field (case-sensitive) are ignored.
    ''' </summary>
    Public Sub ProcessInputString(inputString As String, ByRef oParams As Object)


        Dim pairs() As String = Split(inputString, " | ")

        For Each pair In pairs
            Dim keyValue() As String = Split(pair, " = ")

            If keyValue.Length = 2 Then
                Dim properties As String = keyValue(0)
                Dim val As String = keyValue(1)

                ' Get the field from the object type params
                Dim prop = oParams.GetType().GetField(properties)

                ' Convert.ChangeType throws when the text does not fit the field type, e.g. "yes"
                ' for a Boolean field.
                If prop IsNot Nothing Then
                    ' Convert the string value to the field's type
                    Dim convertedValue As Object = Convert.ChangeType(val, prop.FieldType)


                    ' Set the field value on the params object
                    prop.SetValue(oParams, convertedValue)
                End If
            End If
        Next

    End Sub

End Class
