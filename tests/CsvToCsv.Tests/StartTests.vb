Imports System.Configuration

Public Class StartTests
    <Fact>
    Public Sub FirstStartStoresTheLimitAndLoadsTheStandardLayout()
        Using form As New CsvToCsv.Form1
            Dim messages = Dialogs.Answer(AddressOf form.Show)

            Assert.Empty(messages)
            Dim settings = CType(GetType(CsvToCsv.Form1).Assembly.GetType("CsvToCsv.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
            Assert.Equal(DateTime.Now.AddMonths(1).ToShortDateString(), settings("ExpireDate"))
            Assert.Equal({"標準レイアウト"}, CType(form.Controls("cmbPattern"), ComboBox).Items.Cast(Of String)())
            Dim grid = CType(form.Controls("dgv1"), DataGridView)
            Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Select(
                Function(r) String.Join("|", r.Cells(0).Value, r.Cells(1).Value, r.Cells(2).Value, r.Cells(3).Value, r.Cells(4).Value, r.Cells(6).Value, r.Cells(7).Value))
            Assert.Equal({"受注番号|X|10||1||", "氏名|J|20||2||", "住所|N|30||3||", "受注日|D|8||4||", "区分|X|1||0|1|", "作成日|X|8||0||@TODAY"}, rows)
            Assert.True(grid.Columns(0).ReadOnly AndAlso grid.Columns(4).ReadOnly AndAlso grid.Columns(8).ReadOnly)
        End Using
    End Sub
End Class
