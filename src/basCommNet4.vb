' Provides a responsive wait that keeps the message loop running, and URL decoding that falls back
' to its input on error.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic

Module basCommNet4

    Public Sub pSleepDoEvents(ByVal mSec As Long)
        Dim i As Long

        ' Sleeps in 10 ms steps, so 25 gives three steps (about 30 ms) and zero or less gives no
        ' wait.
        For i = 0 To (mSec - 1) Step 10
            System.Threading.Thread.Sleep(10) 'CPUを使わないスリープ
            System.Windows.Forms.Application.DoEvents()
        Next

    End Sub

    Public Function pURLDecode(ByVal strIn As String) As String
        Dim wResult As String

        ' If UrlDecode throws, the original string is returned unchanged.
        wResult = strIn
        Try
            wResult = System.Net.WebUtility.UrlDecode(strIn)
        Catch ex As Exception

        End Try

        pURLDecode = wResult

    End Function

End Module
