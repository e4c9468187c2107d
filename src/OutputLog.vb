' Appends the current time followed by the message as one UTF-8 line to a fixed log file in the
' working directory, then returns True.
Imports System
Imports System.Text
Imports System.IO

Public Class OutputLog

    Public Shared Function OutputLogNoFile(ByVal msg As String) As Boolean

        Dim strPath As String = "elrovex2015_SystemError.log"
        Dim sr As New StreamWriter(strPath, True, System.Text.Encoding.GetEncoding("UTF-8"))

        sr.Write(Now.ToString() & msg & vbCrLf)

        sr.Close()
        Return True
    End Function
End Class
