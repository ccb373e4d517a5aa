Imports System.Configuration

Public Class StartTests
    ''' <summary>
    ''' Reads the program's settings by reflection through Form1's assembly, so the tests read and
    ''' set the same ExpireDate the form uses.
    ''' </summary>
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
            ' Each row becomes one pipe-joined string of cells 0 to 4, 6 and 7, skipping cell 5,
            ' so an empty cell leaves an empty part, as in "受注番号|X|10||1||".
            Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Select(
                Function(r) String.Join("|", r.Cells(0).Value, r.Cells(1).Value, r.Cells(2).Value, r.Cells(3).Value, r.Cells(4).Value, r.Cells(6).Value, r.Cells(7).Value))
            Assert.Equal({"受注番号|X|10||1||", "氏名|J|20||2||", "住所|N|30||3||", "受注日|D|8||4||", "区分|X|1||0|1|", "作成日|X|8||0||@TODAY"}, rows)
            Assert.True(grid.Columns(0).ReadOnly AndAlso grid.Columns(4).ReadOnly AndAlso grid.Columns(8).ReadOnly)
        End Using
    End Sub

    ''' <summary>
    ''' Runs Form1 in a message loop on a thread of its own, as the program runs its main form, and
    ''' returns the dialogs' messages when the loop ends. Application.Exit ends such a loop through
    ''' its form, with nothing left behind in the queues of the other tests.
    ''' </summary>
    Private Shared Function RunProgram(answers As String(), Optional whenShown As Action(Of Form) = Nothing) As List(Of String)
        ' Both locals are written on the worker thread and read only after Join returns.
        Dim messages As List(Of String) = Nothing
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Dim form As New CsvToCsv.Form1
                ' Runs once the form first appears, inside the loop and on the form's own thread.
                If whenShown IsNot Nothing Then AddHandler form.Shown, Sub() whenShown(form)
                Try
                    messages = Dialogs.Answer(Sub() Application.Run(form), answers)
                Catch ex As Exception
                    ' Kept here so that an error on the worker thread still fails the test.
                    failure = ex
                End Try
            End Sub)
        thread.Start()
        ' Fails the test if the loop has not ended within 60 seconds.
        Assert.True(thread.Join(60000))
        ' Rethrows on the test thread, keeping the original stack trace.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Return messages
    End Function

    <Fact>
    Public Sub AStartPastTheLimitSaysSoAndExits()
        Dim limit = Settings("ExpireDate")
        ' Yesterday's date puts the limit in the past before the program starts.
        Settings("ExpireDate") = DateTime.Now.AddDays(-1).ToShortDateString()
        Try
            Assert.Equal({"使用期限が過ぎましたのでこのプログラムは起動できません"}, RunProgram({"OK"}))
        Finally
            ' Restores the saved limit even when the assertion fails, so that other tests see it
            ' unchanged.
            Settings("ExpireDate") = limit
        End Try
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        ' With no answers given, clicking Exit must end the loop without any message.
        Assert.Empty(RunProgram({}, Sub(form) CType(form.Controls("btnExit"), Button).PerformClick()))
    End Sub
End Class
