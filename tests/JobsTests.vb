Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports Npgsql
Imports Xunit

''' <summary>
''' The installer's jobs, run through its own classes against the real elrovex database and
''' answered as a user would, by pressing the windows' buttons. The tests share the database,
''' so they stand in one class, which xunit runs one test after another.
''' </summary>
Public Class JobsTests
    Implements IDisposable

    Private Const ConnectionString As String = "Host=127.0.0.1;Port=5432;Username=postgres;Password=YOUR_DB_PASSWORD;Database=elrovex"
    Private ReadOnly year As Integer = DateTime.Now.Year
    ' What each test starts from: a stale group '37' list and a row of another group.
    Private Const StaleRows As String = "12:1:other:10 37:1:2005:10"

    Public Sub New()
        Sql("delete from mst_b_cd")
        Sql("insert into mst_b_cd (mst_grp_cd, mst_b_cd, mst_b_nm, sort_no) values ('12', '1', @p0, 10), ('37', '1', @p1, 10)", "other", "2005")
    End Sub

    ' A failed test leaves its windows open, in the next test's way.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            f.Invoke(New MethodInvoker(AddressOf f.Close))
        Next
    End Sub

    <Fact>
    Public Sub Start_CancelAtConfirmationExitsZeroAndLeavesTheTable()
        Dim program As Process = Process.Start("mono", """" & GetType(alert).Assembly.Location & """")
        ' The confirmation's title names last year.
        Dim search As Process = Process.Start("xdotool", "search --sync --onlyvisible --name ""ELROVEX PIMS " & (year - 1) & """")
        Assert.True(search.WaitForExit(30000))
        For i As Integer = 1 To 60
            If program.WaitForExit(500) Then Exit For
            Process.Start("xdotool", "key Escape").WaitForExit()
        Next
        Assert.Equal(0, program.ExitCode)
        Assert.Equal(StaleRows, Rows())
    End Sub

    <Fact>
    Public Sub Install_RebuildsTheYearList_CopiesAndCloses()
        Dim returned As Integer = -1
        Dim ui As Thread = StartUi(Sub() returned = main.RegistMain())
        Click(WaitForForm(Function(f) f.Text.Contains((year - 1) & "年対応パッチ")), "OK")
        Dim window As alert = WaitForResult("インストールが正常に終了しました。")

        Assert.Equal("ELROVEX PIMS " & year & "年対応パッチのインストール", window.Text)
        Assert.Contains((year + 1) & "年1月～12月分", window.TextBox1.Text)
        Assert.Contains("「" & year & "年」が選択できる", window.TextBox1.Text)
        Dim expected As String = "12:1:other:10"
        For y As Integer = 2005 To year
            expected &= " 37:" & (y - 2004) & ":" & y & ":" & (y - 2004) * 10
        Next
        Assert.Equal(expected, Rows())

        Click(window, "テキストをコピー")
        Assert.Equal(window.TextBox1.Text, window.Invoke(New Func(Of String)(AddressOf Clipboard.GetText)))

        Click(window, "終 了")
        Assert.True(ui.Join(10000))
        Assert.Equal(0, returned)
    End Sub

    <Fact>
    Public Sub AlreadyInstalled_ChangesNothing()
        Sql("insert into mst_b_cd (mst_grp_cd, mst_b_cd, mst_b_nm, sort_no) values ('37', '2', @p0, 20)", year.ToString())
        Dim ui As Thread = StartUi(AddressOf alert.Main)
        Dim window As alert = WaitForResult("本パッチは、既にインストール済みです。")

        Assert.Equal(StaleRows & " 37:2:" & year & ":20", Rows())
        Click(window, "終 了")
        Assert.True(ui.Join(10000))
    End Sub

    <Fact>
    Public Sub Failure_RollsBackKeepsTheOldListAndLogs()
        ' The insert of 2010 fails after the delete has run.
        Sql("alter table mst_b_cd add constraint no_2010 check (mst_grp_cd <> '37' or mst_b_nm <> '2010')")
        Try
            Dim ui As Thread = StartUi(Sub() main.RegistMain())
            Click(WaitForForm(Function(f) f.Text.Contains("インストール確認")), "OK")
            Dim window As alert = WaitForResult("エラーが発生しました。")

            Assert.Contains("ヘルプデスク", window.labemsg.Text)
            Assert.Contains("no_2010", window.TextBox1.Text)
            Assert.EndsWith(window.TextBox1.Text & vbCrLf, File.ReadAllText("elrovex2015_SystemError.log"))
            Assert.Equal(StaleRows, Rows())
            Click(window, "終 了")
            Assert.True(ui.Join(10000))
        Finally
            Sql("alter table mst_b_cd drop constraint no_2010")
        End Try
    End Sub

    Private Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using con As New NpgsqlConnection(ConnectionString)
            con.Open()
            Using cmd As New NpgsqlCommand(text, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' The table as group:code:name:sort_no, a row each.
    Private Function Rows() As String
        Return Sql("select string_agg(mst_grp_cd || ':' || mst_b_cd || ':' || mst_b_nm || ':' || sort_no, ' ' order by mst_grp_cd, sort_no) from mst_b_cd")
    End Function

    ' The program's windows run on a thread of their own, as on its main thread.
    Private Function StartUi(ByVal start As ThreadStart) As Thread
        Dim ui As New Thread(start)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Return ui
    End Function

    Private Function WaitForForm(ByVal match As Func(Of Form, Boolean)) As Form
        For i As Integer = 1 To 300
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                If f.Visible AndAlso match(f) Then Return f
            Next
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("no such window")
    End Function

    ' Waits for the progress window to show its result, which enables Close in the same step.
    Private Function WaitForResult(ByVal status As String) As alert
        Dim window As alert = WaitForForm(Function(f) TypeOf f Is alert)
        Dim shown As String = ""
        For i As Integer = 1 To 300
            shown = window.Invoke(New Func(Of String)(Function() window.labemsg.Text))
            If shown.StartsWith(status) Then
                Assert.True(window.btnClose.Enabled)
                Return window
            End If
            Thread.Sleep(100)
        Next
        Throw New TimeoutException("the window still says " & shown)
    End Function

    Private Sub Click(ByVal window As Form, ByVal text As String)
        Dim button As Button = window.Controls.OfType(Of Button).First(Function(b) b.Text = text)
        window.Invoke(New MethodInvoker(AddressOf button.PerformClick))
    End Sub

End Class
