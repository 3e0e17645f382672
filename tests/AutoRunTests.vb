Option Strict Off
Option Explicit On

''' <summary>The unattended run from /S:AUTO /H: /D:, and the SQL and Log folder buttons.</summary>
Public Class AutoRunTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the program folders are reset before every
    ''' test.
    ''' </summary>
    Public Sub New()
        ResetAppFolders()
    End Sub

    ''' <summary>Starts the built program under the display, as a user would from a shell.</summary>
    Private Shared Function StartProgram(ByVal strArgs As String) As Process
        ' Runs the built exe under mono as a child process without the shell. The path is wrapped
        ' in quotes so spaces in it survive.
        Return Process.Start(New ProcessStartInfo("mono", """" & AppFile("dormeTec.exe") & """ " & strArgs) With {.UseShellExecute = False})
    End Function

    Private Shared Function DayLog(ByVal strFolder As String) As String
        ' Today's day log in the given folder; the "dormeTec_" prefix is the stem of the exe name.
        Return ReadSjis(AppFile(strFolder, "dormeTec_" & Now.ToString("yyyyMMdd") & ".log"))
    End Function

    <Fact>
    Public Sub AutoRun_RebuildsUnattendedAndClosesByItself()
        Seed(IMPORT_TWO)
        WriteDbList("fdw_local")
        ' A snapshot taken before the run, used later to show that the unattended run leaves the
        ' DB list untouched.
        Dim strDbList As String = ReadSjis(AppFile("Setting", "DbListPostgreSQL.ini"))

        ' The database name is given in upper case while the list holds it in lower case, so the
        ' lookup must ignore case. WaitForExit returns False if the process is still running after
        ' three minutes, which fails the test.
        Using objProcess = StartProgram("/s:auto /h:127.0.0.1 /d:FDW_LOCAL")
            Assert.True(objProcess.WaitForExit(180000))
        End Using

        ' Single also requires that exactly one script file was written.
        Assert.Contains("LIMIT TO ( fdw_goods,fdw_orders )", ReadSjis(Directory.GetFiles(AppFile("SQL")).Single()))
        Assert.EndsWith("再構築が成功しました.(完全一致)", DayLog("Log").TrimEnd())
        Assert.Equal(2L, Query("fdw_local", "SELECT COUNT(*) FROM v_goods"))
        Assert.Equal(1L, Query("fdw_local", "SELECT COUNT(*) FROM v_goods_orders"))
        ' The unattended run must not save the main form's settings file.
        Assert.False(File.Exists(AppFile("Setting", "dormeTec_frmMain_Setting.ini")))
        Assert.Equal(strDbList, ReadSjis(AppFile("Setting", "DbListPostgreSQL.ini")))
    End Sub

    <Fact>
    Public Sub AutoRun_WithADatabaseTheListLacks_WritesTheErrorLogAndCloses()
        WriteDbList("fdw_local")

        ' "nodb" is absent from the DB list written above.
        Using objProcess = StartProgram("/S:AUTO /H:127.0.0.1 /D:nodb")
            Assert.True(objProcess.WaitForExit(60000))
        End Using

        Dim strErr As String = DayLog("LogErr")
        Assert.Contains("引き数(パラメータ)は無効でした.", strErr)
        Assert.Contains(" PARA     :  /S:AUTO /H:127.0.0.1 /D:nodb", strErr)
        ' The parameters are refused before any script is produced, so the SQL folder is never
        ' created.
        Assert.False(Directory.Exists(AppFile("SQL")))
    End Sub

    <Fact>
    Public Sub AutoRun_WithoutADatabase_StaysOpenForInteractiveUse()
        WriteDbList("fdw_local")

        Using objProcess = StartProgram("/S:AUTO /H:127.0.0.1")
            ' A process still running after 8 seconds counts as waiting for the user. Kill ends
            ' it, because disposing the Process object does not stop the process.
            Assert.False(objProcess.WaitForExit(8000))
            objProcess.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub FolderButtons_HandTheSqlAndLogFoldersToTheFileManager()
        ' A file manager of the test's own, first on PATH, that records the folder it is given.
        Dim strBin As String = Path.Combine(Path.GetTempPath(), "dormeTec_explorer")
        Dim strOut As String = Path.Combine(strBin, "opened.txt")
        Directory.CreateDirectory(strBin)
        File.Delete(strOut)
        ' A shell script named explorer.exe appends its first argument, the folder path, to
        ' opened.txt, one line per call.
        File.WriteAllText(Path.Combine(strBin, "explorer.exe"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & strOut & """" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(strBin, "explorer.exe")).WaitForExit()
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        ' The folder is put first on PATH so this script is found before any other explorer.exe.
        ' The Finally block restores PATH even if the form throws.
        Environment.SetEnvironmentVariable("PATH", strBin & ":" & strPath)

        Try
            Using objForm = OpenForm()
                objForm.cmdSQL.PerformClick()
                objForm.cmdLog.PerformClick()
            End Using
            ' The process is started asynchronously, so the test polls up to 50 times 100 ms, 5
            ' seconds in all, for both lines.
            For intLoop As Integer = 1 To 50
                If File.Exists(strOut) AndAlso File.ReadAllLines(strOut).Length = 2 Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Finally
            Environment.SetEnvironmentVariable("PATH", strPath)
        End Try

        ' Ordinal sorting makes the click order irrelevant: "Log" sorts before "SQL".
        Assert.Equal({AppFile("Log"), AppFile("SQL")}, File.ReadAllLines(strOut).OrderBy(Function(x) x, StringComparer.Ordinal))
        Assert.True(Directory.Exists(AppFile("SQL")))
    End Sub
End Class
