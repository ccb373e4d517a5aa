' Converts an input CSV file into an output CSV file, using a column layout kept as an Excel
' workbook in the "layout" folder beside the executable. On load, the form checks a one-month
' usage limit stored in user settings, lists the layout workbooks in cmbPattern and loads the
' standard layout into dgv1. Browsing for a CSV reads it into CsvDataTable, builds a combo column
' from its header names and maps each layout row's stored column number to one of those names. The
' write button works out the output path from app settings and an optional ini file, loads the
' optional postal-day and TCONV lookup tables, and writes one line per input row through EditData,
' which calls usrFunction for formula cells. Patterns are added, updated and deleted as .xlsx
' files through Excel automation, and form-level fields such as saveFlg, ParaFlg, intLen1,
' intLen2, shStrDate and nowSeqDate carry state between these calls and across the rows of one
' run.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Data.OleDb

Public Class Form1
    ''' <summary>
    ''' Parsed input CSV, with one string column per header field. InitProc sets it to Nothing, and
    ''' cmbPattern_SelectedIndexChanged tests for Nothing so that it only remaps combo values once a
    ''' file has been read.
    ''' </summary>
    Dim CsvDataTable As New DataTable
    Public Declare Function GetPrivateProfileInt Lib "kernel32" Alias _
     "GetPrivateProfileIntA" (ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, ByVal nDefault As Integer, _
     ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ANSI ini reader used by btnCsvWrite_Click to read the "out" key. It returns the number of
    ''' characters copied into lpReturnedString, so 0 means the key is absent or empty, because the
    ''' default passed is "".
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias _
    "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpReturnedString As StringBuilder, _
    ByVal nSize As UInteger, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As UInteger

    ''' <summary>
    ''' Combo column that btnBrowse_Click swaps into dgv1. Item 0 is a single space meaning "no
    ''' input column", and items 1..n are the input header names, so an item's index equals the
    ''' 1-based input column number kept in grid cell 4.
    ''' </summary>
    Dim cmbCsvColumn As New DataGridViewComboBoxColumn
    Const outCsvPath As String = "c:\vbtest"
    ''' <summary>
    ''' Editing control whose SelectedIndexChanged is hooked while a 入力項目名 cell is being edited;
    ''' CellEndEdit unhooks it and sets this back to Nothing.
    ''' </summary>
    Dim dataGridViewComboBox As DataGridViewComboBoxEditingControl = Nothing
    Dim nowSeqDate As DateTime
    Dim intLen1 As Integer = 0
    Dim intLen2 As Integer = 0
    Dim shStrDate As String
    ''' <summary>
    ''' One-shot flag: the next cmbPattern_SelectedIndexChanged clears it and returns without
    ''' loading a layout. patternAdd sets it after saving, and patternDelete sets it before removing
    ''' the item.
    ''' </summary>
    Dim saveFlg As Boolean = False
    ''' <summary>
    ''' Rows from postk2.xlsx; PostCheck compares column 0 with the first two characters of an input
    ''' value and reads column 2 as a number of days.
    ''' </summary>
    Dim PostTable As New DataTable
    ''' <summary>
    ''' True once the shipping-date question has been answered in the current run; btnCsvWrite_Click
    ''' resets it to False before writing.
    ''' </summary>
    Dim ParaFlg As Boolean
    Dim TconvTable As New DataTable

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' All start-up work is in InitProc so that the load handler stays a single call.
        InitProc()
    End Sub

    'フォームロード処理
    Private Sub InitProc()
        'リース期間の確認
        Dim nowDate As String
        Dim expireDate As String
        Dim tmpDate As DateTime
        Dim ExeCheckPath As String
        Dim standardFile As String = "標準レイアウト"
        Dim strFullName As String

        ' Both strings use the current culture's short date format; the stored limit is one
        ' calendar month after the first run.
        tmpDate = DateTime.Now
        nowDate = tmpDate.ToShortDateString()
        tmpDate = DateTime.Now
        tmpDate = tmpDate.AddMonths(1)
        expireDate = tmpDate.ToShortDateString()

        ' An empty setting means this is the first run, so the limit is written and saved right
        ' away.
        If My.Settings.ExpireDate = "" Then
            My.Settings.ExpireDate = expireDate
            My.Settings.Save()
        Else
            If nowDate > My.Settings.ExpireDate Then
                MessageBox.Show("使用期限が過ぎましたのでこのプログラムは起動できません")
                Application.Exit()
            End If
        End If

        'EXEファイルのパス
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        'フォルダ
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")

        'パターンコンボボックスセット
        pCmbSet()

        '固定レイアウトにしておく
        cmbPattern.SelectedText = "標準レイアウト"
        '名前の変更でレイアウト読込
        strFullName = layOutDir.FullName & standardFile & ".xlsx"
        ' The standard layout is loaded before any CSV is chosen, so the grid shows the layout
        ' while the 入力項目名 column is not yet a combo of input headers.
        patternRead(strFullName, standardFile)

        'csvデータテーブル クリア
        CsvDataTable = Nothing
        ' Writing needs a loaded CSV, and delete/update need a picked pattern, so these three
        ' buttons start disabled; btnBrowse_Click and cmbPattern_SelectedIndexChanged enable them.
        btnCsvWrite.Enabled = False
        btnPatternDelete.Enabled = False
        btnPatternUpdate.Enabled = False
        ParaFlg = False

    End Sub

    'パターン選択コンボボックスセット
    Private Sub pCmbSet()

        ' Any failure, such as a missing layout folder, is shown in a message box and leaves the
        ' combo empty or partly filled.
        Try
            'EXEファイルのパス
            Dim ExeCheckPath As String
            ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
            'EXEがあるディレクトリ
            ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)

            'パターンコンボボックスセット
            Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")
            Dim layOutFileTmp As IO.FileInfo()
            ' The "*.xls*" mask matches .xls, .xlsx and .xlsm, and subfolders are searched as
            ' well.
            layOutFileTmp = layOutDir.GetFiles("*.xls*", SearchOption.AllDirectories)

            cmbPattern.Items.Clear()
            For Each Xfile In layOutFileTmp
                Dim tmpFile As String = Xfile.Name
                ' Keeps the text before the first dot, so "north.v2.xlsx" gives "north". A name
                ' with no dot makes InStr return 0, and Substring(0, -1) then throws into the
                ' Catch.
                tmpFile = tmpFile.Substring(0, InStr(tmpFile, ".") - 1)
                ' Names containing "$", such as the "~$" owner files Excel keeps beside an open
                ' workbook, are left out of the list.
                If InStr(tmpFile, "$") = 0 Then
                    cmbPattern.Items.Add(tmpFile)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    'CSVファイルを参照ボタンクリック(bntBrowse)
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click

        ' Only .csv and .txt files are offered, and the dialog itself rejects paths or files that
        ' do not exist.
        Dim ofd As New OpenFileDialog

        ofd.Filter = "CSVファイル(*.csv;*.txt)|*.csv;*.txt"
        ofd.FilterIndex = 1
        ofd.Title = "読み込むCSVファイルを選択してください"
        ofd.RestoreDirectory = True
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True

        If ofd.ShowDialog() = DialogResult.OK Then
            txtInCsvFile.Text = ofd.FileName

            '読み込みCSVテーブル作成
            CsvDataTable = InCsvRead(txtInCsvFile.Text)

            '入力項目名をcsvデータテーブルのカラム名にする。
            cmbDataCreate(CsvDataTable)
            ' The order matters: the new column is still named "CSV" while it is inserted, so
            ' Columns("入力項目名") finds the old column both for the insert position and for Remove.
            ' It is renamed only after the old column is gone.
            dgv1.Columns.Insert(dgv1.Columns("入力項目名").Index, cmbCsvColumn)
            dgv1.Columns.Remove("入力項目名")
            cmbCsvColumn.Name = "入力項目名"
            cmbCsvColumn.Width = 150

            'コンボボックスにデフォルトセット
            xlDataSet()

            ' Writing becomes possible only after a CSV has been read and mapped.
            btnCsvWrite.Enabled = True
        End If

    End Sub

    'データベースエンジン ACEOLEDB接続で
    '・レイアウトEXCELの読込
    '・tconv変換EXCELの読込

    Private Function xlRead(ByVal xlFileName As String, ByVal xlSheetName As String) As DataTable

        ' Reads a whole worksheet into a DataTable through OLE DB, with HDR=YES, so the sheet's
        ' first row becomes the column names. It uses the Jet provider for ".xls" and the ACE
        ' provider for everything else. On error it shows the message and returns whatever was
        ' filled, which can be an empty table.
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tmpInt As Integer
        Dim connStr As String
        Dim xlDt As New DataTable

        ' InStrRev is 1-based and Substring is 0-based, so for "a.xls" the dot is at 2 and
        ' Substring(2) gives "xls".
        tmpInt = InStrRev(xlFileName, ".")

        ' The test is case-sensitive, so "FILE.XLS" goes to the ACE branch.
        If xlFileName.Substring(tmpInt) = "xls" Then
            connStr = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + xlFileName _
                 + ";Extended Properties=""Excel 8.0;HDR=YES;"""
        Else
            connStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + xlFileName _
                 + ";Extended Properties=""Excel 12.0 Xml;HDR=YES"""
        End If

        Try

            Dim da As New OleDbDataAdapter

            conn.ConnectionString = connStr
            cmd.Connection = conn
            ' GetSheetName can return quoted names such as 'my sheet', so the quotes are removed
            ' before the name is wrapped in [ and $].
            If InStr(xlSheetName, "'") > 0 Then
                xlSheetName = xlSheetName.Replace("'", "")
            End If
            cmd.CommandText = "SELECT * FROM [" & xlSheetName & "$]"

            ''SQLコマンド設定
            da.SelectCommand = cmd

            ''データテーブルの取得
            da.Fill(xlDt)
            ' The adapter is disposed here, while the command and connection are closed in Finally
            ' whether or not Fill succeeded.
            da.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            'リソース解放
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
            End If

        End Try
        ' Callers cannot tell a failed read from an empty sheet, because both give a table with no
        ' rows.
        Return xlDt
    End Function

    '読み込んだcsvをcsv用データテーブルへ格納
    Private Function InCsvRead(ByVal csvFileName As String) As DataTable
        ' The first record supplies the column names and each later record becomes one row; every
        ' value is stored as a string. The file is decoded as Shift_JIS.
        Dim csvParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvFileName, System.Text.Encoding.GetEncoding("shift_jis"))
        Dim csvdTable As New DataTable
        Dim r As Integer = 0
        Dim c As Integer = 0
        Dim csvFields As String()
        Dim titleFlg As Boolean = True

        '区切り文字の設定
        csvParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
        ' TextFieldParser treats fields in double quotes as enclosed by default, so "a,b" inside
        ' quotes stays one field.
        csvParser.SetDelimiters(",")

        Try
            Do While Not csvParser.EndOfData
                csvFields = csvParser.ReadFields
                'ダブルクォーテーションを取り除く
                If titleFlg Then
                    For Each csvfValue As String In csvFields
                        ' Any double quotes still inside a field are removed, including escaped
                        ' ones.
                        Dim tmpvalue As String = csvfValue.Replace("""", "")
                        ' DataTable column names must be unique ignoring case, so a repeated
                        ' header makes Add throw. The Catch then shows the error and the table
                        ' keeps only the columns added so far.
                        csvdTable.Columns.Add(tmpvalue)
                        c += 1
                    Next
                    titleFlg = False
                Else
                    ' A record with more fields than the header throws when c passes the last
                    ' column, and the read stops there. A record with fewer fields leaves its last
                    ' cells as DBNull.
                    csvdTable.Rows.Add()
                    For Each csvfValue As String In csvFields
                        Dim tmpvalue As String = csvfValue.Replace("""", "")
                        csvdTable.Rows(r).Item(c) = tmpvalue
                        c += 1
                    Next
                    r += 1
                End If

                ' The field counter is reset for every record, header included.
                c = 0
            Loop

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            csvParser.Close()
        End Try

        ' After an error the table holds the rows read before the failing record.
        Return csvdTable

    End Function

    '読込CSViのレイアウトコンボボックスセットのためのデータセット作成
    Private Sub cmbDataCreate(ByVal csvDataTable As DataTable)
        ' A new column object is built on every browse. For example, headers A,B,C give the items
        ' " ",A,B,C, so a layout column number of 2 selects "B".
        cmbCsvColumn = New DataGridViewComboBoxColumn
        cmbCsvColumn.Name = "CSV"
        cmbCsvColumn.Items.Clear()
        cmbCsvColumn.Items.Add(" ")
        For i As Integer = 0 To csvDataTable.Columns.Count - 1
            cmbCsvColumn.Items.Add(csvDataTable.Columns(i).ColumnName)
        Next

    End Sub

    ''' <summary>
    ''' Opens the workbook through OLE DB and returns the first table name from its schema with "$"
    ''' removed, so "Sheet1$" becomes "Sheet1". There is no Catch, so a failure to open reaches the
    ''' caller; the connection is closed in Finally either way.
    ''' </summary>
    Private Function GetSheetName(ByVal xlFileName As String) As String

        Dim sheetName As String
        Dim dbConn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim tmpInt As Integer

        tmpInt = InStrRev(xlFileName, ".")

        If xlFileName.Substring(tmpInt) = "xls" Then
            '(xls) 対象ファイルは2007以下
            dbConn = _
                   New System.Data.OleDb.OleDbConnection("Provider = Microsoft.Jet.OLEDB.4.0; Data Source=" _
                      & xlFileName & ";" _
                      & "Extended Properties=""Excel 8.0;HDR=YES;""")
        Else
            '(xlsx,xlsm) 対象ファイルは2007以上
            dbConn = _
                   New System.Data.OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" _
                        & xlFileName & ";" _
                        & "Extended Properties=""Excel 12.0 xml;HDR=YES;""")
        End If

        Try
            ' データベースを開く
            dbConn.Open()
            ' The "TABLE" restriction limits the schema to sheets and named tables; Rows(0) is
            ' whichever entry the provider lists first. A workbook with no tables makes Rows(0)
            ' throw.
            sheetName = _
                  dbConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, _
                                             New Object() {Nothing, Nothing, Nothing, "TABLE"}) _
                        .Rows(0)("TABLE_NAME").ToString().Replace("$", "")
        Finally
            'リソース解放
            dbConn.Close()
            dbConn.Dispose()
        End Try

        Return sheetName

    End Function

    ''' <summary>
    ''' Takes the first worksheet in workbook order through Excel automation, rather than in OLE DB
    ''' schema order. It is used for TCONV.xlsx, and it returns "" when opening fails.
    ''' </summary>
    Private Function GetExSheetName(ByVal xlFileName As String) As String
        Dim excelApp As Excel.Application = Nothing
        Dim excelWorkBook As Excel.Workbook = Nothing
        Dim sheet As Excel.Worksheet = Nothing
        Dim sheetName As String = ""

        'エクセルを開く
        excelApp = New Excel.Application()
        Try
            ' Opening may fail because of a missing file or a locked workbook; the Catch shows the
            ' message, and Finally still closes the workbook and quits Excel.
            excelWorkBook = excelApp.Workbooks.Open(xlFileName)

            sheet = CType(excelWorkBook.Worksheets(1), Excel.Worksheet)
            sheetName = sheet.Name

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            If excelWorkBook IsNot Nothing Then
                excelWorkBook.Close()
                excelWorkBook = Nothing
            End If
            excelApp.Quit()
            excelApp = Nothing
        End Try

        ' "$" is removed so the name has the same form that GetSheetName returns and xlRead
        ' expects.
        sheetName = sheetName.Replace("$", "")

        Return sheetName

    End Function

    'Patternコンボボックスが選択されたイベント
    Private Sub cmbPattern_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPattern.SelectedIndexChanged

        '1度処理をスキップ
        If saveFlg Then
            ' The flag is consumed here, so exactly one selection change is ignored for each time
            ' it is set.
            saveFlg = False
            Exit Sub
        End If

        'EXEファイルのパス
        Dim ExeCheckPath As String
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        'フォルダ
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")
        ' The combo text is used as the base file name, and the path always ends in ".xlsx".
        Dim standardFile As String = cmbPattern.Text
        '名前の変更でレイアウト読込
        Dim strFullName As String = layOutDir.FullName & standardFile & ".xlsx"
        ' Loading a pattern replaces every grid row, including any column choices not yet saved.
        patternRead(strFullName, standardFile)

        'コンボボックス取得
        If CsvDataTable Is Nothing Then
        Else
            ' Remapping needs the input headers in cmbCsvColumn, so it is skipped until a CSV has
            ' been read.
            xlDataSet()
        End If

        ' Delete and update are only enabled once a pattern has been chosen from the list.
        btnPatternDelete.Enabled = True
        btnPatternUpdate.Enabled = True

        ' Focus goes back to the grid so editing can continue from the keyboard.
        dgv1.Select()

    End Sub

    'Datagridviw cmbcolumnセット
    Private Sub xlDataSet()
        ' Turns each row's column number in cell 4 into the combo value in cell 5. With items "
        ' ",A,B,C, a value of 3 gives "C", and 0, blank or 4 and above give " ". Text that is not
        ' numeric makes CInt throw.
        For i As Integer = 0 To dgv1.Rows.Count - 1
            If CStr(dgv1.Rows(i).Cells(4).Value) = "0" Or CStr(dgv1.Rows(i).Cells(4).Value) = "" Then
                dgv1.Rows(i).Cells(5).Value = cmbCsvColumn.Items(0)
            ElseIf CInt(dgv1.Rows(i).Cells(4).Value) < cmbCsvColumn.Items.Count Then
                dgv1.Rows(i).Cells(5).Value = cmbCsvColumn.Items(CInt(dgv1.Rows(i).Cells(4).Value))
            Else
                dgv1.Rows(i).Cells(5).Value = cmbCsvColumn.Items(0)
            End If
        Next
    End Sub

    '入力項目名セル選択時の処理　コンボボックス選択ができるようにする
    Private Sub dgv1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles dgv1.CellEnter
        ' When the input-name cell has become a combo column, sending F4 opens its drop-down as
        ' soon as the cell is entered. Before a CSV is loaded, the type check leaves other column
        ' types alone.
        Dim dgv As DataGridView = CType(sender, DataGridView)
        If dgv.Columns(e.ColumnIndex).Name = "入力項目名" Then
            If TypeOf dgv.Columns(e.ColumnIndex) Is DataGridViewComboBoxColumn Then
                SendKeys.Send("{F4}")
            End If
        End If
    End Sub

    ''Patern作成
    Private Sub patternRead(ByVal fileName As String, ByVal patternName As String)

        ' Reads the first sheet of the layout workbook by position. Its columns are item name,
        ' type, length, hidden flag, input column number, fixed value, formula and note, and they
        ' go into grid cells 0–4 and 6–8. Cell 5 is left for the input-name combo.
        Dim patternDt As New DataTable
        Dim sName As String
        Dim i As Integer = 0

        ''レイアウトファイルのシート名を調べる
        sName = GetSheetName(fileName)
        ''レイアウトファイル「標準レイアウト」をレイアウト用データテーブル読み込み
        patternDt = xlRead(fileName, sName)

        ''レイアウト用データテーブルをDataGridVievに描画する
        dgv1.Rows.Clear()
        Dim xRow As DataGridViewRow

        For Each dr As DataRow In patternDt.Rows
            dgv1.Rows.Add()
            xRow = dgv1.Rows(i)
            xRow.Cells(0).Value = dr(0).ToString() 'CSVデータ項目
            xRow.Cells(1).Value = dr(1).ToString() 'type
            ' A blank length is stored as 0; non-numeric text makes Integer.Parse throw, and this
            ' method does not catch it.
            If dr(2).ToString() = "" Then
                xRow.Cells(2).Value = 0
            Else
                xRow.Cells(2).Value = Integer.Parse(dr(2).ToString())
            End If
            xRow.Cells(3).Value = dr(3).ToString() '非表示
            ''非表示
            If dr(3).ToString = "1" Then
                ' Hidden rows only disappear from view: EditHeader and EditData walk every grid
                ' row, so they still produce output fields.
                dgv1.Rows(i).Visible = False
            End If

            If dr(4).ToString() = "" Then
                ' 0 means the row takes no input column; EditData then uses the formula or the
                ' fixed value.
                xRow.Cells(4).Value = 0 '列番号
            Else
                xRow.Cells(4).Value = Integer.Parse(dr(4).ToString())
            End If
            xRow.Cells(6).Value = dr(5).ToString() '固定値
            xRow.Cells(7).Value = dr(6).ToString() '数式
            xRow.Cells(8).Value = dr(7).ToString() '備考

            xRow = Nothing
            i += 1

        Next

        ' Column numbers change only through the combo handler, so cell 4 is read-only here
        ' together with the item name and the note.
        dgv1.Columns(0).ReadOnly = True
        dgv1.Columns(4).ReadOnly = True
        dgv1.Columns(8).ReadOnly = True

        dgv1.Columns(0).DefaultCellStyle.BackColor = Color.LightGray
        dgv1.Columns(4).DefaultCellStyle.BackColor = Color.LightGray
        dgv1.Columns(8).DefaultCellStyle.BackColor = Color.LightGray

    End Sub

    'パターン登録ボタン
    Private Sub BtnPatternAdd_Click(sender As Object, e As EventArgs) Handles BtnPatternAdd.Click

        ' InputBox returns "" when the dialog is cancelled, so cancelling and submitting an empty
        ' name both end the handler.
        Dim patternName As String = InputBox("登録するパターン名を入力してください", "パターン登録", "")

        If patternName = "" Then Exit Sub

        ' The duplicate check is exact and case-sensitive against the names in the combo.
        For Each Xname As String In cmbPattern.Items
            If patternName = Xname Then
                MessageBox.Show("既に登録されているパターン名です" + vbNewLine + "パターン登録ボタンをクリックして別のパターンを入力してください")
                Exit Sub
            End If
        Next

        ' patternAdd sets saveFlg on success, so selecting the new name on the next line does not
        ' reload the layout that was just saved.
        If Not patternAdd(patternName) Then Exit Sub
        cmbPattern.Items.Add(patternName)
        cmbPattern.Text = patternName
        MessageBox.Show("パターンが「" & patternName & "」という名前で保存されました")

    End Sub

    'パターン更新
    Private Sub btnPatternUpdate_Click(sender As Object, e As EventArgs) Handles btnPatternUpdate.Click
        ' This message does not end the handler. The confirmation still appears, and patternUpdate
        ' then rejects the standard layout name and returns False.
        If cmbPattern.Text = "標準レイアウト" Then
            MessageBox.Show("標準レイアウトは更新できません" & vbNewLine & _
                            "別の名前で登録してください。"
            )
        End If

        If DialogResult.Yes = MessageBox.Show(
                    "パターンを更新してもいいですか",
                    "更新の確認",
                    MessageBoxButtons.YesNo
                        ) Then
            Dim Xname As String = cmbPattern.Text
            ' A False result means the save failed or was refused, and the error message has
            ' already been shown.
            If Not patternUpdate(Xname) Then Exit Sub
            MessageBox.Show("パターンが「" & Xname & "」が更新されました")

        End If
    End Sub

    'Pattern Add
    Private Function patternAdd(ByVal patternName As String) As Boolean
        ' Writes the grid into a new workbook through Excel automation, with a header row of grid
        ' column names and then one sheet row per grid row in patternRead's column order. It saves
        ' as layout\<name>.xlsx, sets saveFlg and returns True; if the save fails it shows the
        ' message and returns False.
        Dim xw As Microsoft.Office.Interop.Excel.Workbook
        Dim xws As Microsoft.Office.Interop.Excel.Worksheet

        'EXEファイルのパス
        Dim ExeCheckPath As String
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")

        xw = New Microsoft.Office.Interop.Excel.Application().Workbooks.Add
        xws = CType(xw.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

        Dim xlSaveFileName As String

        Dim r As Integer = 1

        ' The header texts are the designer column names. patternRead reads by position, so these
        ' texts do not affect loading.
        xws.Cells(r, 1) = Me.CSVデータ項目.Name
        xws.Cells(r, 2) = Me.タイプ.Name
        xws.Cells(r, 3) = Me.文字数.Name
        xws.Cells(r, 4) = Me.非表示.Name
        xws.Cells(r, 5) = Me.列番号.Name
        xws.Cells(r, 6) = Me.固定値データ.Name
        xws.Cells(r, 7) = Me.数式.Name
        xws.Cells(r, 8) = Me.備考.Name
        ' Excel rejects some sheet names, such as names longer than 31 characters or names with
        ' certain symbols; this assignment is outside the Try, so such a name throws to the
        ' caller.
        xws.Name = patternName

        ''タイプ、数式のセルの書式を「文字列」にする
        Dim rowCnt As Integer = dgv1.Rows.Count + 1
        ' Sheet rows 2 to Count+1 hold the data. Type, item name, fixed value and formula are
        ' formatted as text, so values such as "0012" are saved exactly as typed.
        xws.Range(xws.Cells(2, 1), xws.Cells(rowCnt, 2)).NumberFormat = "@"
        xws.Range(xws.Cells(2, 6), xws.Cells(rowCnt, 7)).NumberFormat = "@"

        For i As Integer = 0 To dgv1.Rows.Count - 1
            r += 1
            Dim rd As DataGridViewRow = dgv1.Rows(i)

            xws.Cells(r, 1) = rd.Cells(0).Value  'CSVデータ項目
            xws.Cells(r, 2) = rd.Cells(1).Value  'タイプ
            ' CType of an empty cell (Nothing) gives 0.
            xws.Cells(r, 3) = CType(rd.Cells(2).Value, Integer)  '文字数
            xws.Cells(r, 4) = rd.Cells(3).Value  '非表示
            ''列番号 0なら列を書かない
            If CStr(rd.Cells(4).Value) = "0" Then
                ' A blank cell is written for column 0, and patternRead turns blank back into 0,
                ' so the value survives saving and reloading.
                xws.Cells(r, 5) = ""
            Else
                xws.Cells(r, 5) = CType(rd.Cells(4).Value, Integer) '列番号
            End If
            xws.Cells(r, 6) = rd.Cells(6).Value  '固定値データ
            xws.Cells(r, 7) = rd.Cells(7).Value  '数式
            xws.Cells(r, 8) = rd.Cells(8).Value  '備考
            rd = Nothing
        Next

        Try
            '保存ファイル名
            xlSaveFileName = layOutDir.FullName & patternName & ".xlsx"

            'xlsファイルを保存
            xw.SaveAs(xlSaveFileName)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        Finally
            ' The workbook is closed whether or not SaveAs succeeded.
            xw.Close()
            xw = Nothing
            xws = Nothing

        End Try
        ' The flag is only set once the save has succeeded, because the caller selects the new
        ' name right after a True result.
        saveFlg = True
        Return True

    End Function

    'Pattern Update
    Private Function patternUpdate(ByVal patternName As String) As Boolean
        ' Opens layout\<name>.xlsx, clears the block that starts at A1, writes the grid back in
        ' the same layout as patternAdd and saves over the file. Any error shows the message and
        ' returns False.
        Dim xw As Microsoft.Office.Interop.Excel.Workbook
        Dim xws As Microsoft.Office.Interop.Excel.Worksheet

        'EXEファイルのパス
        Dim ExeCheckPath As String
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")

        '標準レイアウトは置き換えない
        If patternName = "標準レイアウト" Then
            MessageBox.Show("標準レイアウトは置き換えることはできません")
            ' The standard layout is refused here as well as in the button handler.
            Return False
        End If

        'Patternのファイル名
        Dim XlFileName As String = patternName & ".xlsx"

        'フルパス
        Dim strFileName As String = layOutDir.FullName & XlFileName

        'Patternデータのシート内容をすべて消す。

        Try
            xw = New Microsoft.Office.Interop.Excel.Application().Workbooks.Open(strFileName)
            xws = CType(xw.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' End(xlDown) and End(xlToRight) stop at the first blank cell from A1. For example, a
            ' header and 10 rows across 8 columns give A1:H11, so rows from a longer earlier
            ' layout are removed before the grid is written.
            Dim ilastRow As Integer = xws.Range("A1").End(Microsoft.Office.Interop.Excel.XlDirection.xlDown).Row
            Dim ilastCol As Integer = xws.Range("A1").End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight).Column
            xws.Range(xws.Cells(1, 1), xws.Cells(ilastRow, ilastCol)).Clear()

            Dim r As Integer = 1

            xws.Cells(r, 1) = Me.CSVデータ項目.Name 'CSVデータ項目
            xws.Cells(r, 2) = Me.タイプ.Name
            xws.Cells(r, 3) = Me.文字数.Name
            xws.Cells(r, 4) = Me.非表示.Name
            xws.Cells(r, 5) = Me.列番号.Name
            xws.Cells(r, 6) = Me.固定値データ.Name
            xws.Cells(r, 7) = Me.数式.Name
            xws.Cells(r, 8) = Me.備考.Name
            ' The sheet is renamed to the pattern name again, since the file is found by name.
            xws.Name = patternName

            ''タイプ、数式のセルの書式を「文字列」にする
            Dim rowCnt As Integer = dgv1.Rows.Count + 1
            xws.Range(xws.Cells(2, 1), xws.Cells(rowCnt, 2)).NumberFormat = "@"
            xws.Range(xws.Cells(2, 6), xws.Cells(rowCnt, 7)).NumberFormat = "@"

            For i As Integer = 0 To dgv1.Rows.Count - 1
                r += 1

                Dim rd As DataGridViewRow = dgv1.Rows(i)
                xws.Cells(r, 1) = rd.Cells(0).Value  'CSVデータ項目
                xws.Cells(r, 2) = rd.Cells(1).Value  'タイプ
                xws.Cells(r, 3) = CType(rd.Cells(2).Value, Integer)  '文字数
                xws.Cells(r, 4) = rd.Cells(3).Value  '非表示
                ''列番号 0なら列を書かない
                If CStr(rd.Cells(4).Value) = "0" Then
                    xws.Cells(r, 5) = ""
                Else
                    xws.Cells(r, 5) = CType(rd.Cells(4).Value, Integer) '列番号
                End If
                xws.Cells(r, 6) = rd.Cells(6).Value  '固定値データ
                xws.Cells(r, 7) = rd.Cells(7).Value  '数式
                xws.Cells(r, 8) = rd.Cells(8).Value  '備考
                rd = Nothing
            Next

            'メモリに書いただけなので保存
            xw.Save()
            xw.Close()
            xw = Nothing
            xws = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True

    End Function

    'パターン削除
    Private Sub btnPatternDelete_Click(sender As Object, e As EventArgs) Handles btnPatternDelete.Click
        ' The standard layout can never be deleted through this button.
        If cmbPattern.Text = "標準レイアウト" Then
            MessageBox.Show("標準レイアウトは削除できません")
            Exit Sub
        End If

        If DialogResult.Yes = MessageBox.Show(
                    "パターンを削除してもいいですか",
                    "削除の確認",
                    MessageBoxButtons.YesNo
                        ) Then
            Dim Xname As String = cmbPattern.Text
            ' The file is only deleted after the user answers Yes.
            patternDelete(Xname)
        End If
    End Sub

    'Pattern Delete
    Private Sub patternDelete(ByVal patternName As String)
        'EXEファイルのパス
        Dim ExeCheckPath As String
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")

        Try
            ' File.Delete does not throw when the file is already gone. A locked file throws, and
            ' the Catch then leaves the combo item in place.
            File.Delete(layOutDir.FullName & patternName & ".xlsx")
            ' Taking the chosen name out of the list clears the selection; saveFlg keeps that
            ' change from loading a layout.
            saveFlg = True
            cmbPattern.Items.Remove(patternName)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    'コンボボックスの選択が終わった時

    Private Sub dgv1_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgv1.CellEndEdit
        ' The grid reuses one editing control, so the handler is removed after each edit;
        ' otherwise later edits would add another copy of it each time.
        If dataGridViewComboBox IsNot Nothing Then

            RemoveHandler dataGridViewComboBox.SelectedIndexChanged, AddressOf dataGridViewComboBox_SelectedIndexChanged
            dataGridViewComboBox = Nothing
        End If
    End Sub

    'btnCsvWrite CSV作成ボタンがクリックされた時
    Private Sub btnCsvWrite_Click(sender As Object, e As EventArgs) Handles btnCsvWrite.Click
        'EXEのパスを取得
        Dim dir As String = Directory.GetCurrentDirectory()
        'ファイル名セット

        Dim writeFileName As String = ""
        ' The output path is built in three steps: the "Csv Name" and "Csv Path" app settings,
        ' then an "out" key in the ini section named after the current pattern, which takes
        ' priority when present.
        Dim outWriteFileName As String
        Dim commandFile As String
        Dim strOutData As String
        Dim strIniFile As String
        Dim writeRow As Integer = 0
        Dim dtmNow As DateTime = DateTime.Now

        '.Config ファイル名　設定があれば取得
        Dim csvName As String = System.Configuration.ConfigurationManager.AppSettings("Csv Name")

        'Config設定がなければcsvtocsv.csv
        If csvName Is Nothing Or csvName = "" Then
            ' writeFileName starts empty, so += just sets it.
            writeFileName += "csvtocsv.csv"
        Else
            writeFileName += csvName
        End If

        '.Configファイル csvデータ書き込みフォルダ 設定があれば取得
        Dim csvPath As String = System.Configuration.ConfigurationManager.AppSettings("Csv Path")

        '設定がなければexeのこのディレクトリ
        If csvPath Is Nothing Or csvPath = "" Then
            ' With no "Csv Path" set, the file goes to the process's current directory, which need
            ' not be the executable's folder.
            outWriteFileName = dir & "\" & writeFileName
        Else
            If InStr(csvPath, "%USERPROFILE%\Desktop") > 0 Then
                ' "%USERPROFILE%\Desktop" is 21 characters long, so "%USERPROFILE%\Desktop\out"
                ' becomes the real desktop path followed by "\out".
                csvPath = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + csvPath.Substring(21)

            End If
            outWriteFileName = csvPath & "\" & writeFileName
        End If

        'EXEファイルのパス
        Dim ExeCheckPath As String
        ExeCheckPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        'EXEがあるディレクトリ
        ExeCheckPath = System.IO.Path.GetDirectoryName(ExeCheckPath)
        'フォルダ
        Dim layOutDir As New DirectoryInfo(ExeCheckPath & "\layout\")

        'カスタマイズiniファイル格納場所 layout
        Dim cusCmbPattern As String = cmbPattern.Text
        ' The ini file lives in the layout folder, and its sections are named after patterns.
        Dim strCusConfigFile As String = layOutDir.FullName & "csvtocsv.ini"

        'カスタマイズINIファイルの取得
        If IO.File.Exists(strCusConfigFile) Then
            Try
                ' 項目の取得
                Dim sb As New StringBuilder(1024)
                ' The buffer holds 1024 characters, and one less is passed as the size.
                If GetPrivateProfileString(cusCmbPattern, "out", "", sb, sb.Capacity - 1, strCusConfigFile) > 0 Then
                    strIniFile = sb.ToString()

                    If InStr(strIniFile, "%USERPROFILE%\Desktop") > 0 Then
                        outWriteFileName = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory) + strIniFile.Substring(21)
                    ElseIf InStr(strIniFile, "\") > 0 Then
                        ' A value containing a backslash is used as a full path; a bare file name
                        ' is joined to "Csv Path" or the current directory, so out=result.csv with
                        ' Csv Path C:\out gives C:\out\result.csv.
                        outWriteFileName = strIniFile
                    ElseIf csvPath Is Nothing Or csvPath = "" Then
                        outWriteFileName = dir & "\" & strIniFile
                    Else
                        outWriteFileName = csvPath & "\" & strIniFile
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)

            End Try

        End If

        ''''post郵便番号取得
        Dim strPostK2File = ExeCheckPath & "\layout\postk2.xlsx"

        ' When postk2.xlsx is missing, PostTable keeps its previous contents, which are empty at
        ' start-up.
        If IO.File.Exists(strPostK2File) Then
            Dim strSheet As String = GetSheetName(strPostK2File)
            PostTable = xlRead(strPostK2File, strSheet)
        End If

        ' Clearing the flag makes the shipping-date question appear once in each run.
        ParaFlg = False

        ''''tconv郵便番号取得
        Dim strTconvFile As String = ExeCheckPath & "\TCONV.xlsx"

        ' TCONV.xlsx sits in the executable's folder itself, not in the layout folder, and its
        ' sheet name comes from Excel automation.
        If IO.File.Exists(strTconvFile) Then
            Dim strSheet As String = GetExSheetName(strTconvFile)
            TconvTable = xlRead(strTconvFile, strSheet)
        End If

        ' Append is False, so an existing file is overwritten; the output is Shift_JIS.
        Dim csvWrite As New StreamWriter(outWriteFileName, False, System.Text.Encoding.GetEncoding("shift_jis"))
        Try
            ''csvタイトル行を書く

            'チェックされているか
            If chkHeader.Checked Then
                strOutData = EditHeader()
                csvWrite.WriteLine(strOutData)
            End If
            'csvデータを書く
            For i As Integer = 0 To CsvDataTable.Rows.Count - 1
                strOutData = EditData(i)
                ' The form is closed when @TCONV has no table: the run stops with no more rows.
                If IsDisposed Then Exit Sub
                csvWrite.WriteLine(strOutData)
                writeRow = i + 1
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Finally also runs when Exit Sub leaves from inside the Try, so the file is closed
            ' with the rows written so far.
            csvWrite.Close()
        End Try

        'Configファイルの指定がある場合はそのファイルを実行する

        commandFile = System.Configuration.ConfigurationManager.AppSettings("Command File")

        ' The command file is started only after the CSV has been closed, so it sees the complete
        ' output.
        If commandFile IsNot Nothing And commandFile <> "" Then
            Try
                Process.Start(commandFile)

            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End If

        MessageBox.Show("CSVデータの作成は終了しました" & vbNewLine & _
                        "データ作成件数は：" & writeRow & "件です"
                        )
        ' Another run needs another CSV to be chosen, because browsing is what enables the button
        ' again.
        btnCsvWrite.Enabled = False
    End Sub

    'csvタイトル行データ作成
    Private Function EditHeader() As String
        ' Joins cell 0 of every layout row with commas, hidden rows included; the names are not
        ' quoted.
        Dim csvHead As String = ""
        For i As Integer = 0 To dgv1.Rows.Count - 1
            csvHead += (dgv1.Rows(i).Cells(0).Value.ToString + ",")
        Next
        '最後のカンマを取り除く
        If csvHead.Length > 1 Then
            ' Removes the trailing comma, so "A,B," becomes "A,B"; an empty grid returns "".
            csvHead = csvHead.Substring(0, csvHead.Length - 1)
        End If

        Return csvHead
    End Function

    ''' <summary>
    ''' Builds one output line for input row i by walking the layout rows in order. Each row gives a
    ''' mapped input value, a formula result or a fixed value; a row whose type is not J, N, D, X or
    ''' 9 adds no field.
    ''' </summary>
    Private Function EditData(ByVal i As Integer) As String

        '''''''''''''''''''''読込CSVを使って出力CSVを作る''''''''''''''''''''''''
        Dim csvData As String = ""
        Dim type As String
        Dim textValue As String
        Dim length1 As Integer
        Dim length2 As Integer
        Dim textLine() As String
        Dim col As Integer
        Dim formulaStr As String
        Dim fixedValue As String
        Dim nextCol As Integer
        Dim dRow As DataRow = CsvDataTable.Rows(i)

        For j As Integer = 0 To dgv1.Rows.Count - 1
            ' @TCONV without its table closes the form, and the record ends there.
            If IsDisposed Then Exit For

            Dim row As DataGridViewRow = dgv1.Rows(j)
            ' Cell 4 holds the 1-based input column, where 0 means none; it is converted
            ' implicitly to Integer.
            col = row.Cells(4).Value
            '固定値データ
            If row.Cells(6).Value Is Nothing Then
                ' Empty cells are given "" in the grid itself, so the ToString calls below do not
                ' meet Nothing.
                row.Cells(6).Value = ""
            End If
            '数式
            If row.Cells(7).Value Is Nothing Then
                row.Cells(7).Value = ""
            End If

            'CSVテーブルに読込行列番号がない時
            If col = 0 Or col >= cmbCsvColumn.Items.Count Then
                ''useFunctionに数式を渡す
                If row.Cells(7).Value.ToString <> "" Then
                    ' Formula results are written as they are, without quoting.
                    formulaStr = usrFunction(row.Cells(7).Value.ToString, row.Cells(6).Value.ToString, i, dRow)
                    csvData += formulaStr & ","
                Else
                    type = row.Cells(1).Value.ToString()
                    length1 = row.Cells(2).Value
                    fixedValue = row.Cells(6).Value.ToString()

                    If fixedValue = "" Then
                        csvData += ","
                    Else
                        '出力データにカンマが含まれていた時にダブルクォーテーションで囲まないとcsv化できない
                        If InStr(fixedValue, ",") > 0 Then
                            ' A value with a comma is wrapped in double quotes to keep it as one
                            ' field.
                            csvData += """" & fixedValue & ""","
                        Else
                            csvData += (fixedValue + ",")
                        End If

                    End If
                End If

            Else
                'CSVテーブルの行列番号がある時
                type = row.Cells(1).Value.ToString()
                Select Case type
                    Case "J", "N"
                        ' col is 1-based, so col - 1 is the DataRow index.
                        textValue = dRow(col - 1).ToString()
                        If type = "J" Then
                            ' StrConv Wide turns half-width characters into full-width ones, so J
                            ' values are output in full width.
                            textValue = StrConv(textValue, VbStrConv.Wide) ''半角を全角
                        End If
                        '取り出すテキストファイル長
                        length1 = row.Cells(2).Value
                        ''次の列番号CSVテーブルに読込行列番号がある時
                        If j < dgv1.Rows.Count - 1 Then
                            nextCol = dgv1.Rows(j + 1).Cells(4).Value
                            'CSVテーブルに読込行列番号がある時
                            If col = nextCol Then
                                length2 = dgv1.Rows(j + 1).Cells(2).Value
                                If j + 1 < dgv1.Rows.Count - 1 Then
                                    nextCol = dgv1.Rows(j + 2).Cells(4).Value
                                    'CSVテーブルに読込行列番号がある時
                                    If col = nextCol Then
                                        Dim length3 As Integer = dgv1.Rows(j + 2).Cells(2).Value
                                        textLine = splitText(textValue, type, length1, length2, length3)
                                    Else
                                        textLine = splitText(textValue, type, length1, length2)
                                    End If
                                Else
                                    textLine = splitText(textValue, type, length1, length2)
                                End If

                                For k As Integer = 0 To textLine.Length - 1
                                    ' Split parts are always quoted, whether or not they contain a
                                    ' comma.
                                    csvData += """" & textLine(k) & ""","
                                Next
                                ' The loop's Next adds one more, so j moves past the rows just
                                ' used: one for a two-part split, two for a three-part split.
                                j = j + (textLine.Length - 1)  '次の行を参照しない数
                            Else
                                If textValue.Length > length1 Then
                                    ' Cuts the value to the row's length; a length of 0 gives ""
                                    ' for any non-empty value.
                                    textValue = textValue.Substring(0, length1)
                                End If
                                '出力データにカンマが含まれていた時にダブルクォーテーションで囲まないとcsv化できない
                                If InStr(textValue, ",") > 0 Then
                                    csvData += """" & textValue & ""","
                                Else
                                    csvData += (textValue + ",")

                                End If
                            End If
                        Else
                            ' On the last layout row the value is written whole, with no length
                            ' cut, and quoted when it contains a comma.
                            If InStr(textValue, ",") > 0 Then
                                csvData += """" & textValue & ""","
                            Else
                                csvData += (textValue + ",")
                            End If

                        End If

                    Case "D"
                        If dRow(col - 1).ToString = "" Then
                            ' An empty date is written as 0.
                            csvData += "0,"
                        Else
                            Dim tmpDate As Date
                            length1 = row.Cells(2).Value
                            If InStr(dRow(col - 1).ToString(), "/") > 0 Then
                                ' Values with / or - are converted to Date using the current
                                ' culture. A length of 6 gives a two-digit year, and any other
                                ' length gives four digits.
                                tmpDate = dRow(col - 1)
                                If length1 = 6 Then
                                    csvData += tmpDate.ToString("yyMMdd") & ","
                                Else
                                    csvData += tmpDate.ToString("yyyyMMdd") & ","
                                End If
                            ElseIf InStr(dRow(col - 1).ToString(), "-") > 0 Then
                                tmpDate = dRow(col - 1)
                                If length1 = 6 Then
                                    csvData += tmpDate.ToString("yyMMdd") & ","
                                Else
                                    csvData += tmpDate.ToString("yyyyMMdd") & ","
                                End If
                            Else
                                If length1 = 6 And dRow(col - 1).ToString().Length = 8 Then
                                    ' Undelimited text of 8 characters with a length of 6 keeps
                                    ' its last six characters, so YYYYMMDD becomes YYMMDD; other
                                    ' text passes through unchanged.
                                    csvData += dRow(col - 1).ToString().Substring(2) & ","
                                Else
                                    csvData += dRow(col - 1).ToString() & ","
                                End If
                            End If

                        End If
                    Case "X", "9"
                        If dRow(col - 1).ToString() = "" Then
                            ' An empty input value falls back to the row's fixed value, which is
                            ' quoted when it contains a comma.
                            length1 = row.Cells(2).Value
                            fixedValue = row.Cells(6).Value.ToString()

                            If fixedValue = "" Then
                                csvData += ","
                            Else
                                '出力データにカンマが含まれていた時にダブルクォーテーションで囲まないとcsv化できない
                                If InStr(fixedValue, ",") > 0 Then
                                    csvData += """" & fixedValue & ""","
                                Else
                                    csvData += (fixedValue + ",")
                                End If

                            End If

                        Else
                            ' Non-empty X and 9 values are not cut to the row's length.
                            If InStr(dRow(col - 1).ToString(), ",") > 0 Then
                                csvData += """" + dRow(col - 1).ToString() + ""","
                            Else
                                csvData += (dRow(col - 1).ToString() + ",")
                            End If
                        End If

                End Select

            End If

        Next
        If csvData.Length > 1 Then
            ' Removes the trailing comma left by the last field.
            csvData = csvData.Substring(0, csvData.Length - 1)
        End If

        Return csvData
    End Function

    ''' <summary>
    ''' Splits the value into a c1 part and a c2 part. Text beyond c1 + c2 is dropped. Example: ABCDE
    ''' with c1 = 2 and c2 = 2 gives AB and CD. Two elements are always returned, and the second is
    ''' empty when the value fits in c1.
    ''' </summary>
    Private Function splitText(ByVal value As String, ByVal dType As String, ByVal c1 As Integer, ByVal c2 As Integer) As String()
        Dim tText(1) As String
        ' Converting to full width again has no further effect on text EditData has already
        ' widened.
        If dType = "J" Then
            value = StrConv(value, VbStrConv.Wide)
        End If
        If value.Length > c1 Then
            tText(0) = value.Substring(0, c1)
            If value.Length > c1 + c2 Then
                tText(1) = value.Substring(c1, c2)
            Else
                tText(1) = value.Substring(c1)
            End If

        Else
            tText(0) = value
            tText(1) = ""

        End If
        Return tText
    End Function

    ''' <summary>
    ''' Three-part form of splitText: for example, "ABCDEFGH" with 3,3,3 gives "ABC","DEF","GH". It
    ''' always returns three elements, with "" for the parts the text does not reach, and drops text
    ''' beyond c1 + c2 + c3.
    ''' </summary>
    Private Function splitText(ByVal value As String, ByVal dType As String, ByVal c1 As Integer, ByVal c2 As Integer, ByVal c3 As Integer) As String()
        Dim tText(2) As String
        If dType = "J" Then
            value = StrConv(value, VbStrConv.Wide)
        End If
        If value.Length > c1 Then
            tText(0) = value.Substring(0, c1)
            'テキストはまだ長い
            If value.Length > c1 + c2 Then
                tText(1) = value.Substring(c1, c2)
                'テキスト3行目データある
                If value.Length > c1 + c2 + c3 Then
                    tText(2) = value.Substring(c1 + c2, c3)
                Else
                    '3行目以降はもう無い
                    tText(2) = value.Substring(c1 + c2)
                End If
            Else
                '2行目がもう無い
                tText(1) = value.Substring(c1)
                tText(2) = ""
            End If

        Else
            '1行目がもう無い
            tText(0) = value
            tText(1) = ""
            tText(2) = ""

        End If
        Return tText
    End Function

    '終了ボタン押下
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' Ends the whole application, not only this form.
        Application.Exit()
    End Sub

    ''コンボボックスの選択が開始したのを検知（のコントロールを取得）
    Private Sub dgv1_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles dgv1.EditingControlShowing
        '目的のセルが選択されている場合は、イベントハンドラを追加
        If TypeOf e.Control Is DataGridViewComboBoxEditingControl Then
            ' Only the input-name column is hooked, and the control is stored so that CellEndEdit
            ' can unhook it.
            If CType(sender, DataGridView).CurrentCell.OwningColumn.Name = "入力項目名" Then
                dataGridViewComboBox = CType(e.Control, DataGridViewComboBoxEditingControl)
                AddHandler dataGridViewComboBox.SelectedIndexChanged, AddressOf dataGridViewComboBox_SelectedIndexChanged
            End If
        End If
    End Sub

    ''コンボボックスの選択が変更されたときの処理
    Private Sub dataGridViewComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Stores the choice as a column number in cell 4 of the current row; the item index is the
        ' 1-based input column.
        Dim editingControl As DataGridViewComboBoxEditingControl = CType(sender, DataGridViewComboBoxEditingControl)
        Dim iRow As DataGridViewRow = dgv1.CurrentRow

        ' Item 0 is the single-space entry, so both branches give 0 for "no column".
        If editingControl.SelectedText = " " Then
            iRow.Cells(4).Value = 0
        Else
            iRow.Cells(4).Value = editingControl.SelectedIndex
        End If
        iRow = Nothing

    End Sub

    'カスタム関数処理
    '       @SDATE 出荷指定日がある場合は指定日　なければ今日の日付
    '       @NOWSEQ 現在日時＋シーケンスナンバー(引数は出力するシーケンス番号の長さ 1～4まで　なければデフォルトあり)
    '       @TODAY 現在日付　yyyymmddhhmmss+-（日数）
    '       @SEQ   レコード順序　1から始まるシーケンスナンバー
    '       @DCALC 郵便番号早見表をみて到着日、配送日を計算する
    '       @TCONV tconv.csvを使って郵便番号コードの変換
    Private Function usrFunction(ByVal strFunc As String, ByVal strFix As String, ByVal i As Integer, ByVal indata As DataRow) As String
        ' Uppercasing makes the function names case-insensitive. A name is only recognised at
        ' position 1, and anything unknown returns "". State that must stay fixed for a whole run
        ' is set when i is 0 and reused for later rows.
        strFunc = strFunc.ToUpper
        Dim result As String

        'NOWSEQ用固定文字列アレンジ文字列
        Dim strText As String
        Dim seqNo As Integer
        Dim seqText As String
        Dim dispDate As String

        '@TODAY　現在日付をyymmddhhmissの書式で返す+-で日付追加される
        If InStr(strFunc, "@TODAY") = 1 Then
            Dim nDate As DateTime
            Dim symbl As String
            Dim plus As Integer
            ' The date is only worked out for the first record. A sign must come right after
            ' "@TODAY": "@TODAY+3" adds three days and "@TODAY-2" subtracts two, while
            ' "@TODAY(+10)" starts with "(" and adds nothing.
            If i = 0 Then
                nDate = DateTime.Now
                If strFunc.Length > 6 Then
                    symbl = strFunc.Substring(6, 1)
                    Select Case symbl
                        Case "+"
                            plus = CInt(strFunc.Substring(7))
                        Case "-"
                            plus = CInt(strFunc.Substring(7)) * -1
                    End Select

                    nDate = nDate.AddDays(plus)

                End If

                dispDate = nDate.Year.ToString + nDate.Month.ToString("00") + nDate.Day.ToString("00")
                ' chkDate may move the date forward past rows marked as non-business days; the
                ' fixed value is not used by @TODAY.
                shStrDate = chkDate(dispDate)   '営業日チェック　問題ないデータなら指定値
            End If
            result = shStrDate

            '@TODAY(+10)
            '@NOWSEQ(5)
        ElseIf InStr(strFunc, "@NOWSEQ") = 1 Then
            '1レコード目なら基本情報を作る
            If i = 0 Then
                ' "@NOWSEQ(3)" leaves "(3)", and removing the brackets gives "3". TryParse sets 0
                ' for text that is not a number.
                strText = strFunc.Substring(7)
                strText = strText.Replace("(", "")
                strText = strText.Replace(")", "")
                If strText.Length > 0 Then
                    Integer.TryParse(strText, intLen1)
                End If

                nowSeqDate = DateTime.Now

            End If

            ' Fourteen digits, year through seconds, all taken from the record-0 timestamp.
            dispDate = nowSeqDate.Year.ToString() & nowSeqDate.Month.ToString("00") _
                       & nowSeqDate.Day.ToString("00") & nowSeqDate.Hour.ToString("00") _
                       & nowSeqDate.Minute.ToString("00") & nowSeqDate.Second.ToString("00")

            seqNo = i + 1

            ' Widths 1–4 pad with leading zeros, so row 7 with width 3 gives "007". Padding never
            ' truncates, so row 123 with width 2 gives "123".
            Select Case intLen1
                Case 1
                    seqText = seqNo.ToString("0")
                Case 2
                    seqText = seqNo.ToString("00")
                Case 3
                    seqText = seqNo.ToString("000")
                Case 4
                    seqText = seqNo.ToString("0000")
                Case Else
                    seqText = seqNo.ToString()
            End Select


            ' The row's fixed value is used as a prefix, so "A" gives "A" followed by the 14
            ' digits and then the sequence.
            result = strFix & dispDate & seqText

        ElseIf InStr(strFunc, "@SEQ") = 1 Then

            Dim seqs As String
            Dim seqNum As Integer

            ' Same parsing as @NOWSEQ, allowing widths 1–5.
            If i = 0 Then
                strText = strFunc.Substring(4)
                strText = strText.Replace("(", "")
                strText = strText.Replace(")", "")
                If strText.Length > 0 Then
                    Integer.TryParse(strText, intLen2)
                End If
            End If

            seqNum = i + 1
            Select Case intLen2
                Case 1
                    seqs = seqNum.ToString("0")
                Case 2
                    seqs = seqNum.ToString("00")
                Case 3
                    seqs = seqNum.ToString("000")
                Case 4
                    seqs = seqNum.ToString("0000")
                Case 5
                    seqs = seqNum.ToString("00000")
                Case Else
                    seqs = seqNum.ToString()
            End Select

            result = seqs

        ElseIf InStr(strFunc, "@SDATE") = 1 Then
            'すでに大元のrecord==0の時に日付の質問を1回しているか

            If ParaFlg = False Then
                Dim strMessage As String = "日付が指定されていません。出荷日を今日の日付で実行しますか"
                Dim strTitle As String = "出荷日の確認メッセージ"
                If MessageBox.Show(strMessage, strTitle,
                                   MessageBoxButtons.YesNo) = _
                         DialogResult.Yes Then

                Else
                    ' Answering No ends the whole process at once, with no further output.
                    Environment.Exit(0)
                End If
                ParaFlg = True
            End If
            ' Every record gets the current date, whatever the answer was.
            result = DateTime.Now.ToString("yyyyMMdd")

        ElseIf InStr(strFunc, "@DCALC") = 1 Then
            ' "@DCALC(@SDATE,3,5)" gives "@SDATE", "3", "5". PostCheck reads elements 1 and 2.
            Dim paraText() As String = strFunc.Substring(6).Replace("(", "").Replace(")", "").Split(","c)

            If UBound(paraText) > 0 Then
                ' The date question is asked here only when there are at least two parameters and
                ' the first is @SDATE, and it shares the once-per-run flag with @SDATE.
                If ParaFlg = False And paraText(0) = "@SDATE" Then
                    Dim strMessage As String = "日付が指定されていません。出荷日を今日の日付で実行しますか"
                    Dim strTitle As String = "出荷日の確認メッセージ"
                    If MessageBox.Show(strMessage, strTitle,
                                    MessageBoxButtons.YesNo) = _
                         DialogResult.Yes Then

                    Else
                        Environment.Exit(0)
                    End If
                    ParaFlg = True
                End If
            End If
            result = PostCheck(paraText, indata)

        ElseIf InStr(strFunc, "@TCONV") = 1 Then
            If TconvTable.Rows.Count = 0 Then
                MessageBox.Show("TCONV.XLSXが存在しないため、@TCONV関数を使った変換ができません" & vbCrLf &
                                "TCONV.XLSXをフォルダに設定してから、再実行してください")
                Me.Close()
            End If
            ' "@TCONV(4)" gives 4, which is used as the 1-based input column; text that is not a
            ' number makes CInt throw.
            Dim paraint As Integer = CInt(strFunc.Substring(6).Replace("(", "").Replace(")", ""))

            result = TconvCheck(paraint, indata)
        Else
            result = ""
        End If

        Return result

    End Function

    '日付チェック
    Private Function chkDate(ByVal strDate As String) As String
        ' Searches column 1 of the date table for the yyyyMMdd text by binary search, which relies
        ' on rows sorted ascending by that column. From a match, it moves forward while column 3
        ' is "1". A miss, or a match at row 0, returns the input unchanged.
        Dim lstrDate As String = strDate
        Dim stbl(,) As String = dtTableRead()
        ' The first-dimension upper bound is 0 for the 1x1 empty table, so the search is skipped
        ' when no table was read.
        If UBound(stbl) > 0 Then
            Dim l As Integer = 0
            Dim u As Integer = UBound(stbl)
            Dim i As Integer = UBound(stbl, 2)
            Dim p As Integer = 0
            Dim sts As Integer = 0

            Do While (l <= u)
                ' / gives a Double that is rounded to the nearest even number when assigned, so
                ' (1+4)/2 = 2.5 becomes 2 and (2+5)/2 = 3.5 becomes 4, both within l..u.
                p = (l + u) / 2
                If stbl(p, 1) = strDate Then
                    sts = p
                    Exit Do
                End If

                If stbl(p, 1) < strDate Then
                    l = p + 1
                Else
                    u = p - 1
                End If
            Loop
            If sts > 0 Then
                ' For example, if the matched row and the next both have "1" in column 3, the date
                ' two rows later is returned.
                While stbl(sts, 3) = "1"
                    sts = sts + 1
                End While
                lstrDate = stbl(sts, 1)
            End If


        End If
        Return lstrDate

    End Function

    'datetime.csvを配列で返す
    Private Function dtTableRead() As String(,)

        ' Loads the non-business-day CSV named by the "Date Table" setting into a 2-D string array
        ' whose row 0 stays empty. A 1x1 empty array means no setting, no file or a read failure.
        Dim stbl As String(,) = Nothing

        '.Configファイル　非営業日リストcsv 設定があれば取得
        Dim csvName As String = System.Configuration.ConfigurationManager.AppSettings("Date Table")

        Dim newStbl As New List(Of String())

        ''設定がない
        If csvName Is Nothing Or csvName = "" Then
            stbl = New String(0, 0) {}
        Else
            If IO.File.Exists(csvName) Then
                Dim Csvreader As IO.StreamReader = Nothing
                Try
                    Csvreader = New IO.StreamReader(
                                  csvName,
                                  System.Text.Encoding.GetEncoding("shift_jis")
                                  )
                Catch ex As System.IO.FileNotFoundException
                    Console.WriteLine("ファイルが見つかりませんでした。")
                    Console.WriteLine(ex.Message)
                    stbl = New String(0, 0) {}
                    GoTo nextProc
                End Try

                Try
                    Dim stdDateTxt As String
                    Dim stdRow As Integer
                    Dim stdCol As Integer

                    stdDateTxt = Csvreader.ReadToEnd
                    If stdDateTxt Is Nothing Then
                        stbl = New String(0, 0) {}
                        GoTo nextProc
                    End If

                    ' All spaces are removed, and CR LF and lone CR both become LF, so Split below
                    ' sees one kind of line end.
                    stdDateTxt = stdDateTxt.Replace(" ", "")
                    stdDateTxt = stdDateTxt.Replace(vbCrLf, vbLf)
                    stdDateTxt = stdDateTxt.Replace(vbCr, vbLf)

                    ' Row 0 of the file is treated as a header, and data is read from row 1. The
                    ' column count comes from the header line; a data line with more fields throws
                    ' and is reported by the Catch below, which then returns a 1x1 table, as with no file.
                    Dim textLine() As String = Split(stdDateTxt, vbLf)
                    ' A final newline leaves an empty last element, which is left out. For
                    ' "h\na\nb\n" the split gives four elements and stdRow is 2.
                    If textLine(UBound(textLine)) = "" Then
                        stdRow = UBound(textLine) - 1
                    Else
                        stdRow = UBound(textLine)
                    End If

                    ' The header decides the column count, so chkDate needs a header with at least
                    ' four fields to reach columns 1 and 3.
                    stdCol = UBound(Split(textLine(0), ","))
                    Dim prmstbl(stdRow, stdCol) As String

                    For nCnt As Integer = 1 To stdRow
                        Dim prmline() As String = Split(textLine(nCnt), ",")
                        For mCnt As Integer = 0 To UBound(prmline)

                            prmstbl(nCnt, mCnt) = prmline(mCnt)
                        Next mCnt
                    Next nCnt

                    stbl = prmstbl
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                    stbl = New String(0, 0) {}

                Finally
                    ' The reader is closed on both the success path and the error path.
                    Csvreader.Close()
                End Try
            Else
                ' chkDate runs once per run at record 0, so this message appears at most once per
                ' run.
                MessageBox.Show("営業日判定ファイルが見つかりません")
                stbl = New String(0, 0) {}

            End If
        End If
nextProc:

        Return stbl

    End Function

    Private Function PostCheck(ByVal arg() As String, ByVal indata As DataRow) As String

        Dim lstrPost As String = ""
        Dim lPostDate As New Date
        Dim lColnumber As Integer

        '配送日Yesならば「@SDATE]を設定にセット
        If IsNumeric(arg(1)) Then
            lColnumber = CInt(arg(1))
            ' A non-empty value in that column wins; text with - or / is converted with CDate and
            ' reformatted, and any other text is returned as it is.
            If lColnumber > 0 AndAlso indata(lColnumber - 1).ToString() <> "" Then
                Dim lstr = indata(lColnumber - 1).ToString()
                If InStr(lstr, "-") > 0 Or InStr(lstr, "/") > 0 Then
                    lstrPost = CDate(lstr).ToString("yyyyMMdd")
                Else
                    lstrPost = lstr
                End If
                PostCheck = lstrPost
                Exit Function
            End If
        End If

        If arg(0) = "@SDATE" Then
            ' Without @SDATE, lPostDate keeps Date's default value.
            lPostDate = DateTime.Now
        End If

        Dim lNum1 As Integer = 0
        Try
            If IsNumeric(arg(2)) Then
                lColnumber = CInt(arg(2))
                If lColnumber > 0 AndAlso indata(lColnumber - 1).ToString <> "" Then
                    Dim lstr As String = indata(lColnumber - 1).ToString()
                    ' A value shorter than two characters makes Substring throw; the Catch shows
                    ' it and the offset stays 0.
                    lstr = lstr.Substring(0, 2)
                    For pCnt = 0 To PostTable.Rows.Count - 1
                        Dim Prow As DataRow = PostTable.Rows(pCnt)
                        If Prow(0).ToString() = lstr Then
                            ' The first matching row wins. For example, "12345" looks up "12", and
                            ' a column-2 value of 2 gives base plus two days.
                            lNum1 = CInt(Prow(2).ToString())
                            Exit For
                        End If
                    Next pCnt
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ' With no match or no postal column, lNum1 is 0 and the base date is returned.
        lPostDate = lPostDate.AddDays(lNum1)

        lstrPost = lPostDate.ToString("yyyyMMdd")

        PostCheck = lstrPost

    End Function

    Private Function TconvCheck(ByVal col As Integer, ByVal indata As DataRow) As String
        Dim lstrTconv As String = ""
        ' Column 0 means no source column, so "" is returned.
        If col = 0 Then
            Return lstrTconv
        End If
        Dim lstr As String = indata(col - 1).ToString
        For pCnt = 0 To TconvTable.Rows.Count - 1
            Dim Prow As DataRow = TconvTable.Rows(pCnt)
            ' Exact, case-sensitive text match on column 0; the first match gives column 1, and no
            ' match gives "".
            If lstr = Prow(0).ToString() Then
                lstrTconv = Prow(1).ToString()
                Exit For
            End If
        Next pCnt
        Return lstrTconv
    End Function

End Class
