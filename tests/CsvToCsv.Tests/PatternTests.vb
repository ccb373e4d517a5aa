Imports MiniExcelLibs

''' <summary>
''' Checks the pattern buttons by the files they leave in layoutDir: registering writes name.xlsx
''' with one sheet of the same name and lists it in cmbPattern, updating rewrites the chosen file
''' after Yes, and deleting removes both file and entry. 標準レイアウト must come through update and delete
''' unchanged to the byte. FormTest clears every other file in layoutDir after each test, which the
''' file count checked below relies on.
''' </summary>
Public Class PatternTests
    Inherits FormTest

    ''' <summary>
    ''' Every column but 5, the CSV mapping, joined with whether the row is shown.
    ''' </summary>
    Private Function GridRows() As String()
        Return Grid.Rows.Cast(Of DataGridViewRow)().Select(
            Function(r) String.Join("|", r.Cells(0).Value, r.Cells(1).Value, r.Cells(2).Value, r.Cells(3).Value, r.Cells(4).Value, r.Cells(6).Value, r.Cells(7).Value, r.Visible)).ToArray()
    End Function

    <Fact>
    Public Sub RegisteredPatternIsWrittenAndChoosingItLoadsTheSameRows()
        ' Edits 固定値 on row 0, 非表示 on row 1, 列番号 on row 2 and 数式 on row 5.
        Grid.Rows(0).Cells(6).Value = "0001"
        Grid.Rows(1).Cells(3).Value = "1"
        Grid.Rows(2).Cells(4).Value = 0
        Grid.Rows(5).Cells(7).Value = "@SEQ(3)"

        ' Answers the name InputBox, then the confirmation.
        Dim messages = Click("BtnPatternAdd", "テスト登録", "OK")

        Assert.Equal("パターンが「テスト登録」という名前で保存されました", messages.Last())
        Assert.Equal({"テスト登録"}, MiniExcel.GetSheetNames(Path.Combine(layoutDir, "テスト登録.xlsx")))
        Assert.Equal("テスト登録", Pattern.Text)
        Pattern.SelectedItem = "標準レイアウト"
        ' Choosing a pattern reloads the grid from its file.
        Assert.Equal("", Grid.Rows(0).Cells(6).Value)
        Pattern.SelectedItem = "テスト登録"
        ' 非表示 1 comes back as a hidden 氏名 row.
        Assert.Equal({"受注番号|X|10||1|0001||True", "氏名|J|20|1|2|||False", "住所|N|30||0|||True", "受注日|D|8||4|||True",
                      "区分|X|1||0|1||True", "作成日|X|8||0||@SEQ(3)|True"}, GridRows())
    End Sub

    <Fact>
    Public Sub RegisterRefusesAnEmptyOrListedName()
        ' An empty name ends after the InputBox, with no further message.
        Assert.Equal({"パターン登録"}, Click("BtnPatternAdd", ""))
        Dim messages = Click("BtnPatternAdd", "標準レイアウト", "OK")

        Assert.StartsWith("既に登録されているパターン名です", messages.Last())
        Assert.Equal({"標準レイアウト"}, Pattern.Items.Cast(Of String)())
        ' No file was written beside 標準レイアウト.xlsx.
        Assert.Equal(1, Directory.GetFiles(layoutDir).Length)
    End Sub

    <Fact>
    Public Sub UpdateRewritesTheChosenPatternOnYes()
        RegisterAndChoose("テスト更新")
        Grid.Rows(0).Cells(6).Value = "更新後"

        Assert.Equal({"パターンを更新してもいいですか"}, Click("btnPatternUpdate", "No"))
        ' No leaves the file as registered, its 固定値データ cell empty.
        Assert.Null(FirstFixedValue("テスト更新"))
        Dim messages = Click("btnPatternUpdate", "Yes", "OK")

        Assert.Equal("パターンが「テスト更新」が更新されました", messages.Last())
        Assert.Equal("更新後", FirstFixedValue("テスト更新"))
    End Sub

    ''' <summary>
    ''' Registers the grid as a pattern and chooses it; registering selects the name without
    ''' loading it, so the choice goes through 標準レイアウト.
    ''' </summary>
    Private Sub RegisterAndChoose(name As String)
        Click("BtnPatternAdd", name, "OK")
        Pattern.SelectedItem = "標準レイアウト"
        Pattern.SelectedItem = name
    End Sub

    Private Function FirstFixedValue(name As String) As String
        ' The first data row, keyed by the header row.
        Dim first = CType(MiniExcel.Query(Path.Combine(layoutDir, name & ".xlsx"), useHeaderRow:=True, sheetName:=name).First(), IDictionary(Of String, Object))
        Return CStr(first("固定値データ"))
    End Function

    <Fact>
    Public Sub DeleteRemovesTheFileAndTheListEntry()
        RegisterAndChoose("テスト削除")

        Dim messages = Click("btnPatternDelete", "Yes")

        ' Deleting asks once and shows nothing after.
        Assert.Equal({"パターンを削除してもいいですか"}, messages)
        Assert.False(File.Exists(Path.Combine(layoutDir, "テスト削除.xlsx")))
        Assert.Equal({"標準レイアウト"}, Pattern.Items.Cast(Of String)())
        Pattern.SelectedItem = "標準レイアウト"
        Assert.Equal("受注番号", Grid.Rows(0).Cells(0).Value)
    End Sub

    <Fact>
    Public Sub StandardLayoutIsRefusedByUpdateAndDelete()
        Dim standard = Path.Combine(layoutDir, "標準レイアウト.xlsx")
        Dim before = File.ReadAllBytes(standard)
        Pattern.SelectedItem = "標準レイアウト"
        Grid.Rows(0).Cells(6).Value = "変更"

        ' Spare replies cover any further dialogs; only the refusal text is checked.
        Dim updateMessages = Click("btnPatternUpdate", "OK", "Yes", "OK", "OK")
        Dim deleteMessages = Click("btnPatternDelete", "OK")

        Assert.Contains("標準レイアウトは置き換えることはできません", updateMessages)
        Assert.Equal({"標準レイアウトは削除できません"}, deleteMessages)
        ' Neither button changed the standard file.
        Assert.Equal(before, File.ReadAllBytes(standard))
        Assert.Contains("標準レイアウト", Pattern.Items.Cast(Of String)())
    End Sub
End Class
