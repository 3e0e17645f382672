Option Strict Off
Option Explicit On

''' <summary>Start and close of the window: the settings file, the DB list file and the log.</summary>
Public Class StartCloseTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts with no
    ''' Setting, Log, LogErr or SQL folder from an earlier run.
    ''' </summary>
    Public Sub New()
        ResetAppFolders()
    End Sub

    <Fact>
    Public Sub Start_FillsTheFieldsAndTheDbListFromTheirFiles()
        ' The password is written as Base64 of its UTF-8 bytes, so the Shift-JIS file holds only
        ' ASCII; the non-ASCII letters check that loading decodes through UTF-8.
        WriteSjis(AppFile("Setting", "dormeTec_frmMain_Setting.ini"),
                  "HOST_NAME:127.0.0.1" & vbCrLf & "PORT:5433" & vbCrLf & "USER_NAME:alice" & vbCrLf &
                  "PASSWORD:" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("pässwörd")) & vbCrLf &
                  "DB_NAME:sales" & vbCrLf)
        WriteDbList("fdw_local", "postgres")

        Using objForm = OpenForm()
            Assert.EndsWith(" ver : 1.0.0.0", objForm.Text)
            Assert.Equal("127.0.0.1", objForm.txtNpgSQLHostName.Text)
            Assert.Equal("5433", objForm.txtNpgSQLPort.Text)
            Assert.Equal("alice", objForm.txtNpgSQLUserName.Text)
            Assert.Equal("pässwörd", objForm.txtNpgSQLPassword.Text)
            Assert.Equal("sales", objForm.txtNpgSQLDbName.Text)
            ' The header line of the DB list file is not shown, and each row comes back in the
            ' same fixed-width text that DbListEntry builds.
            Assert.Equal({DbListEntry("fdw_local"), DbListEntry("postgres")}, objForm.lstDbList.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub Close_SavesTheFieldsTheDbListAndTheLog_AndTheNextWindowShowsThem()
        WriteDbList("postgres")
        ' No Using block here, because clicking close closes this window itself.
        Dim objForm = OpenForm()
        objForm.txtNpgSQLHostName.Text = "::1"
        objForm.txtNpgSQLUserName.Text = "bob"
        objForm.txtNpgSQLPassword.Text = "secret"
        objForm.txtNpgSQLDbName.Text = "stock"
        objForm.lstLog.Items.Add("a log line")
        ' The files below are read only after this click, so they check what closing writes.
        objForm.cmdClose.PerformClick()

        Dim strSetting As String = ReadSjis(AppFile("Setting", "dormeTec_frmMain_Setting.ini"))
        Assert.Contains("PASSWORD:" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("secret")), strSetting)
        ' The plain password must not appear anywhere in the file, only its Base64 form.
        Assert.DoesNotContain("secret", strSetting)
        ' The DB list file is written again on close and still begins with the comment line that
        ' WriteDbList put first.
        Assert.StartsWith("#", ReadSjis(AppFile("Setting", "DbListPostgreSQL.ini")))
        Assert.Contains("a log line", ReadSjis(AppFile("Log", "dormeTec_" & Now.ToString("yyyyMMdd") & ".log")))

        Using objNext = OpenForm()
            Assert.Equal("::1", objNext.txtNpgSQLHostName.Text)
            ' The port is never typed here, so 5432 is whatever the first window held, carried
            ' through the save.
            Assert.Equal("5432", objNext.txtNpgSQLPort.Text)
            Assert.Equal("bob", objNext.txtNpgSQLUserName.Text)
            Assert.Equal("secret", objNext.txtNpgSQLPassword.Text)
            Assert.Equal("stock", objNext.txtNpgSQLDbName.Text)
            Assert.Equal({DbListEntry("postgres")}, objNext.lstDbList.Items.Cast(Of String))
        End Using
    End Sub
End Class
