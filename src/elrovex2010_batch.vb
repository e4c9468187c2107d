''' <summary>
''' Runs RegistMain only when a named mutex, keyed on the product name, can be taken at once;
''' otherwise logs a message and does nothing else. Either way the mutex is closed and the process
''' exits with status 0.
''' </summary>
Public Class elrovex2010_batch
    'エントリポイント(入口関数)
    Protected Shared Sub Main()
        Dim mu As New System.Threading.Mutex(False, System.Windows.Forms.Application.ProductName)
        Dim ExitStatus As Integer = 0

        Try
            If mu.WaitOne(0, False) Then
                '多重起動でないときは、処理される
                Global.branevex.main.RegistMain()
            Else
                '多重起動のときの処理
                Dim msg As String = "既にインストーラが実行されています。２重には実行できません。"
                OutputLog.OutputLogNoFile(msg)
            End If
        Finally
            'ミューテックスを解放
            System.GC.KeepAlive(mu)
            mu.Close()
            System.Environment.Exit(ExitStatus)
        End Try
    End Sub

End Class
