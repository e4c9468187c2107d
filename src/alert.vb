' Runs a yearly update as a form whose Load starts a worker thread. The worker checks a PostgreSQL
' master table for the current year's row and, if none exists, rebuilds every row of group '37'
' inside one transaction. The worker sends status text and the final result back to the UI thread
' through Invoke, and pauses between stages so each status stays on screen. Results travel as an
' ArrayList: item 0 is the label text, and an optional item 1 fills the copyable text box.
' Failures at each stage are logged through OutputLog and returned in that same shape.
Imports System
Imports System.Text
Imports System.Windows.Forms
Imports Npgsql
Imports System.Threading
Imports System.Threading.Thread

Public Class alert

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        '初期化後に、初期化処理を InitializeComponent() 呼び出しの後に追加してください。

    End Sub

    ''' <summary>
    ''' Worker started in alert_Load; RunProgress reads this field to end the thread it is running
    ''' on.
    ''' </summary>
    Private elrovexThread As Thread
    Delegate Sub SetLblProcessTextDelegate(ByVal Value As String)
    Delegate Sub ShowResultDelegate(ByVal resultMessage As ArrayList)
    ''' <summary>
    ''' Both fields are set in alert_Load before the worker starts, because InsertData reads
    ''' targetyear from the other thread.
    ''' </summary>
    Private dtNow As DateTime
    Private targetyear As Integer
    ''' <summary>
    ''' Shared by alert_Load and InsertData so that label changes from either thread go through
    ''' Invoke.
    ''' </summary>
    Public LblProcessTextDelegate As New SetLblProcessTextDelegate(AddressOf SetLblProcessText)

    <STAThreadAttribute()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New alert())
    End Sub


    ''' <summary>
    ''' Update repaints at once, so the text shows even while the UI thread is blocked in Sleep
    ''' inside alert_Load.
    ''' </summary>
    Private Sub SetLblProcessText(ByVal Value As String)
        Me.labemsg.Text = Value
        Me.labemsg.Update()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click
        ' Passing True keeps the copied text on the clipboard after the program exits.
        Clipboard.SetDataObject(Me.TextBox1.Text, True)
    End Sub

    Private Sub alert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        dtNow = DateTime.Now
        targetyear = dtNow.Year
        Me.Text = "ELROVEX PIMS " + targetyear.ToString + "年対応パッチのインストール"
        Try
            elrovexThread = New Thread(AddressOf Me.RunProgress)
            elrovexThread.Start()

            ' Called on the UI thread, Invoke runs synchronously. The two-second Sleep then blocks
            ' this thread, so the worker's first Invoke cannot run until Load returns.
            Me.Invoke(LblProcessTextDelegate, New Object() {"処理を開始しました・・・"})
            System.Threading.Thread.Sleep(2000)
        Catch ex As Exception
            ' Covers only thread creation and the first label update. It builds the same two-item
            ' list that ShowResult expects and shows it directly, because this code is already on
            ' the UI thread.
            Dim resultMessage As New ArrayList
            resultMessage.Add("エラーが発生しました。" & vbCrLf & "お手数をおかけいたしますが、ヘルプデスク" & vbCrLf & _
            "https://www.helpdesk.example" & vbCrLf & "にお問合せください。" & vbCrLf & "お問合せの際は、" _
            & "以下のテキスト（コピー可能）を付記してください。")
            resultMessage.Add(ex.Message)
            OutputLog.OutputLogNoFile(ex.Message)

            Me.labemsg.Text = resultMessage(0)
            If resultMessage.Count > 1 Then
                Me.TextBox1.Text = resultMessage(1)
                Me.TextBox1.Visible = True
                Me.btnCopy.Visible = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Close is disabled and the result controls are hidden before the
    ''' install, so the form cannot be closed mid-run. ShowResult turns Close back on afterwards.
    ''' </summary>
    Private Sub RunProgress()
        '処理開始のとき
        Me.Invoke(New MethodInvoker(Sub()
                                        Me.btnClose.Enabled = False
                                        Me.TextBox1.Visible = False
                                        Me.btnCopy.Visible = False
                                    End Sub))
        Dim resultMessage As ArrayList = InsertData()
        Me.Invoke(New ShowResultDelegate(AddressOf ShowResult), New Object() {resultMessage})

        elrovexThread.Abort()
        elrovexThread.Join()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke. A one-item list only sets the label, and the text box
    ''' and Copy button appear only when a second item exists.
    ''' </summary>
    Private Sub ShowResult(ByVal resultMessage As ArrayList)
        Me.labemsg.Text = resultMessage(0)
        If resultMessage.Count > 1 Then
            Me.TextBox1.Text = resultMessage(1)
            Me.TextBox1.Visible = True
            Me.btnCopy.Visible = True
        End If
        'ボタンの有効化
        Me.btnClose.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns an error pair if connecting fails, one message if the year row already exists, or a
    ''' success message plus a follow-up text after committing. Any later exception rolls back and
    ''' returns an error pair.
    ''' </summary>
    Private Function InsertData() As ArrayList
        Dim resultMessage As New ArrayList
        Dim con As NpgsqlConnection
        Dim trn As NpgsqlTransaction

        '例外処理(TRY～CATCH～FINALLY～END TRY)
        Try
            ' Kept separate so that connection failures return at once, before cmd or the reader
            ' are created.
            Try
                con = GetNpgsqlConn()
                con.Open()

                trn = con.BeginTransaction()

            Catch ex As Exception
                resultMessage.Add("エラーが発生しました。" & vbCrLf & "お手数をおかけいたしますが、ヘルプデスク" & vbCrLf & "https://www.helpdesk.example" & vbCrLf & "にお問合せください。" & vbCrLf & "お問合せの際は、" & "以下のテキスト（コピー可能）を付記してください。")
                resultMessage.Add(ex.Message)
                OutputLog.OutputLogNoFile(ex.Message)
                ' The outer Finally still runs on this return and closes the connection, if there is one.
                Return resultMessage
            End Try

            Dim cmd As New NpgsqlCommand
            Dim dr As NpgsqlDataReader
            Dim sb As StringBuilder

            cmd.Connection = con
            cmd.Transaction = trn
            '処理開始のとき
            Me.Invoke(LblProcessTextDelegate, New Object() {"データベース接続を開始しました・・・"})
            ' Pauses the worker, keeping this status on the label before the next stage replaces
            ' it.
            System.Threading.Thread.Sleep(2000)

            sb = New StringBuilder()
            ' A count above zero means a row named after targetyear already exists in group '37',
            ' so the table is left unchanged.
            sb.Append("select count(*) from mst_b_cd where mst_grp_cd='37' and mst_b_nm='" + targetyear.ToString + "'")
            cmd.CommandText = sb.ToString()

            dr = cmd.ExecuteReader()

            If dr.Read Then
                If dr(0) > 0 Then
                    resultMessage.Add("本パッチは、既にインストール済みです。" & vbCrLf & "このためインストールは行われませんでした。")
                Else
                    ' The reader must be closed before the same connection can run the delete and
                    ' inserts.
                    dr.Close()
                    '処理開始のとき
                    Me.Invoke(LblProcessTextDelegate, New Object() {"環境が確認できました。インストールを実行中です・・・"})
                    System.Threading.Thread.Sleep(3000)

                    sb = New StringBuilder()
                    ' Deleting the whole group lets the loop rebuild it with consecutive codes
                    ' from 1. Because this runs inside the transaction, a later failure also
                    ' undoes the delete.
                    sb.Append(" delete  from mst_b_cd where mst_grp_cd = '37' ")
                    cmd.CommandText = sb.ToString()
                    cmd.ExecuteNonQuery()

                    Dim startyear As Integer = 2005
                    Dim mst_b_cd As Integer = 1
                    Dim sort_no As Integer = 10
                    ' Inserts one row per year from 2005 through targetyear. For 2016 that is 12
                    ' rows, with codes 1 to 12 and sort numbers 10 to 120.
                    While startyear <> targetyear + 1
                        sb = New StringBuilder()
                        sb.Append("insert into mst_b_cd (mst_grp_cd, mst_b_cd, mst_b_nm, sort_no, cre_tm,  upd_tm)")
                        ' mst_b_cd and the year are written as quoted strings, and sort_no as a
                        ' bare number.
                        sb.Append(" values ('37', '" + mst_b_cd.ToString + "', '" + startyear.ToString + "'," + sort_no.ToString + ", now(),  now() );")
                        cmd.CommandText = sb.ToString()
                        cmd.ExecuteNonQuery()
                        startyear = startyear + 1
                        mst_b_cd = mst_b_cd + 1
                        sort_no = sort_no + 10
                    End While

                    ' Commits only after every insert has succeeded. An exception before this
                    ' point goes to the Catch, which rolls back.
                    trn.Commit()

                    resultMessage.Add("インストールが正常に終了しました。" & vbCrLf & vbCrLf)
                    ' Names the next year's submission, and targetyear as the year that becomes
                    ' selectable.
                    resultMessage.Add("これにより" + CStr(targetyear + 1) + "年1月～12月分の学会提出ファイル（" + _
                                                                CStr(targetyear + 1) + "年2月ごろ提出予定）が作成できます。" + vbCr + vbLf + _
                                                                "画面でご確認いただくには、ELROVEX PIMSにログイン後、【学会提出】-【作成】メニューを選択していただくと、集計年に「" + CStr(targetyear) + "年」が選択できるようになっています。")
                End If
            End If

        Catch ex As Exception
            '例外が発生した時の処理
            If trn IsNot Nothing Then
                ' Undoes the delete and any inserts already made in this transaction.
                trn.Rollback()
            End If

            resultMessage.Add("エラーが発生しました。" & vbCrLf & "お手数をおかけいたしますが、ヘルプデスク" & vbCrLf & "https://www.helpdesk.example" & vbCrLf & "にお問合せください。" & vbCrLf & "お問合せの際は、" & "以下のテキスト（コピー可能）を付記してください。")
            resultMessage.Add(ex.Message)
            OutputLog.OutputLogNoFile(ex.Message)

        Finally
            '例外処理の最後に必ず実行される処理
            If con IsNot Nothing Then
                ' Runs on every path, including the early return from the inner Catch and the
                ' already-installed branch.
                con.Close()
            End If
        End Try

        '例外処理の後に実行される処理
        Return resultMessage
    End Function

    ''' <summary>
    ''' Builds a connection string for a local server with pooling options and returns the
    ''' connection unopened; InsertData opens it.
    ''' </summary>
    Private Function GetNpgsqlConn() As NpgsqlConnection

        Dim ServerIP As String = "127.0.0.1"
        Dim PortNo As String = "5432"
        Dim DatabaseName As String = "elrovex"
        Dim UserId As String = "postgres"
        Dim PassWord As String = "YOUR_DB_PASSWORD"
        Dim EnCoding As String = "UTF8"
        Dim Pooling As String = "true"
        Dim ConnectionLifetime As String = "0"
        Dim MaxPoolSize As String = "100"
        Dim MinPoolSize As String = "1"

        Dim con As NpgsqlConnection

        Dim sb As StringBuilder
        sb = New StringBuilder()
        ' Each setting is written as Key=Value followed by a semicolon, the connection string
        ' format Npgsql parses.
        sb.Append("Server=")
        sb.Append(ServerIP)
        sb.Append(";")
        sb.Append("Port=")
        sb.Append(PortNo)
        sb.Append(";")
        sb.Append("User ID=")
        sb.Append(UserId)
        sb.Append(";")
        sb.Append("Password=")
        sb.Append(PassWord)
        sb.Append(";")
        sb.Append("Database=")
        sb.Append(DatabaseName)
        sb.Append(";")
        sb.Append("ENCODING=")
        sb.Append(EnCoding)
        sb.Append(";")
        sb.Append("Pooling=")
        sb.Append(Pooling)
        sb.Append(";")
        sb.Append("Connection Lifetime=")
        sb.Append(ConnectionLifetime)
        sb.Append(";")
        sb.Append("Maximum Pool Size=")
        sb.Append(MaxPoolSize)
        sb.Append(";")
        sb.Append("Minimum Pool Size=")
        sb.Append(MinPoolSize)
        sb.Append(";")

        '例外処理(TRY～CATCH～FINALLY～END TRY)
        Try
            ' On failure the exception is logged and passed on to the caller.
            con = New NpgsqlConnection(sb.ToString())

        Catch ex As Exception
            '例外が発生した時の処理
            OutputLog.OutputLogNoFile(ex.Message)
            ' Throw with no argument keeps the original stack trace. InsertData's inner Catch then
            ' logs the message a second time and reports it.
            Throw
        Finally
            '例外処理の最後に必ず実行される処理
        End Try

        '例外処理の後に実行される処理
        Return con

    End Function

End Class
