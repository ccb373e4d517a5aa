' Stand-in for System.Data.OleDb, which Mono does not implement, with the ACE and Jet providers
' that read Excel files: the workbook named by the connection string's Data Source is read
' through MiniExcel. Only the members that Form1 calls are here.
Imports System.Data.Common
Imports MiniExcelLibs

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Friend ReadOnly Property DataSource As String
            Get
                Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
                Return CStr(builder("Data Source"))
            End Get
        End Property

        Public Sub Open()
            If Not IO.File.Exists(DataSource) Then
                Throw New IO.FileNotFoundException("ファイルが見つかりません: " & DataSource, DataSource)
            End If
        End Sub

        ''' <summary>
        ''' One row a sheet, in workbook order, its TABLE_NAME the sheet's name followed by "$".
        ''' </summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim table As New DataTable
            table.Columns.Add("TABLE_NAME")
            For Each sheetName As String In MiniExcel.GetSheetNames(DataSource)
                table.Rows.Add(sheetName & "$")
            Next
            Return table
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        ''' <summary>
        ''' Runs SELECT * FROM [sheet$] with HDR=YES: the sheet's first row gives the column names.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim text As String = SelectCommand.CommandText
            Dim start As Integer = text.IndexOf("["c) + 1
            Dim sheetName As String = text.Substring(start, text.LastIndexOf("$]") - start)
#Disable Warning BC40000 ' Obsolete only because it reads the whole sheet, which Fill does too.
            Dim sheet As DataTable = MiniExcel.QueryAsDataTable(SelectCommand.Connection.DataSource, useHeaderRow:=True, sheetName:=sheetName)
#Enable Warning BC40000
            dataTable.Load(sheet.CreateDataReader())
            Return sheet.Rows.Count
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
