Imports System.Configuration

Public Class StartTests
    Private Shared ReadOnly Settings As ApplicationSettingsBase =
        CType(GetType(CsvToCsv.Form1).Assembly.GetType("CsvToCsv.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)

    <Fact>
    Public Sub FirstStartStoresTheLimitAndLoadsTheStandardLayout()
        Using form As New CsvToCsv.Form1
            Dim messages = Dialogs.Answer(AddressOf form.Show)

            Assert.Empty(messages)
            Assert.Equal(DateTime.Now.AddMonths(1).ToShortDateString(), Settings("ExpireDate"))
            Assert.Equal({"標準レイアウト"}, CType(form.Controls("cmbPattern"), ComboBox).Items.Cast(Of String)())
            Dim grid = CType(form.Controls("dgv1"), DataGridView)
            Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Select(
                Function(r) String.Join("|", r.Cells(0).Value, r.Cells(1).Value, r.Cells(2).Value, r.Cells(3).Value, r.Cells(4).Value, r.Cells(6).Value, r.Cells(7).Value))
            Assert.Equal({"受注番号|X|10||1||", "氏名|J|20||2||", "住所|N|30||3||", "受注日|D|8||4||", "区分|X|1||0|1|", "作成日|X|8||0||@TODAY"}, rows)
            Assert.True(grid.Columns(0).ReadOnly AndAlso grid.Columns(4).ReadOnly AndAlso grid.Columns(8).ReadOnly)
        End Using
    End Sub

    ''' <summary>
    ''' Application.Exit leaves a quit in its thread's message queue, which would end the next
    ''' dialog shown on that thread; a test that exits runs on a thread of its own.
    ''' </summary>
    Private Shared Sub OnOwnThread(test As Action)
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Try
                    test()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    <Fact>
    Public Sub AStartPastTheLimitSaysSoAndExits()
        Dim limit = Settings("ExpireDate")
        Settings("ExpireDate") = DateTime.Now.AddDays(-1).ToShortDateString()
        Try
            OnOwnThread(
                Sub()
                    Using form As New CsvToCsv.Form1
                        Assert.Equal({"使用期限が過ぎましたのでこのプログラムは起動できません"}, Dialogs.Answer(AddressOf form.Show, "OK"))
                        Assert.True(form.IsDisposed)
                    End Using
                End Sub)
        Finally
            Settings("ExpireDate") = limit
        End Try
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        OnOwnThread(
            Sub()
                Using form As New CsvToCsv.Form1
                    Dialogs.Answer(AddressOf form.Show)
                    CType(form.Controls("btnExit"), Button).PerformClick()
                    Assert.True(form.IsDisposed)
                End Using
            End Sub)
    End Sub
End Class
