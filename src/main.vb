' Shows a confirmation dialog describing the yearly patch. Only when the user picks OK does it
' open the alert form modally, whose Load starts the install.
Imports System
Imports System.Windows.Forms

Module main
    Function RegistMain() As Integer

        Dim alt As New alert()
        '実行するかどうかの確認メッセージ
        Dim msg As String
        Dim res As DialogResult
        Dim dtNow As DateTime
        Dim targetyear As Integer
        Dim curryear As Integer
        dtNow = DateTime.Now
        curryear = dtNow.Year
        ' The dialog names the previous year, while alert reads the clock itself and works with
        ' the current year.
        targetyear = curryear - 1
        msg = "このパッチをインストールすると、" + CStr(targetyear) + "年1月～12月分の学会提出ファイル(" + CStr(curryear) + _
                                                 "年2月ごろ提出予定)が作成できるようになります。" + vbCr + vbLf + vbCr + vbLf

        msg = msg & "「OK」を押すとパッチのインストールを開始します。インストールは数十秒で完了します。" & vbCr & vbLf

        msg = msg & "インストールを中止するには「キャンセル」を押してください。" & vbCr & vbLf & vbCr & vbLf

        msg = msg & "なお、このパッチはJSA PIMSがインストールされているコンピュータ上で実行してください。" & vbCr & vbLf

        msg = msg & "(複数コンピュータのネットワークでご使用の場合は、サーバコンピュータ上で実行してください。)" & vbCr & vbLf & vbCr & vbLf

        res = MessageBox.Show(msg, _
                       "ELROVEX PIMS " + CStr(targetyear) + "年対応パッチ　インストール確認", _
                       MessageBoxButtons.OKCancel, _
                       MessageBoxIcon.Information, _
                       MessageBoxDefaultButton.Button1)

        If res = DialogResult.OK Then
            ' Shown only until alert_Load replaces this text with its own start message.
            alt.labemsg.Text = "コンピュータの状態を確認しています。・・・"
            alt.ShowDialog()
        End If

        ' Returns 0 whether the user cancels or the install runs.
        Return 0
    End Function
End Module
