' Stand-in for Microsoft.Office.Interop.Excel, which needs Excel and COM: there are neither here.
' A workbook keeps its cells in memory; Open reads an .xlsx file and Save writes one, through
' MiniExcel. Only the members that Form1 calls are here.
Imports MiniExcelLibs

Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown
        xlToRight
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Add() As Workbook
            Dim book As New Workbook
            book.Sheets.Add(New Worksheet With {.Name = "Sheet1"})
            Return book
        End Function

        Public Function Open(fileName As String) As Workbook
            Dim book As New Workbook With {.FileName = fileName}
            For Each sheetName As String In MiniExcel.GetSheetNames(fileName)
                Dim sheet As New Worksheet With {.Name = sheetName}
                Dim r As Integer = 0
                For Each row As IDictionary(Of String, Object) In MiniExcel.Query(fileName, useHeaderRow:=False, sheetName:=sheetName)
                    r += 1
                    For Each cell In row
                        ' The keys are the column letters.
                        sheet.SetValue(r, Worksheet.ColumnNumber(cell.Key), cell.Value)
                    Next
                Next
                book.Sheets.Add(sheet)
            Next
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend FileName As String
        Friend ReadOnly Sheets As New List(Of Worksheet)

        Public ReadOnly Property Worksheets(index As Integer) As Worksheet
            Get
                Return Sheets(index - 1)
            End Get
        End Property

        Public Sub SaveAs(fileName As String)
            Me.FileName = fileName
            Save()
        End Sub

        Public Sub Save()
            Dim book As New Dictionary(Of String, Object)
            For Each sheet As Worksheet In Sheets
                book(sheet.Name) = sheet.Rows()
            Next
            MiniExcel.SaveAs(FileName, book, printHeader:=False, overwriteFile:=True)
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384
        Public Property Name As String
        Friend ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)
        Friend ReadOnly TextCells As New HashSet(Of (Integer, Integer))

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxColumn)
            End Get
        End Property

        ''' <summary>
        ''' A range from cell1 to cell2, each a Range or an address such as "A1".
        ''' </summary>
        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = If(TypeOf cell1 Is Range, cell1, AddressRange(CStr(cell1)))
                Dim last As Range = If(cell2 Is Nothing, first, If(TypeOf cell2 Is Range, cell2, AddressRange(CStr(cell2))))
                Return New Range(Me, Math.Min(first.Row, last.Row), Math.Min(first.Column, last.Column),
                                 Math.Max(first.LastRow, last.LastRow), Math.Max(first.LastColumn, last.LastColumn))
            End Get
        End Property

        Private Function AddressRange(address As String) As Range
            Dim letters As String = address.TrimEnd("0123456789".ToCharArray()).ToUpper()
            Dim r As Integer = CInt(address.Substring(letters.Length))
            Dim c As Integer = ColumnNumber(letters)
            Return New Range(Me, r, c, r, c)
        End Function

        ''' <summary>
        ''' The number of a column named by letters: A is 1, Z is 26, AA is 27.
        ''' </summary>
        Friend Shared Function ColumnNumber(letters As String) As Integer
            Dim c As Integer = 0
            For Each letter As Char In letters
                c = c * 26 + AscW(letter) - AscW("A"c) + 1
            Next
            Return c
        End Function

        ''' <summary>
        ''' An empty value empties the cell; a cell formatted "@" keeps its value as text.
        ''' </summary>
        Friend Sub SetValue(r As Integer, c As Integer, value As Object)
            If value Is Nothing OrElse IsDBNull(value) OrElse value.ToString() = "" Then
                Values.Remove((r, c))
            ElseIf TextCells.Contains((r, c)) Then
                Values((r, c)) = value.ToString()
            Else
                Values((r, c)) = value
            End If
        End Sub

        ''' <summary>
        ''' The rows from 1 to the last filled one, each with the columns from 1 to the last filled one.
        ''' </summary>
        Friend Function Rows() As List(Of Dictionary(Of String, Object))
            Dim lastRow As Integer = 0
            Dim lastColumn As Integer = 0
            For Each key In Values.Keys
                lastRow = Math.Max(lastRow, key.Item1)
                lastColumn = Math.Max(lastColumn, key.Item2)
            Next
            Dim result As New List(Of Dictionary(Of String, Object))
            For r As Integer = 1 To lastRow
                Dim row As New Dictionary(Of String, Object)
                For c As Integer = 1 To lastColumn
                    Dim value As Object = Nothing
                    Values.TryGetValue((r, c), value)
                    row(c.ToString()) = value
                Next
                result.Add(row)
            Next
            Return result
        End Function
    End Class

    Public Class Range
        Private ReadOnly sheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly LastRow As Integer
        Friend ReadOnly LastColumn As Integer

        Friend Sub New(sheet As Worksheet, row As Integer, column As Integer, lastRow As Integer, lastColumn As Integer)
            Me.sheet = sheet
            Me.Row = row
            Me.Column = column
            Me.LastRow = lastRow
            Me.LastColumn = lastColumn
        End Sub

        ''' <summary>
        ''' The cell at row and column, counted from the range's top left cell; setting it sets
        ''' the cell's value.
        ''' </summary>
        Default Public Property Item(row As Integer, column As Integer) As Object
            Get
                Return New Range(sheet, Me.Row + row - 1, Me.Column + column - 1, Me.Row + row - 1, Me.Column + column - 1)
            End Get
            Set(value As Object)
                sheet.SetValue(Me.Row + row - 1, Me.Column + column - 1, value)
            End Set
        End Property

        ''' <summary>
        ''' "@" makes the range's cells text cells, and turns the values already in them into text.
        ''' </summary>
        Public WriteOnly Property NumberFormat As String
            Set(value As String)
                For r As Integer = Row To LastRow
                    For c As Integer = Column To LastColumn
                        If value = "@" Then
                            sheet.TextCells.Add((r, c))
                            If sheet.Values.ContainsKey((r, c)) Then sheet.SetValue(r, c, sheet.Values((r, c)))
                        Else
                            sheet.TextCells.Remove((r, c))
                        End If
                    Next
                Next
            End Set
        End Property

        ''' <summary>
        ''' As Ctrl+arrow: from a filled cell with a filled neighbour, the last filled cell of that
        ''' block; otherwise the next filled cell, or the sheet's edge.
        ''' </summary>
        Public Function [End](direction As XlDirection) As Range
            Dim dr As Integer = If(direction = XlDirection.xlDown, 1, 0)
            Dim dc As Integer = If(direction = XlDirection.xlToRight, 1, 0)
            Dim r As Integer = Row
            Dim c As Integer = Column
            If sheet.Values.ContainsKey((r, c)) AndAlso sheet.Values.ContainsKey((r + dr, c + dc)) Then
                Do While sheet.Values.ContainsKey((r + dr, c + dc))
                    r += dr
                    c += dc
                Loop
            Else
                Do While r + dr <= Worksheet.MaxRow AndAlso c + dc <= Worksheet.MaxColumn
                    r += dr
                    c += dc
                    If sheet.Values.ContainsKey((r, c)) Then Exit Do
                Loop
            End If
            Return New Range(sheet, r, c, r, c)
        End Function

        ''' <summary>
        ''' Empties the range's cells and drops their format.
        ''' </summary>
        Public Sub Clear()
            For Each key In sheet.Values.Keys.ToList()
                If key.Item1 >= Row AndAlso key.Item1 <= LastRow AndAlso key.Item2 >= Column AndAlso key.Item2 <= LastColumn Then
                    sheet.Values.Remove(key)
                End If
            Next
            sheet.TextCells.RemoveWhere(Function(key) key.Item1 >= Row AndAlso key.Item1 <= LastRow AndAlso key.Item2 >= Column AndAlso key.Item2 <= LastColumn)
        End Sub
    End Class
End Namespace
