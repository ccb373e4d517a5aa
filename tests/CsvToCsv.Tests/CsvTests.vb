''' <summary>
''' Drives Form1 end to end from a CSV. Each test reads a Shift_JIS file through btnBrowse,
''' answering its file dialog with the path, then clicks btnCsvWrite with the replies its message
''' boxes need and compares the Shift_JIS lines written. Layouts come from 標準レイアウト or from rows
''' given to UseLayout, and output names and folders come from SetAppSettings, so a test sets these
''' before reading. A read comes before each write, since writing disables btnCsvWrite again.
''' </summary>
Public Class CsvTests
    Inherits FormTest

    ''' <summary>
    ''' Taken once per test in yyyyMMdd, the form in which the 作成日 and shipping-date fields are
    ''' expected.
    ''' </summary>
    Private ReadOnly today As String = Date.Now.ToString("yyyyMMdd")
    Private Const ShippingQuestion As String = "日付が指定されていません。出荷日を今日の日付で実行しますか"

    ''' <summary>
    ''' The completion message, carrying the number of CSV rows written.
    ''' </summary>
    Private Function Done(count As Integer) As String
        Return "CSVデータの作成は終了しました" & vbNewLine & "データ作成件数は：" & count & "件です"
    End Function

    ''' <summary>
    ''' Column 5 of the grid is the 入力項目名 combo: the CSV header each layout row takes, or " " when
    ''' it takes none.
    ''' </summary>
    Private Function Mapped() As Object()
        Return Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(5).Value).ToArray()
    End Function

    <Fact>
    Public Sub ReadingACsvMapsItsColumnsIntoTheGrid()
        Dim messages = ReadInput(WriteCsv("a.csv", "番号,名前,住所,日付", "A001,abc,東京都,2026/12/01", "A002,def,大阪府,2026/12/02"))

        ' The single message is the file dialog's own, so reading showed no error.
        Assert.Equal(1, messages.Count)
        ' The combo offers " " first, then the headers in file order.
        Assert.Equal({" ", "番号", "名前", "住所", "日付"}, CType(Grid.Columns("入力項目名"), DataGridViewComboBoxColumn).Items.Cast(Of String)())
        ' Headers go to layout rows by position; the standard layout has six rows, so the last two
        ' stay " ".
        Assert.Equal({"番号", "名前", "住所", "日付", " ", " "}, Mapped())
        Assert.True(form.Controls("btnCsvWrite").Enabled)

        ' A second read replaces the items and the mapping instead of adding to them.
        ReadInput(WriteCsv("b.csv", "日付,番号", "2026/12/01,A001"))
        Assert.Equal({" ", "日付", "番号"}, CType(Grid.Columns("入力項目名"), DataGridViewComboBoxColumn).Items.Cast(Of String)())
        Assert.Equal({"日付", "番号", " ", " ", " ", " "}, Mapped())
    End Sub

    <Fact>
    Public Sub ChoosingACsvColumnSetsTheColumnNumber()
        ReadInput(WriteCsv("a.csv", "番号,名前,住所,日付", "A001,abc,東京都,2026/12/01"))

        ' Row 4 is 区分; a combo index equals the CSV column number because " " sits at index 0, so
        ' 住所 at index 3 gives 3 and " " gives 0, already while the edit is open.
        Grid.CurrentCell = Grid.Rows(4).Cells(5)
        Grid.BeginEdit(True)
        CType(Grid.EditingControl, ComboBox).SelectedIndex = 3
        Assert.Equal(3, Grid.Rows(4).Cells(4).Value)
        CType(Grid.EditingControl, ComboBox).SelectedIndex = 0
        Assert.Equal(0, Grid.Rows(4).Cells(4).Value)
        Grid.EndEdit()
    End Sub

    <Fact>
    Public Sub WritingGivesTheTitleRowAndOneShiftJisLinePerInputRow()
        SetAppSettings("out.csv", temp)
        ReadInput(WriteCsv("in.csv", "番号,名前,住所,日付", "A001,abc,東京都千代田区,2026/12/01", "A002,山田 一,大阪府,2026-12-02"))
        ' The header box adds the layout's item names as the first line.
        CType(form.Controls("chkHeader"), CheckBox).Checked = True

        Dim messages = Click("btnCsvWrite", "OK")

        Assert.Equal({Done(2)}, messages)
        ' J fields become full-width (abc to ａｂｃ, the space in 山田 一 to a full-width space), D
        ' turns both 2026/12/01 and 2026-12-02 into yyyyMMdd, 区分 is its fixed 1 and 作成日 today.
        Assert.Equal({"受注番号,氏名,住所,受注日,区分,作成日", "A001,ａｂｃ,東京都千代田区,20261201,1," & today, "A002,山田　一,大阪府,20261202,1," & today},
                     ReadOutput(Path.Combine(temp, "out.csv")))
        Assert.False(form.Controls("btnCsvWrite").Enabled)
    End Sub

    <Fact>
    Public Sub FieldTypesAreCutQuotedAndSplitOverRows()
        SetAppSettings("out.csv", temp)
        ' Rows are 名前, タイプ, 文字数, 列番号, 固定値, 数式; several items share column 4 and column 5 of the
        ' CSV.
        UseLayout({"X", "X", 10, 1, "固定,値", ""}, {"N", "N", 2, 1, "", ""}, {"9", "9", 5, 2, "0", ""}, {"J", "J", 3, 3, "", ""},
                  {"N1", "N", 2, 4, "", ""}, {"N2", "N", 2, 4, "", ""},
                  {"J1", "J", 1, 5, "", ""}, {"J2", "J", 1, 5, "", ""}, {"J3", "J", 1, 5, "", ""},
                  {"D6", "D", 6, 6, "", ""}, {"D8", "D", 8, 6, "", ""}, {"D0", "D", 8, 7, "", ""},
                  {"固定", "X", 3, Nothing, "固定", ""}, {"最後", "N", 2, 8, "", ""})
        ' The second record leaves c1 and c2 empty so fixed values show, and "short" has nothing
        ' past c1.
        ReadInput(WriteCsv("in.csv", "c1,c2,c3,c4,c5,c6,c7,c8", """a,b"",123,abcde,ABCDE,xyz,2026/12/01,,""LONG,VALUE""", ",,ab,AB,x,20261202,,Z", "short"))

        Click("btnCsvWrite", "OK")

        ' First row traced: "a,b" is quoted for its comma and cut to "a," for N 2; ABCDE fills N1
        ' and N2 as AB and CD; xyz spreads over J1 to J3 as ｘ, ｙ, ｚ, and such shared-column fields
        ' stay quoted even when empty; D 6 gives 261201, D 8 gives 20261201, and an empty D field
        ' gives 0.
        Assert.Equal({"""a,b"",""a,"",123,ａｂｃ,""AB"",""CD"",""ｘ"",""ｙ"",""ｚ"",261201,20261201,0,固定,""LONG,VALUE""",
                      """固定,値"",,0,ａｂ,""AB"","""",""ｘ"","""","""",261202,20261202,0,固定,Z",
                      "short,sh,0,,"""","""","""","""","""",0,0,0,固定,"}, ReadOutput(Path.Combine(temp, "out.csv")))
    End Sub

    <Fact>
    Public Sub FormulasGiveBusinessDaysSequencesAndTheShippingDate()
        ' Tomorrow is marked a holiday, so the next business day after today is the day after
        ' tomorrow.
        Dim dateTable = WriteCsv("dates.csv", "no,date,week,holiday",
                                 "1," & today & ",x,0", "2," & Date.Now.AddDays(1).ToString("yyyyMMdd") & ",x,1", "3," & Date.Now.AddDays(2).ToString("yyyyMMdd") & ",x,0")
        SetAppSettings("out.csv", temp, dateTable)
        UseLayout({"営業日", "X", 8, Nothing, "", "@TODAY+1"}, {"日時連番", "X", 20, Nothing, "A", "@nowseq(3)"},
                  {"連番", "X", 2, Nothing, "", "@SEQ(2)"}, {"出荷日", "X", 8, Nothing, "", "@SDATE"}, {"値", "X", 5, 1, "", ""})
        ReadInput(WriteCsv("in.csv", "値", "v1", "v2"))

        ' Yes answers the question about the missing shipping date, so @SDATE becomes today.
        Dim messages = Click("btnCsvWrite", "Yes", "OK")

        Assert.Equal({ShippingQuestion, Done(2)}, messages)
        Dim lines = ReadOutput(Path.Combine(temp, "out.csv")).Select(Function(l) l.Split(","c)).ToArray()
        Dim businessDay = Date.Now.AddDays(2).ToString("yyyyMMdd")
        Assert.Equal({businessDay, businessDay}, lines.Select(Function(f) f(0)))
        ' @nowseq(3) with fixed value A gives A, 14 digits of date and time, then a 3-digit count.
        Assert.Matches("^A\d{14}001$", lines(0)(1))
        ' Both rows share the time stamp; only the count moves on.
        Assert.Equal(lines(0)(1).Substring(0, 15) & "002", lines(1)(1))
        ' @SEQ(2) counts per row in two digits.
        Assert.Equal({"01", "02"}, lines.Select(Function(f) f(2)))
        Assert.Equal({today & ",v1", today & ",v2"}, lines.Select(Function(f) f(3) & "," & f(4)))
    End Sub

    <Fact>
    Public Sub DcalcAddsThePostalCodeDaysUnlessTheRowHasADate()
        ' The postal-day table sits beside the layouts, as code, area and days.
        WriteSheet(Path.Combine(layoutDir, "postk2.xlsx"), "postk2", {"コード", "地域", "日数"}, {"12", "東京", 2}, {"53", "大阪", 3})
        SetAppSettings("out.csv", temp)
        UseLayout({"到着日", "X", 8, Nothing, "", "@DCALC(@SDATE,2,1)"}, {"郵便番号", "X", 7, 1, "", ""})
        ReadInput(WriteCsv("in.csv", "郵便番号,出荷日", "1234567,", "5300001,2026/12/24", "9990000,"))

        Dim messages = Click("btnCsvWrite", "Yes", "OK")

        Assert.Equal({ShippingQuestion, Done(3)}, messages)
        ' 1234567 starts with 12, so today plus 2 days; 5300001 keeps its own 2026/12/24 instead
        ' of adding 3; 9990000 matches no code and stays at today.
        Assert.Equal({Date.Now.AddDays(2).ToString("yyyyMMdd") & ",1234567", "20261224,5300001", today & ",9990000"}, ReadOutput(Path.Combine(temp, "out.csv")))
    End Sub

    <Fact>
    Public Sub TconvConvertsByItsTableAndClosesTheProgramWithoutIt()
        SetAppSettings("out.csv", temp)
        Dim input = WriteCsv("in.csv", "コード", "A", "B", "C")
        UseLayout({"変換", "X", 5, Nothing, "", "@TCONV(1)"}, {"コード", "X", 5, 1, "", ""})
        ReadInput(input)

        ' Without TCONV.xlsx beside the program one message is shown and the form closes, leaving
        ' out.csv empty.
        Dim messages = Click("btnCsvWrite", "OK", "OK", "OK", "OK")

        Assert.StartsWith("TCONV.XLSXが存在しないため", Assert.Single(messages))
        Assert.True(form.IsDisposed)
        Assert.Empty(ReadOutput(Path.Combine(temp, "out.csv")))

        ' With the table each code takes its 先 value, and C, having no entry, gives an empty
        ' field.
        WriteSheet(Path.Combine(exeDir, "TCONV.xlsx"), "変換表", {"元", "先"}, {"A", "X1"}, {"B", "X2"})
        ' The form was closed above, so the layout is loaded into a new one.
        UseLayout({"変換", "X", 5, Nothing, "", "@TCONV(1)"}, {"コード", "X", 5, 1, "", ""})
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.Equal({"X1,A", "X2,B", ",C"}, ReadOutput(Path.Combine(temp, "out.csv")))
    End Sub

    <Fact>
    Public Sub OutputNameAndFolderComeFromTheSettingsAndTheCommandFileRunsAfter()
        Dim input = WriteCsv("in.csv", "番号", "A001")
        Dim command = Path.Combine(temp, "command.sh")
        File.WriteAllText(command, "#!/bin/sh" & vbLf & "cp '" & temp & "/名前.csv' '" & temp & "/copied.csv'" & vbLf)
        Process.Start("chmod", "+x " & command).WaitForExit()
        SetAppSettings("名前.csv", temp, commandFile:=command)
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.Equal("A001,,,,1," & today, ReadOutput(Path.Combine(temp, "名前.csv")).Single())
        ' The command file copies the output, which proves it ran after writing; this waits up to
        ' about five seconds for the copy.
        Dim waited = 0
        Do Until File.Exists(Path.Combine(temp, "copied.csv")) OrElse waited > 50
            Threading.Thread.Sleep(100)
            waited += 1
        Loop
        Assert.True(File.Exists(Path.Combine(temp, "copied.csv")))

        ' Makes the desktop folder temp, so %USERPROFILE%\Desktop\sub resolves to temp/sub; with
        ' no name set the file is csvtocsv.csv.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", temp)
        Directory.CreateDirectory(Path.Combine(temp, "sub"))
        SetAppSettings("", "%USERPROFILE%\Desktop\sub")
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.True(File.Exists(Path.Combine(temp, "sub", "csvtocsv.csv")))

        ' With neither name nor folder set, output goes to the current directory, which is
        ' restored afterwards.
        Dim workingDir = Environment.CurrentDirectory
        Environment.CurrentDirectory = Path.Combine(temp, "sub")
        Try
            File.Delete(Path.Combine(temp, "sub", "csvtocsv.csv"))
            SetAppSettings("", "")
            ReadInput(input)
            Click("btnCsvWrite", "OK")
            Assert.True(File.Exists(Path.Combine(temp, "sub", "csvtocsv.csv")))
        Finally
            Environment.CurrentDirectory = workingDir
        End Try
    End Sub

    <Fact>
    Public Sub TheIniNamesTheOutputFileOfThePatternElseTheSettingsDo()
        Dim input = WriteCsv("in.csv", "番号", "A001")
        Dim ini = Path.Combine(layoutDir, "csvtocsv.ini")
        SetAppSettings("out.csv", temp)
        ' The section named after the chosen pattern wins over the settings; its key matches
        ' regardless of case and spacing, and a backslashed path is taken.
        File.WriteAllText(ini, "[other]" & vbLf & "out=other.csv" & vbLf & "[標準レイアウト]" & vbLf & "OUT = " & temp.Replace("/", "\") & "\ini.csv" & vbLf)
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.Equal("A001,,,,1," & today, ReadOutput(Path.Combine(temp, "ini.csv")).Single())

        ' A bare file name goes to the settings folder.
        File.WriteAllText(ini, "[標準レイアウト]" & vbLf & "out=bare.csv" & vbLf)
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.True(File.Exists(Path.Combine(temp, "bare.csv")))

        ' With no section for this pattern the settings name is used and other sections are
        ' ignored.
        File.WriteAllText(ini, "[other]" & vbLf & "out=other.csv" & vbLf)
        ReadInput(input)
        Click("btnCsvWrite", "OK")
        Assert.True(File.Exists(Path.Combine(temp, "out.csv")))
        Assert.False(File.Exists(Path.Combine(temp, "other.csv")))
    End Sub

    <Fact>
    Public Sub ARecordWithTooManyFieldsIsReportedAndReadingStopsThere()
        SetAppSettings("out.csv", temp)

        Dim messages = ReadInput(WriteCsv("in.csv", "番号,名前", "1,a", "2,b,extra", "3,c"))

        ' The file dialog plus one report about the second record.
        Assert.Equal(2, messages.Count)
        Click("btnCsvWrite", "OK")
        ' The record with the extra field is still written without it; reading stops before the
        ' third.
        Assert.Equal({"1,ａ,,,1," & today, "2,ｂ,,,1," & today}, ReadOutput(Path.Combine(temp, "out.csv")))
    End Sub
End Class
