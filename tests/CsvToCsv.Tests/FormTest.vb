Imports System.Configuration
Imports System.Reflection
Imports System.Text
Imports MiniExcelLibs

''' <summary>
''' A Form1 started as the program starts it, with the ways a user reaches it: its controls, its
''' buttons (with their dialogs answered), and the files and settings it reads. The files a test
''' puts beside the program, its folder and the settings are cleared after it.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("shift_jis")
    Protected ReadOnly exeDir As String = Path.GetDirectoryName(GetType(CsvToCsv.Form1).Assembly.Location)
    Protected ReadOnly layoutDir As String = Path.Combine(exeDir, "layout")
    Protected ReadOnly temp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Protected form As New CsvToCsv.Form1

    Public Sub New()
        Dialogs.Answer(AddressOf form.Show)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        For Each file In Directory.GetFiles(layoutDir).Where(Function(f) Path.GetFileName(f) <> "標準レイアウト.xlsx").Append(Path.Combine(exeDir, "TCONV.xlsx"))
            IO.File.Delete(file)
        Next
        Directory.Delete(temp, True)
        SetAppSettings("", "")
    End Sub

    Protected ReadOnly Property Pattern As ComboBox
        Get
            Return CType(form.Controls("cmbPattern"), ComboBox)
        End Get
    End Property

    Protected ReadOnly Property Grid As DataGridView
        Get
            Return CType(form.Controls("dgv1"), DataGridView)
        End Get
    End Property

    Protected Function Click(button As String, ParamArray answers As String()) As List(Of String)
        Return Dialogs.Answer(AddressOf CType(form.Controls(button), Button).PerformClick, answers)
    End Function

    ''' <summary>
    ''' Writes a Shift_JIS CSV in the test's folder and returns its path.
    ''' </summary>
    Protected Function WriteCsv(name As String, ParamArray lines As String()) As String
        Dim file = Path.Combine(temp, name)
        IO.File.WriteAllLines(file, lines, ShiftJis)
        Return file
    End Function

    ''' <summary>
    ''' Writes a sheet of rows, the first of them its header, as an .xlsx file.
    ''' </summary>
    Protected Shared Sub WriteSheet(file As String, sheetName As String, ParamArray rows As Object()())
        Dim records = rows.Select(Function(r) Enumerable.Range(0, r.Length).ToDictionary(Function(c) c.ToString(), Function(c) r(c))).ToList()
        MiniExcel.SaveAs(file, records, printHeader:=False, sheetName:=sheetName, overwriteFile:=True)
    End Sub

    ''' <summary>
    ''' Writes layout/テスト.xlsx from rows of 名前, タイプ, 文字数, 列番号, 固定値, 数式, starts the
    ''' program again, so that it lists the file, and chooses it.
    ''' </summary>
    Protected Sub UseLayout(ParamArray rows As Object()())
        Dim sheet = {New Object() {"CSVデータ項目", "タイプ", "文字数", "非表示", "列番号", "固定値データ", "数式", "備考"}}.Concat(
            rows.Select(Function(r) New Object() {r(0), r(1), r(2), Nothing, r(3), r(4), r(5), Nothing}))
        WriteSheet(Path.Combine(layoutDir, "テスト.xlsx"), "テスト", sheet.ToArray())
        form.Dispose()
        form = New CsvToCsv.Form1
        Dialogs.Answer(AddressOf form.Show)
        Pattern.SelectedItem = "テスト"
    End Sub

    Protected Function ReadInput(file As String) As List(Of String)
        Return Click("btnBrowse", file)
    End Function

    Protected Function ReadOutput(file As String) As String()
        Return IO.File.ReadAllLines(file, ShiftJis)
    End Function

    ''' <summary>
    ''' Sets the appSettings that the program reads. Mono keeps the configuration that it has read
    ''' and ignores RefreshSection, so its copy is changed in place.
    ''' </summary>
    Protected Shared Sub SetAppSettings(csvName As String, csvPath As String, Optional dateTable As String = "", Optional commandFile As String = "")
        ConfigurationManager.AppSettings.Get("Csv Name")
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Dim config = CType(system.GetType().GetField("cfg", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(system), System.Configuration.Configuration)
        For Each setting In {("Csv Name", csvName), ("Csv Path", csvPath), ("Date Table", dateTable), ("Command File", commandFile)}
            config.AppSettings.Settings.Remove(setting.Item1)
            config.AppSettings.Settings.Add(setting.Item1, setting.Item2)
        Next
    End Sub
End Class
