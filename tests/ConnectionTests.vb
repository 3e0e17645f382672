Option Strict Off
Option Explicit On

''' <summary>The connection panel: connect, disconnect, the DB list and Clear.</summary>
Public Class ConnectionTests
    ''' <summary>
    ''' Fresh folders for each test, so a DB list left by another test is never seen.
    ''' </summary>
    Public Sub New()
        ResetAppFolders()
    End Sub

    <Fact>
    Public Sub Connect_OpensTheConnectionAndAddsTheEntryOnce()
        Using objForm = OpenForm()
            Connect(objForm, "postgres")

            Assert.Equal(ConnectionState.Open, objForm.mNpgConn.State)
            Assert.Contains("PostgreSQL.に接続しました.", LogText(objForm))
            Assert.Contains("127.0.0.1 : postgres", LogText(objForm))
            ' After connecting, the connection panel is locked, the rebuild panel is unlocked and
            ' the disconnect button is shown.
            Assert.False(objForm.panPostgreSQL.Enabled)
            Assert.True(objForm.panRebuild.Enabled)
            Assert.True(objForm.cmdDisConnect.Visible)

            ' Reconnecting with the same settings must not add a second list entry, so the list
            ' must equal a single DbListEntry.
            objForm.cmdDisConnect.PerformClick()
            Connect(objForm, "postgres")
            Assert.Equal({DbListEntry("postgres")}, objForm.lstDbList.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub Disconnect_ClosesAndReturnsToTheConnectionPanel()
        Using objForm = OpenForm()
            Connect(objForm, "postgres")
            ' An item added by hand, to prove that disconnecting clears the object list.
            objForm.lstObject.Items.Add("f:ForTABLE")
            objForm.cmdDisConnect.PerformClick()

            Assert.Equal(ConnectionState.Closed, objForm.mNpgConn.State)
            Assert.True(objForm.panPostgreSQL.Enabled)
            Assert.False(objForm.panRebuild.Enabled)
            Assert.False(objForm.cmdDisConnect.Visible)
            Assert.Empty(objForm.lstObject.Items)
            Assert.Contains("接続を解除しました.", LogText(objForm))
        End Using
    End Sub

    ''' <summary>
    ''' The four failure rows are an empty DB name, a host name that is not an IP address, a wrong
    ''' password, and an empty port. The last row overrides the optional port default "5432" with
    ''' "".
    ''' </summary>
    <Theory>
    <InlineData("127.0.0.1", "", PASSWORD, "DB Name.が未設定です.")>
    <InlineData("localhost", "postgres", PASSWORD, "Host Name.がIPAddressとして正しくありません.")>
    <InlineData("127.0.0.1", "postgres", "wrong", "NPGConnection.でエラーがありました.")>
    <InlineData("127.0.0.1", "postgres", PASSWORD, "NPGConnection.でエラーがありました.", "")>
    Public Sub Connect_RefusesBadInputOrAFailedLoginWithAMessageAndAnErrorLine(strHost As String, strDb As String, strPassword As String, strMsg As String, Optional strPort As String = "5432")
        ' DialogAnswer answers any message box with OK; a Count of 1 means exactly one message box
        ' was shown.
        Using objForm = OpenForm(), objAnswer As New DialogAnswer(DialogResult.OK)
            Connect(objForm, strDb, strHost, strPassword, strPort:=strPort)

            Assert.Equal(1, objAnswer.Count)
            Assert.Contains("[ERROR] : " & strMsg, LogText(objForm))
            Assert.True(objForm.panPostgreSQL.Enabled)
            Assert.False(objForm.panRebuild.Enabled)
            ' A failed attempt never adds an entry to the DB list.
            Assert.Empty(objForm.lstDbList.Items)
        End Using
    End Sub

    <Fact>
    Public Sub DbList_OpensFillsTheFieldsAndDeletesTheChosenEntry()
        ' The entries are written in this order, so index 1 is "postgres".
        WriteDbList("fdw_local", "postgres")
        Using objForm = OpenForm()
            objForm.cmdPostgreSQLOpenDBlist.PerformClick()
            Assert.True(objForm.lstDbList.Visible)

            ' Selecting an entry fills all five fields, including the password.
            objForm.lstDbList.SelectedIndex = 1
            Assert.Equal(HOST, objForm.txtNpgSQLHostName.Text)
            Assert.Equal("5432", objForm.txtNpgSQLPort.Text)
            Assert.Equal(USER, objForm.txtNpgSQLUserName.Text)
            Assert.Equal(PASSWORD, objForm.txtNpgSQLPassword.Text)
            Assert.Equal("postgres", objForm.txtNpgSQLDbName.Text)

            ' The delete menu removes the selected entry from the ini file and clears the DB name
            ' field; the other entry stays.
            objForm.objMnudel1.PerformClick()
            Assert.Equal("", objForm.txtNpgSQLDbName.Text)
            Dim strFile As String = ReadSjis(AppFile("Setting", "DbListPostgreSQL.ini"))
            Assert.Contains(DbListEntry("fdw_local"), strFile)
            Assert.DoesNotContain(DbListEntry("postgres"), strFile)

            ' A second click on the same button hides the list again, so the button toggles it.
            objForm.cmdPostgreSQLOpenDBlist.PerformClick()
            Assert.False(objForm.lstDbList.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Clear_EmptiesTheFieldsAndResetsThePort()
        Using objForm = OpenForm()
            objForm.txtNpgSQLHostName.Text = HOST
            objForm.txtNpgSQLPort.Text = "6000"
            objForm.txtNpgSQLUserName.Text = USER
            objForm.txtNpgSQLPassword.Text = PASSWORD
            objForm.txtNpgSQLDbName.Text = "postgres"
            ' Clear resets the port to 5432 rather than leaving it blank.
            objForm.cmdPostgreSQLClear.PerformClick()

            Assert.Equal({"", "5432", "", "", ""}, {objForm.txtNpgSQLHostName.Text, objForm.txtNpgSQLPort.Text,
                         objForm.txtNpgSQLUserName.Text, objForm.txtNpgSQLPassword.Text, objForm.txtNpgSQLDbName.Text})
        End Using
    End Sub
End Class
