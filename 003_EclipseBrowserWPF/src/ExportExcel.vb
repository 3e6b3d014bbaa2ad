Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Win32

Module ExportExcel

    Sub ExportArrayToExcel(ByRef arr(,) As Object)
        'RUNS ON THE THREAD OF THE APARTMENT

        Try
            Dim xlApp = CType(CreateObject("Excel.Application"), Excel.Application)
            Dim xlWrkBk = xlApp.Workbooks.Add()
            'Delete extra worksheets until only one sheet is left
            Do Until xlWrkBk.Worksheets.Count <= 1 'leaves 1 worksheet in the workbook
                xlWrkBk.Worksheets(1).delete
            Loop

            ' Dumps array into a worksheet (always sheet 1)
            ' and automatically expands the range as needed.
            Dim wks As Excel.Worksheet = xlWrkBk.Worksheets(1)
            ' Range runs from A1 to (rows, cols), so a 3 x 2 array fills A1:B3 in one assignment
            ' instead of cell by cell.
            wks.Range(xlApp.Cells(1, 1).address, xlApp.Cells(arr.GetLength(0), arr.GetLength(1)).address).value = arr
            ' Hands the instance to the user, so Excel stays open after this method returns.
            xlApp.usercontrol = True
            xlApp.visible = True

        Catch ex As Exception
            MessageBox.Show(ex.Message, "ERROR: EXPORT TO EXCEL", vbOKOnly, vbCritical)
        End Try

    End Sub
    Sub ExportArrayToASCII(ByRef arr(,) As Object)
        Dim SW As StreamWriter = Nothing

        Try
            ' Open a file for output 

            Dim SFD = New Microsoft.Win32.SaveFileDialog
            SFD.AddExtension = True
            SFD.Filter = "Comma separated values files (*.csv)|*.csv|Tab separated ASCII files (*.txt)|*.txt"
            ' ShowDialog returns a Nullable Boolean; Cancel gives False and nothing is written.
            If SFD.ShowDialog() Then

                ' Any extension other than .csv gets tab delimiters.
                Dim delimiter_is_comma = Path.GetExtension(SFD.FileName).ToLower = ".csv"
                Dim Value As Double

                SW = File.CreateText(SFD.FileName)

                For Row = 0 To arr.GetLength(0) - 1   'do each row
                    Dim line = ""
                    For Col = 0 To arr.GetLength(1) - 1   'do each col
                        If Col > 0 Then line += If(delimiter_is_comma, ",", vbTab)

                        ' A cell holding Nothing throws here; the message box reports it and the
                        ' rows written so far are kept.
                        If Double.TryParse(arr(Row, Col).ToString(), Value) Then
                            ' Numeric text is rewritten, so "007" becomes "7". CSV uses the
                            ' invariant culture so the decimal separator is never a comma; tab
                            ' files use the current culture.
                            line += If(delimiter_is_comma, Value.ToString(System.Globalization.NumberFormatInfo.InvariantInfo), Value.ToString())
                        Else
                            line += If(delimiter_is_comma, CSVField(arr(Row, Col).ToString()), arr(Row, Col).ToString())
                        End If

                    Next
                    SW.WriteLine(line)

                Next

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ERROR: EXPORT TO ASCII", vbOKOnly, vbCritical)
        Finally
            'CLOSE THE FILE
            If SW IsNot Nothing Then SW.Close()
        End Try


    End Sub

    ''' <summary>
    ''' A CSV field: text that holds a comma, quote or line break is quoted, with its quotes doubled.
    ''' </summary>
    Function CSVField(text As String) As String
        If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return text
        Return """" & text.Replace("""", """""") & """"
    End Function

End Module
