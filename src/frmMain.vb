' Connects to a PostgreSQL database through Npgsql, finds the views, materialized views and
' foreign tables that rest on foreign servers, and produces a SQL script that drops and recreates
' those servers, their user mappings, the imported foreign tables and the dependent views,
' optionally running it. A manual run goes from the connect button (NPGChkInput, then
' NPGConnection) to the rebuild button (NPGGetFDWobject, then NPGRebildFDWobject); an automatic
' run parses the command line in the Shown handler, drives the same chain through AutoRunApp and
' then closes the form. The open connection mNpgConn is shared by collection and rebuild,
' mbolEvents keeps those handlers from overlapping, and mbolAutoRun suppresses message boxes and
' settings saves. Connection values persist in two Shift-JIS ini files: a tab-separated list of
' servers that connected and a key:value file of the last values used.
Imports System.Text.RegularExpressions

Imports Npgsql

Public Class frmMain
    ''' <summary>
    ''' Set on the first Shown event so command-line parsing and auto-run happen once;
    ''' lstDbList_SelectedIndexChanged ignores selections until it is True, so filling the list
    ''' during Load cannot overwrite the restored text boxes.
    ''' </summary>
    Private mbolShown As Boolean = False
    ''' <summary>
    ''' Busy flag raised by the connect and rebuild handlers and held by AutoRunApp for its whole
    ''' run; while it is True those click handlers return at once, so a second click cannot start
    ''' another pass over the shared connection. Each of them sets it back to False before
    ''' returning.
    ''' </summary>
    Private mbolEvents As Boolean = False
    ''' <summary>
    ''' Cleared at the start of NPGConnection and set to True only after the connection opens.
    ''' </summary>
    Private mbolConnectDB As Boolean = False
    Private mbolReadData As Boolean = False
    Private mbolSetData As Boolean = False
    ''' <summary>
    ''' True only when the command line carries /S:AUTO together with a host and a database; while
    ''' set, errors are logged instead of shown in message boxes, FormClosing skips saving settings,
    ''' and the Shown handler closes the form after the run.
    ''' </summary>
    Private mbolAutoRun As Boolean = False
    ''' <summary>
    ''' Read once in Load. When True, an auto-run keeps the window normal instead of minimized, each
    ''' catalog query of NPGGetFDWobject is also written to a file, and a script-only rebuild logs a
    ''' closing note.
    ''' </summary>
    Private mbolDebugMode As Boolean = False
    ''' <summary>
    ''' Cleared at the start of each NPGGetFDWobject and set when a foreign server's remote
    ''' base-table count differs from the number of foreign tables imported from it; the rebuild
    ''' confirmation then adds a warning line about partially referenced servers.
    ''' </summary>
    Private mbolSomeTable As Boolean = False

    ''' <summary>
    ''' Switch keywords, compared with the uppercased argument up to and including its first colon,
    ''' so "/s:auto" matches the start switch with value "AUTO".
    ''' </summary>
    Private mKEY_PARA_START As String = "/S:"
    Private mKEY_PARA_HOST As String = "/H:"
    Private mKEY_PARA_DB As String = "/D:"

    ''' <summary>
    ''' Positions of the fields in a tab-separated lstDbList entry. NPGConnection writes entries in
    ''' the order host, user, database, password, port and assigns these same numbers again, so the
    ''' readers of the list and the entries it saves agree.
    ''' </summary>
    Private mINT_NUM_HOSTNAME As Integer = 0
    Private mINT_NUM_PORT As Integer = 4
    Private mINT_NUM_USERNAME As Integer = 1
    Private mINT_NUM_PASSWORD As Integer = 3
    Private mINT_NUM_DBNAME As Integer = 2
    ''' <summary>
    ''' Padding used when building list entries: the database field gets 10 leading spaces and the
    ''' password and port fields 100 each, which pushes them far right in the list box; every reader
    ''' trims the fields, so the padding never reaches the text boxes.
    ''' </summary>
    Private mSPACE02 As String = Space(2)
    Private mSPACE10 As String = Space(10)
    Private mSPACE100 As String = Space(100)

    ''' <summary>
    ''' Labels stored in strRelkind for each collected object; the first letter follows the
    ''' PostgreSQL relkind letter. They select the SQL emitted in each rebuild step, start each
    ''' strMatchData key, and head the lines shown in lstObject.
    ''' </summary>
    Private Const mstrVIEW As String = "v:VIEW"
    Private Const mstrMVIEW As String = "m:MateVIEW"
    Private Const mstrTABLE As String = "r:TABLE"
    Private Const mstrFTABLE As String = "f:ForTABLE"

    ''' <summary>
    ''' One row of the per-server, per-schema count query. Host, database name and port come from
    ''' the server options, user and password from the user mapping options; intCountFDW is the
    ''' number of local foreign tables in that schema and intCountTableAll the base-table count read
    ''' from the remote database. Equal counts mean the whole remote schema was imported, which the
    ''' rebuild turns into an unrestricted IMPORT FOREIGN SCHEMA.
    ''' </summary>
    Private Structure minfFDWServer
        Dim strServer As String
        Dim strSchemaName As String
        Dim strSchemaOwner As String
        Dim strServerOption As String
        Dim strUserInfo As String
        Dim strHostName As String
        Dim strDbName As String
        Dim lngPort As Long
        Dim strDbOwner As String
        Dim strUserName As String
        Dim strPassword As String
        Dim intCountFDW As Integer
        Dim intCountTableAll As Integer
    End Structure
    ''' <summary>
    ''' Shared connection. NPGConnection replaces it with a newly opened instance, NPGGetFDWobject
    ''' and NPGRebildFDWobject attach their commands to it, and disconnecting or the end of
    ''' AutoRunApp disposes it; only one reader may be open on it at a time.
    ''' </summary>
    Public mNpgConn As New NpgsqlConnection
    ''' <summary>
    ''' In a manual run, saves the form layout, the server list and the last connection values
    ''' before closing; an automatic run leaves those files untouched. The log list is then written
    ''' to a file whenever it holds any line.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If mbolAutoRun = False Then
            pGetSaveFormSetting(eGetSave.eSave, Me, False, False, True, False, False, False, False, False)
            Call GetSaveFormDBListPostgreSQL(eGetSave.eSave)
            Call GetSaveFormPrevDBSetting(eGetSave.eSave)
        End If

        If lstLog.Items.Count = 0 Then Return
        Call pLogListBoxPutToFile(Me.lstLog, "", False)
    End Sub

    ''' <summary>
    ''' Restores the layout and the last connection values before the server list, then places the
    ''' hidden server list just under the connection panel, switches the log to owner drawing and
    ''' keeps the rebuild panel disabled until a connection succeeds.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text &= " ver : " & pGetAppVersion(True)

        Call pGetSaveFormSetting(eGetSave.eGet, Me, True, False, True, False, False, False, False, False)
        Call GetSaveFormPrevDBSetting(eGetSave.eGet)
        Call GetSaveFormDBListPostgreSQL(eGetSave.eGet)

        lblMessage.Visible = False
        lblMessageStatus.Visible = False

        Me.lstDbList.Visible = False
        Me.lstDbList.Top = Me.panPostgreSQL.Top + Me.panPostgreSQL.Height + 5
        Me.lstDbList.Left = Me.panPostgreSQL.Left

        ' Owner drawing lets lstLog_DrawItem colour the [INFO] and [ERROR] lines.
        Me.lstLog.DrawMode = DrawMode.OwnerDrawFixed
        Me.cmdDisConnect.Visible = False
        Me.objProgressBar.Visible = False
        Me.panRebuild.Enabled = False

        mbolDebugMode = pGetDebugMode()
    End Sub

    ''' <summary>
    ''' Runs its body once, on the first show. Element 0 of the command line is the executable path,
    ''' so only later elements are parsed; each is uppercased and split at its first colon into a
    ''' keyword that keeps the colon and a value. Arguments without a colon are ignored and unknown
    ''' keywords fall through the Select Case.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If Me.mbolShown = False Then
            mbolShown = True
            Call pEnabledCommandBoutton(Me, False, False, True)
            Call pShowMessageLabel(Me, lblMessage, True, "準備中です...", 3)

            Dim strArgs() As String = Nothing
            Dim strArg As String = ""
            Dim intLoop As Integer = 0
            Dim intPos As Integer = 0
            Dim strKeyword As String = ""
            Dim strValue As String = ""
            Dim strHostName As String = ""
            Dim strDbName As String = ""
            Dim strParaAll As String = ""

            Try
                strArgs = System.Environment.GetCommandLineArgs

                If strArgs.Length = 1 Then Exit Try

                ' strParaAll rebuilds the raw argument line for the failure log of
                ' ChkDbListAutoRun; for the arguments "/S:AUTO" and "/H:srv" it becomes " /S:AUTO
                ' /H:srv".
                For intLoop = 1 To strArgs.Length - 1
                    If intLoop = 1 Then
                        strParaAll = " " & strArgs(intLoop)
                    Else
                        strParaAll = strParaAll & " " & strArgs(intLoop)
                    End If

                    strArg = strArgs(intLoop).ToUpper

                    ' Worked case: "/h:srv01" becomes "/H:SRV01", InStr gives 3, the keyword is
                    ' "/H:" and the value "SRV01"; "/D:a:b" keeps "A:B" as the value because only
                    ' the first colon splits.
                    intPos = InStr(strArg, ":")

                    If intPos = 0 Then Continue For

                    strKeyword = Mid(strArg, 1, intPos)
                    strValue = Mid(strArg, intPos + 1)

                    Select Case strKeyword
                        Case mKEY_PARA_START
                            ' Only the value AUTO turns auto-run on; any other /S: value leaves
                            ' the setting as it was.
                            If strValue = "AUTO" Then
                                mbolAutoRun = True
                            End If
                        Case mKEY_PARA_HOST
                            strHostName = strValue.Replace(vbCrLf, "")
                        Case mKEY_PARA_DB
                            strDbName = strValue.Replace(vbCrLf, "")
                    End Select
                Next

                If mbolAutoRun = False Then Exit Try

                ' Auto-run needs both a host and a database; without either it is switched off and
                ' the form stays open for normal use.
                If strHostName.Length = 0 Or strDbName.Length = 0 Then
                    mbolAutoRun = False
                    Exit Try
                End If

                ' Looks the host and database up in the saved server list and fills the text boxes
                ' from the match. On failure mbolAutoRun stays True, so the form still closes
                ' after this handler without connecting.
                pRetVal = ChkDbListAutoRun(strHostName, strDbName, strParaAll)

                If pRetVal = eRetCode.failed Then
                    Exit Try
                End If

                ' Debug mode keeps the window visible during the automatic run.
                If mbolDebugMode = False Then
                    Me.WindowState = FormWindowState.Minimized
                End If

                ' Runs connect, collection and rebuild synchronously inside this handler; any
                ' exception from parsing or the run is absorbed by the empty Catch, so the buttons
                ' below are still re-enabled.
                Call AutoRunApp()
            Catch ex As Exception

            End Try
        End If

        Call pEnabledCommandBoutton(Me, True, False, True)
        Call pShowMessageLabel(Me, lblMessage, False, "準備中です...", 3)

        ' After an automatic run the form closes itself; FormClosing then writes only the log.
        If mbolAutoRun = False Then Return

        Me.Close()
    End Sub

    Private Sub cmdClose_Click(sender As System.Object, e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validates the inputs, opens the connection, and on success locks the connection panel,
    ''' clears the object list of any earlier connection and enables the rebuild panel. Buttons are
    ''' disabled during the work and re-enabled whatever the outcome.
    ''' </summary>
    Private Sub cmdPostgreSQLConnect_Click(sender As System.Object, e As System.EventArgs) Handles cmdPostgreSQLConnect.Click
        If mbolEvents = True Then Return
        mbolEvents = True

        pRetVal = NPGChkInput()

        If pRetVal <> eRetCode.failed Then
            Call pEnabledCommandBoutton(Me, False, False, True)
            Call pShowMessageLabel(Me, lblMessage, True, "チェック中です...", 3)

            pRetVal = NPGConnection()

            If pRetVal <> eRetCode.failed Then
                Me.lstObject.Items.Clear()

                Me.panPostgreSQL.Enabled = False
                Me.panRebuild.Enabled = True
                Me.cmdDisConnect.Visible = True
            End If
        End If

        Call pEnabledCommandBoutton(Me, True, False, True)
        Call pShowMessageLabel(Me, lblMessage, False, "接続中です...", 3)

        mbolEvents = False
    End Sub

    ''' <summary>
    ''' Returns the form to its unconnected state: focus moves to the user name box, the shared
    ''' connection is disposed with any error ignored, the connection panel is re-enabled, the
    ''' rebuild panel disabled and the object list cleared.
    ''' </summary>
    Private Sub cmdDisConnect_Click(sender As System.Object, e As System.EventArgs) Handles cmdDisConnect.Click
        Try
            Me.txtNpgSQLUserName.Focus()
            Try
                mNpgConn.Dispose()
                mNpgConn.Close()
            Catch ex As Exception

            End Try

            Me.panPostgreSQL.Enabled = True
            Me.panRebuild.Enabled = False
            Me.cmdDisConnect.Visible = False

            Me.lstObject.Items.Clear()

            AddLog("接続を解除しました.", True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects the FDW objects into fresh lists, asks for confirmation and passes the same lists
    ''' to NPGRebildFDWobject. The prompt text follows chkExecuteSQL: unchecked means a test run
    ''' that only writes SQL, checked means the script is executed; both add a warning when
    ''' mbolSomeTable was set during collection. Any answer other than No starts the rebuild, and a
    ''' failed collection shows no prompt.
    ''' </summary>
    Private Sub cmdRebuild_Click(sender As System.Object, e As System.EventArgs) Handles cmdRebuild.Click
        If mbolEvents = True Then Return
        mbolEvents = True

        Dim infObj As New List(Of pinfNpgFields)
        Dim FDWSv As New List(Of minfFDWServer)

        Call pEnabledCommandBoutton(Me, False, False, True)
        Call pShowMessageLabel(Me, lblMessage, True, "FDW.データ取得中です...", 3)

        ' Both lists are filled in place; FDWSv later decides which IMPORT statements get a LIMIT
        ' TO list.
        pRetVal = NPGGetFDWobject(infObj, FDWSv)

        If pRetVal <> eRetCode.failed Then
            Dim intRet As DialogResult = DialogResult.No
            Dim strMessage As String = ""

            If chkExecuteSQL.Checked = False Then
                strMessage = "再構築のテスト処理 ( SQL作成 ) "
                strMessage = strMessage & vbCrLf & "を行いますか"
                If mbolSomeTable Then
                    strMessage = strMessage & vbCrLf & "!! 部分参照のFDWがあります. !!"
                End If

            Else
                strMessage = "再構築の本番適用 ( SQL実行 ) "
                strMessage = strMessage & vbCrLf & "を行いますか"
                If mbolSomeTable Then
                    strMessage = strMessage & vbCrLf & "!! 部分参照のFDWがあります. !!"
                End If

            End If

            intRet = MessageBox.Show(Me, strMessage, "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If intRet <> DialogResult.No Then
                Call pShowMessageLabel(Me, lblMessage, True, "FDW.再構築中です...", 3)
                pRetVal = NPGRebildFDWobject(infObj, FDWSv)
            End If
        End If

        Call pEnabledCommandBoutton(Me, True, False, True)
        Call pShowMessageLabel(Me, lblMessage, False, "接続中です...", 3)

        mbolEvents = False
    End Sub

    ''' <summary>
    ''' Resets the connection boxes to their defaults, port 5432.
    ''' </summary>
    Private Sub cmdPostgreSQLClear_Click(sender As System.Object, e As System.EventArgs) Handles cmdPostgreSQLClear.Click
        Call ClearTextBoxNPGConnect()
        Me.txtNpgSQLHostName.Focus()
    End Sub

    ''' <summary>
    ''' Toggles the saved-server list and focuses it when it opens.
    ''' </summary>
    Private Sub cmdPostgreSQLOpenDBlist_Click(sender As System.Object, e As System.EventArgs) Handles cmdPostgreSQLOpenDBlist.Click
        Me.lstDbList.Visible = Not Me.lstDbList.Visible
        If Me.lstDbList.Visible = False Then Return
        Me.lstDbList.Focus()
    End Sub

    Private Sub cmdLog_Click(sender As System.Object, e As System.EventArgs) Handles cmdLog.Click
        Dim strPathLog As String = pGetPathAppLog()
        Call pOpenExplorer(strPathLog)
    End Sub

    Private Sub cmdSQL_Click(sender As System.Object, e As System.EventArgs) Handles cmdSQL.Click
        Dim strPathSQL As String = pAdd_PathFileNet(pGetAppPath, "SQL")
        Call pOpenExplorer(strPathSQL)
    End Sub

    ''' <summary>
    ''' The green background marks that the rebuild will execute the script, not only write it.
    ''' </summary>
    Private Sub chkExecuteSQL_CheckedChanged(sender As Object, e As EventArgs) Handles chkExecuteSQL.CheckedChanged
        If Me.chkExecuteSQL.Checked = False Then
            Me.chkExecuteSQL.BackColor = panRebuild.BackColor
        Else
            Me.chkExecuteSQL.BackColor = Color.LightGreen
        End If
    End Sub

    ''' <summary>
    ''' Copies a saved server entry into the connection boxes. The entry must split on tabs into
    ''' exactly five fields, laid out as NPGConnection writes them; any other entry is ignored, and
    ''' each field is trimmed to drop its padding.
    ''' </summary>
    Private Sub lstDbList_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lstDbList.SelectedIndexChanged
        If Me.mbolShown = False Then Return
        If Me.lstDbList.Items.Count = 0 Then Return
        If Me.lstDbList.SelectedIndex = -1 Then Return

        Dim strData() As String = lstDbList.Text.Split(vbTab)

        If strData.Length <> 5 Then Return

        txtNpgSQLHostName.Text = strData(mINT_NUM_HOSTNAME).Trim()
        txtNpgSQLPort.Text = strData(mINT_NUM_PORT).Trim()
        txtNpgSQLUserName.Text = strData(mINT_NUM_USERNAME).Trim()
        txtNpgSQLPassword.Text = strData(mINT_NUM_PASSWORD).Trim()
        txtNpgSQLDbName.Text = strData(mINT_NUM_DBNAME).Trim()
    End Sub

    ''' <summary>
    ''' Lines containing "[INFO]  : " (two spaces before the colon) are drawn yellow on blue and
    ''' lines containing "[ERROR] : " red on light grey; INFO is tested first, so a line with both
    ''' markers gets the INFO colours. Selected lines and lines with neither marker keep the
    ''' standard background and the list's fore colour.
    ''' </summary>
    Private Sub lstLog_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles lstLog.DrawItem
        If e.Index = -1 Then Exit Sub

        Try

            ' A new brush for the list's fore colour is made on each draw and disposed at the end;
            ' myBrush may instead point to a shared system brush, which is never disposed, so only
            ' objForeBrush is released.
            Dim objForeBrush As System.Drawing.Brush = New System.Drawing.SolidBrush(lstLog.ForeColor)
            Dim myBrush As System.Drawing.Brush = objForeBrush
            Dim strMMSG As String

            e.DrawBackground()

            strMMSG = CStr(lstLog.Items(e.Index))

            If strMMSG.IndexOf("[ERROR] : ") = -1 And strMMSG.IndexOf("[INFO]  : ") = -1 Then GoTo NoMin
            ' A selected line keeps the highlight painted by DrawBackground.
            If (e.State And DrawItemState.Selected) <> 0 Then GoTo NoMin

            If strMMSG.IndexOf("[INFO]  : ") > -1 Then
                myBrush = Brushes.Yellow
                e.Graphics.FillRectangle(Brushes.Blue, New RectangleF(e.Bounds.X, _
                                                                     e.Bounds.Y, _
                                                                     e.Bounds.Width, _
                                                                     e.Bounds.Height))
            Else
                myBrush = Brushes.Red
                e.Graphics.FillRectangle(Brushes.LightGray, New RectangleF(e.Bounds.X, _
                                                                     e.Bounds.Y, _
                                                                     e.Bounds.Width, _
                                                                     e.Bounds.Height))
            End If

NoMin:
            ' NoMin is reached by both the plain path and the coloured path, so every line is
            ' drawn with whichever brush was chosen above.
            e.Graphics.DrawString(CStr(lstLog.Items(e.Index)), e.Font, myBrush, _
                                  New RectangleF(e.Bounds.X, _
                                                 e.Bounds.Y, _
                                                 e.Bounds.Width, _
                                                 e.Bounds.Height))
            e.DrawFocusRectangle()
            objForeBrush.Dispose()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Context-menu delete: removes the selected saved entry, clears the connection boxes and
    ''' rewrites the server list file at once.
    ''' </summary>
    Private Sub objMnudel1_Click(sender As System.Object, e As System.EventArgs) Handles objMnudel1.Click
        If Me.lstDbList.Items.Count = 0 Then Return
        If Me.lstDbList.SelectedIndex = -1 Then Return

        Dim intNum As Integer = Me.lstDbList.SelectedIndex

        Try
            Me.lstDbList.Items.RemoveAt(intNum)
            Call Me.ClearTextBoxNPGConnect()
            Call GetSaveFormDBListPostgreSQL(eGetSave.eSave)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to lstLog and selects it so the newest line is in view. With bolDateSet the
    ''' line reads timestamp, " : ", the optional "[ERROR] : " head and the message; without it the
    ''' line starts with five spaces and every line break inside the message is followed by six
    ''' more. Example: AddLog("a" &amp; vbCrLf &amp; "b", False) adds five spaces, "a", a line
    ''' break, six spaces and "b" as a single list item. The error head matches the marker
    ''' lstLog_DrawItem colours red.
    ''' </summary>
    Private Sub AddLog(ByVal strMsg As String, _
                       ByVal bolDateSet As Boolean, _
                       Optional ByVal bolErr As Boolean = False _
                       )
        Dim strMMsgHead As String = ""
        Dim strMMsgDate As String = Now.ToString("yyyy/MM/dd HH:mm:ss")

        If bolErr Then strMMsgHead = "[ERROR] : "

        If bolDateSet Then
            lstLog.Items.Add(strMMsgDate & " : " & strMMsgHead & strMsg)
        Else
            lstLog.Items.Add(Space(5) & strMMsgHead & strMsg.Replace(vbCrLf, vbCrLf & Space(6)))
        End If

        Me.lstLog.SelectedIndex = lstLog.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Automatic counterpart of the connect and rebuild buttons: validates, connects, collects and
    ''' rebuilds without any prompt, then disposes the connection. mbolEvents stays True throughout
    ''' and each early return clears it.
    ''' </summary>
    Private Sub AutoRunApp()
        mbolEvents = True

        Dim infObj As New List(Of pinfNpgFields)
        Dim FDWSv As New List(Of minfFDWServer)

        Call pEnabledCommandBoutton(Me, False, False, True)
        Call pShowMessageLabel(Me, lblMessage, True, "PostgreSQL.準備中です...", 3)

        pRetVal = NPGChkInput()

        If pRetVal = eRetCode.failed Then
            mbolEvents = False
            Return
        End If

        Call pShowMessageLabel(Me, lblMessage, True, "PostgreSQL.接続中です...", 3)
        pRetVal = NPGConnection()

        If pRetVal = eRetCode.failed Then
            mbolEvents = False
            Return
        End If

        Me.panPostgreSQL.Enabled = False
        Me.panRebuild.Enabled = True
        Me.cmdDisConnect.Visible = True

        Call pShowMessageLabel(Me, lblMessage, True, "FDW.データ取得中です...", 3)

        pRetVal = NPGGetFDWobject(infObj, FDWSv)

        If pRetVal <> eRetCode.failed Then
            Call pShowMessageLabel(Me, lblMessage, True, "FDW.再構築中です...", 3)

            ' Checking the box here makes NPGRebildFDWobject execute the script, since it reads
            ' the box when it starts; it also fires the colour change handler.
            chkExecuteSQL.Checked = True
            pRetVal = NPGRebildFDWobject(infObj, FDWSv)
        End If

        Try
            mNpgConn.Dispose()
            mNpgConn.Close()
        Catch ex As Exception

        End Try

        mbolEvents = False
    End Sub


    ''' <summary>
    ''' Finds the first saved entry whose host and database match the arguments, ignoring case and
    ''' padding, and copies its fields into the connection boxes; the boxes are emptied first so a
    ''' miss leaves them blank. Both outcomes are logged, a miss also goes to the error log file,
    ''' and a blank log line follows either way.
    ''' </summary>
    Private Function ChkDbListAutoRun(ByVal strHost As String, _
                                      ByVal strDbName As String, _
                                      ByVal strPara As String _
                                      ) As eRetCode
        Dim intLoop As Integer = 0
        Dim strData() As String = Nothing
        Dim strMsg As String = ""
        Dim objErrList As New List(Of String)

        ChkDbListAutoRun = eRetCode.failed

        strMsg = " 自動実行処理のチェックを開始します."
        strMsg = strMsg & vbCrLf & " DATE / TIME : " & Now.ToString(pFORMAT_DATE_YMDTIME)
        strMsg = strMsg & vbCrLf

        Call AddLog(strMsg, True)

        ' Uppercasing both sides makes the match case-insensitive even for callers that pass mixed
        ' case.
        strHost = strHost.ToUpper
        strDbName = strDbName.ToUpper

        Me.txtNpgSQLHostName.Text = ""
        Me.txtNpgSQLPort.Text = ""
        Me.txtNpgSQLUserName.Text = ""
        Me.txtNpgSQLPassword.Text = ""
        Me.txtNpgSQLDbName.Text = ""

        Try
            For intLoop = 0 To lstDbList.Items.Count - 1

                strMsg = lstDbList.Items(intLoop).ToString
                strData = strMsg.Split(vbTab)

                ' An entry too short for the indexed fields throws here or when its fields are
                ' copied; the empty Catch absorbs it, so the function returns failed without
                ' writing the error file.
                If strHost <> strData(mINT_NUM_HOSTNAME).Trim.ToUpper Then GoTo NextRead

                If strDbName <> strData(mINT_NUM_DBNAME).Trim.ToUpper Then GoTo NextRead

                Me.txtNpgSQLHostName.Text = strData(mINT_NUM_HOSTNAME).Trim()
                Me.txtNpgSQLPort.Text = strData(mINT_NUM_PORT).Trim()
                Me.txtNpgSQLUserName.Text = strData(mINT_NUM_USERNAME).Trim()
                Me.txtNpgSQLPassword.Text = strData(mINT_NUM_PASSWORD).Trim()
                Me.txtNpgSQLDbName.Text = strData(mINT_NUM_DBNAME).Trim()

                strMsg = "自動実行の処理条件を満たしました。自動実行を始めます."
                strMsg = strMsg & vbCrLf & " HOST     : " & strData(mINT_NUM_HOSTNAME).Trim()
                strMsg = strMsg & vbCrLf & " PORT     : " & strData(mINT_NUM_PORT).Trim()
                strMsg = strMsg & vbCrLf & " USER     : " & strData(mINT_NUM_USERNAME).Trim()
                strMsg = strMsg & vbCrLf & " DATABASE : " & strData(mINT_NUM_DBNAME).Trim()

                Call AddLog(strMsg, True)

                ' Exit For keeps the first match; the list is sorted after loading, so that is the
                ' first matching entry in sort order.
                ChkDbListAutoRun = eRetCode.ok

                Exit For
NextRead:
            Next

            ' Reached only when no entry matched; the raw argument line is logged with the
            ' uppercased host and database.
            If ChkDbListAutoRun = eRetCode.ok Then Exit Try
            strMsg = "引き数(パラメータ)は無効でした."
            strMsg = strMsg & vbCrLf & " HOST     : " & strHost
            strMsg = strMsg & vbCrLf & " DATABASE : " & strDbName
            strMsg = strMsg & vbCrLf & " PARA     : " & strPara


            Call AddLog(strMsg, True, True)

            objErrList.Add(strMsg)

        Catch ex As Exception

        End Try

        ' objErrList holds a message only in the no-match case, so the error file is written only
        ' then.
        If objErrList.Count <> 0 Then
            Call pLogPutToFile(objErrList, "ChkDbListAutoRun", True)
        End If

        Call AddLog("", False)

        Return ChkDbListAutoRun
    End Function

    ''' <summary>
    ''' Empties the connection boxes and restores the default port 5432.
    ''' </summary>
    Private Sub ClearTextBoxNPGConnect()
        txtNpgSQLHostName.Text = ""
        txtNpgSQLPort.Text = "5432"
        txtNpgSQLUserName.Text = ""
        txtNpgSQLPassword.Text = ""
        txtNpgSQLDbName.Text = ""
    End Sub

    ''' <summary>
    ''' Loads or saves DbListPostgreSQL.ini in the settings folder, one saved server entry per line
    ''' in Shift-JIS. Loading skips lines starting with "#" and empty lines; saving replaces the
    ''' file with a "#" header followed by every list item, so a save followed by a load gives back
    ''' the same entries.
    ''' </summary>
    Private Sub GetSaveFormDBListPostgreSQL(ByVal bolGet As eGetSave)
        Dim strIni As String = ""
        Dim strPath As String = pGetPathAppSetting()
        Dim strRead As String = ""
        Dim intLoop As Integer = 0

        strIni = pAdd_PathFileNet(strPath, "DbListPostgreSQL.ini")

        If bolGet = eGetSave.eGet Then

            Me.lstDbList.Items.Clear()
            ' Sorting is off while items are added and switched on afterwards, so the list is
            ' sorted once at the end.
            Me.lstDbList.Sorted = False

            If System.IO.File.Exists(strIni) = False Then Return

            '読み込みファイルオープン
            Dim objR As New System.IO.StreamReader(strIni, System.Text.Encoding.GetEncoding("Shift-JIS"))

            Try

                Do
                    strRead = objR.ReadLine()
                    If strRead Is Nothing Then Exit Do

                    ' The "#" test looks only at position 0, so a "#" later in the line is kept as
                    ' part of the entry.
                    strRead = pIn2String(strRead, False, "", False)

                    If strRead.IndexOf("#") = 0 Then Continue Do
                    If strRead.Length = 0 Then Continue Do
                    Me.lstDbList.Items.Add(strRead)

                Loop While Not strRead Is Nothing

            Catch ex As Exception

            Finally
                'ファイルクローズ
                objR.Close()
            End Try

            Me.lstDbList.Sorted = True

            Return
        End If

        ' The old file is deleted and the new one written in full; the header lines start with "#"
        ' so a later load skips them.
        If System.IO.File.Exists(strIni) Then System.IO.File.Delete(strIni)

        '書き込みファイルオープン,
        Dim objW As New System.IO.StreamWriter(strIni, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
        Try
            objW.WriteLine("#-----------------------------------")
            objW.WriteLine("# App Name    : " & pGetAppExeName())
            objW.WriteLine("# App Version : " & pGetAppVersion(True))
            objW.WriteLine("#-----------------------------------")
            objW.WriteLine("")

            For intLoop = 0 To Me.lstDbList.Items.Count - 1
                objW.WriteLine(Me.lstDbList.Items(intLoop))
            Next

        Catch ex As Exception

        Finally
            'ファイルクローズ
            objW.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads or saves the last used connection values in a per-form ini file whose name joins the
    ''' executable route name, the form name and "_Setting.ini". Each value line is KEY:value; the
    ''' password is stored as Base64 of its UTF-8 bytes and decoded on load. Loading first sets
    ''' defaults, so a missing file or key leaves the boxes empty and the port at 5432.
    ''' </summary>
    Private Sub GetSaveFormPrevDBSetting(ByVal bolGet As eGetSave)
        Dim strPathSetting As String = pGetPathAppPathSetting()
        Dim strFileSetting As String = ""
        Dim strRead As String
        Dim intPos As Integer = 0
        Dim dblValue As Double = 0
        Dim strKey As String = ""
        Dim strValue As String = ""

        Dim bolValue As Boolean = False

        strFileSetting = pAdd_PathFile(strPathSetting, pGetApp2RouteExecuteName() & "_" & Me.Name & "_Setting.ini")

        If bolGet = eGetSave.eGet Then
            Me.txtNpgSQLHostName.Text = ""
            Me.txtNpgSQLPort.Text = "5432"
            Me.txtNpgSQLUserName.Text = ""
            Me.txtNpgSQLPassword.Text = ""
            Me.txtNpgSQLDbName.Text = ""

            If System.IO.File.Exists(strFileSetting) = False Then Return

            Dim objR As New System.IO.StreamReader(strFileSetting, System.Text.Encoding.GetEncoding("Shift-JIS"))

            Try
                Do
                    strRead = objR.ReadLine()
                    ' At end of file ReadLine returns Nothing, which VB string comparison treats
                    ' as equal to "", so Continue Do jumps to the loop test, which then ends the
                    ' loop; real blank lines are skipped the same way.
                    If strRead = "" Then Continue Do

                    intPos = InStr(strRead, ":")

                    If intPos > 0 Then
                        strKey = Mid(strRead, 1, intPos)
                        strValue = Mid(strRead, intPos + 1)
                    Else
                        Continue Do
                    End If

                    If UCase(strValue) = "TRUE" Then
                        bolValue = True
                    Else
                        bolValue = False
                    End If

                    ' The port goes through pIn2Number and back to text, so the box shows the
                    ' converted number rather than the raw text.
                    dblValue = pIn2Number(strValue)

                    Select Case strKey
                        Case "HOST_NAME:"
                            Me.txtNpgSQLHostName.Text = strValue
                        Case "PORT:"
                            Me.txtNpgSQLPort.Text = dblValue.ToString
                        Case "USER_NAME:"
                            Me.txtNpgSQLUserName.Text = strValue
                        Case "PASSWORD:"
                            Me.txtNpgSQLPassword.Text = pBase64Decord(strValue, "UTF-8")
                        Case "DB_NAME:"
                            Me.txtNpgSQLDbName.Text = strValue
                    End Select

                Loop While Not strRead Is Nothing

                objR.Close()
            Catch ex As Exception

            End Try

            Return
        End If

        ' If the old file cannot be deleted the save is abandoned, leaving the previous contents
        ' in place.
        If System.IO.File.Exists(strFileSetting) Then
            Try
                System.IO.File.Delete(strFileSetting)
            Catch ex As Exception

            End Try

            If System.IO.File.Exists(strFileSetting) Then Return
        End If

        Dim objW As New System.IO.StreamWriter(strFileSetting, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
        Try
            objW.WriteLine("------------------------------------------------------")
            objW.WriteLine("# File Make Date:" & Format(Now, "yyyy/MM/dd HH:mm:ss"))
            objW.WriteLine("------------------------------------------------------")
            objW.WriteLine("HOST_NAME:" & txtNpgSQLHostName.Text.Trim)
            objW.WriteLine("PORT:" & txtNpgSQLPort.Text.Trim)
            objW.WriteLine("USER_NAME:" & txtNpgSQLUserName.Text.Trim)
            objW.WriteLine("PASSWORD:" & pBase64Encord(txtNpgSQLPassword.Text.Trim, "UTF-8"))
            objW.WriteLine("DB_NAME:" & txtNpgSQLDbName.Text.Trim)

            objW.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Checks the inputs in a fixed order and reports only the first problem, focusing its box:
    ''' host, port range, database, user, password, and finally that the host passes pIsIpAddress.
    ''' The port is checked only when its box is not empty and must lie from 0 to 99999; an empty
    ''' port passes here. On a problem a message box is shown unless auto-running, the message is
    ''' logged as an error with line breaks turned into periods, and failed is returned.
    ''' </summary>
    Private Function NPGChkInput() As eRetCode
        Dim strMsg As String = ""

        NPGChkInput = eRetCode.ok

        Dim strNpgHost As String = pIn2String(txtNpgSQLHostName.Text.Trim, False, "", False)
        Dim dblNpgPort As Double = pIn2Number(txtNpgSQLPort.Text.Trim)
        Dim strNpgDbName As String = pIn2String(txtNpgSQLDbName.Text.Trim, False, "", False)
        Dim strNpgUsername As String = pIn2String(txtNpgSQLUserName.Text.Trim, False, "", False)
        Dim strNpgPassword As String = pIn2String(txtNpgSQLPassword.Text.Trim, False, "", False)

        Try
            If strNpgHost.Length = 0 Then
                strMsg = "Host Name.が未設定です."
                txtNpgSQLHostName.Focus()
            ElseIf dblNpgPort > 99999 And txtNpgSQLPort.Text.Trim.Length > 0 Then
                strMsg = "Port.が正しくありません."
                txtNpgSQLPort.Focus()
            ElseIf dblNpgPort < 0 And txtNpgSQLPort.Text.Trim.Length > 0 Then
                strMsg = "Port.が正しくありません."
                txtNpgSQLPort.Focus()
            ElseIf strNpgDbName.Length = 0 Then
                strMsg = "DB Name.が未設定です."
                txtNpgSQLDbName.Focus()
            ElseIf strNpgUsername.Length = 0 Then
                strMsg = "User Name.が未設定です."
                txtNpgSQLUserName.Focus()
            ElseIf strNpgPassword.Length = 0 Then
                strMsg = "Password.が未設定です."
                txtNpgSQLPassword.Focus()
            ElseIf pIsIpAddress(strNpgHost) = eRetCode.failed Then
                strMsg = "Host Name.がIPAddressとして正しくありません."
                txtNpgSQLHostName.Focus()
            End If

        Catch ex As Exception
            strMsg = "NPGChkInput.でエラーがありました."
            strMsg = strMsg & vbCrLf & " " & ex.Message
        End Try

        ' No message means every check passed and the function returns ok, its initial value.
        If strMsg.Length = 0 Then Exit Function

        If Me.mbolAutoRun = False Then
            MessageBox.Show(Me, strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        NPGChkInput = eRetCode.failed

        Call AddLog(strMsg.Replace(vbCrLf, "."), False, True)
    End Function

    ''' <summary>
    ''' Opens a new shared connection from the text boxes through NpgsqlConnectionStringBuilder and,
    ''' on success, adds the connection values as a padded, tab-separated entry to the saved server
    ''' list and logs host and database. Returns failed unless the connection opened; Npgsql errors
    ''' log host and user, other errors host and database, and both show a message box unless
    ''' auto-running.
    ''' </summary>
    Private Function NPGConnection() As eRetCode
        Dim strMsg As String = ""

        NPGConnection = eRetCode.failed

        Dim strNpgHost As String = pIn2String(txtNpgSQLHostName.Text.Trim, False, "", False)
        ' The number from the port box is converted implicitly to Integer; "5432" gives 5432.
        Dim intNpgPort As Integer = pIn2Number(txtNpgSQLPort.Text.Trim)
        Dim strNpgUsername As String = pIn2String(txtNpgSQLUserName.Text.Trim, False, "", False)
        Dim strNpgPassword As String = pIn2String(txtNpgSQLPassword.Text.Trim, False, "", False)
        Dim strNpgDbName As String = pIn2String(txtNpgSQLDbName.Text.Trim, False, "", False)

        Dim NpgConnBuilder As New NpgsqlConnectionStringBuilder
        Dim strDBlist As String = ""

        Me.lstDbList.Visible = False
        mbolConnectDB = False

        ' Entry layout: host padded by pAddRightSpace to width 20, then tab, user, tab, 10 spaces
        ' and the database, tab, 100 spaces and the password, tab, 100 spaces and the port.
        ' Splitting on tabs yields five fields at the positions set just below.
        strDBlist = pAddRightSpace(strNpgHost, 20)
        strDBlist = strDBlist & vbTab & strNpgUsername
        strDBlist = strDBlist & vbTab & mSPACE10 & strNpgDbName
        strDBlist = strDBlist & vbTab & mSPACE100 & strNpgPassword
        strDBlist = strDBlist & vbTab & mSPACE100 & intNpgPort.ToString

        mINT_NUM_HOSTNAME = 0
        mINT_NUM_USERNAME = 1
        mINT_NUM_DBNAME = 2
        mINT_NUM_PASSWORD = 3
        mINT_NUM_PORT = 4

        Try
            ' An empty port box gives port 0, which the builder refuses; the Catch below reports it.
            With NpgConnBuilder
                .Host = strNpgHost
                .Port = intNpgPort
                .Username = strNpgUsername
                .Password = strNpgPassword
                .Database = strNpgDbName
            End With

            mNpgConn = New NpgsqlConnection(NpgConnBuilder.ConnectionString)
            mNpgConn.Open()

            mbolConnectDB = True

            NPGConnection = eRetCode.ok

            ' The entry is stored only after Open succeeds, so the saved list gains only values
            ' that connected.
            Call pAddListBoxItem(strDBlist, lstDbList, True, False, True, False, False, False, True)

            Call AddLog("PostgreSQL.に接続しました.", True)
            Call AddLog(strNpgHost & " : " & strNpgDbName, False)

        Catch ex As NpgsqlException
            strMsg = "NPGConnection.でエラーがありました."
            strMsg = strMsg & vbCrLf & " " & ex.Message

            If Me.mbolAutoRun = False Then
                MessageBox.Show(Me, strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            Call AddLog(strMsg.Replace(vbCrLf, ""), True, True)
            Call AddLog(strNpgHost & " : " & strNpgUsername, False)

        Catch ex As Exception
            strMsg = "NPGConnection.でエラーがありました."
            strMsg = strMsg & vbCrLf & " " & ex.Message

            If Me.mbolAutoRun = False Then
                MessageBox.Show(Me, strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            Call AddLog(strMsg.Replace(vbCrLf, ""), True, True)
            Call AddLog(strNpgHost & " : " & strNpgDbName, False)

        End Try
    End Function

    ''' <summary>
    ''' Collects every object the rebuild must recreate and the per-server data it needs, appending
    ''' to both lists passed in. It reads the database owner, then views whose definitions mention a
    ''' foreign table, materialized views that depend on one, and the foreign tables themselves,
    ''' adding each to rinfObj and to lstObject. It then shortens single-table view bodies, reads
    ''' server and user mapping options per server and schema into rFDWSv, connects to each remote
    ''' database to count its base tables, and logs a summary. The result is ok only when the whole
    ''' sequence completes with at least one object; NPGRebildFDWobject calls it again to verify.
    ''' </summary>
    Private Function NPGGetFDWobject(ByRef rinfObj As List(Of pinfNpgFields), ByRef rFDWSv As List(Of minfFDWServer)) As eRetCode
        NPGGetFDWobject = eRetCode.failed

        Dim strMsg As String = ""
        Dim strNpgHost As String = pIn2String(txtNpgSQLHostName.Text.Trim, False, "", False)
        Dim strNpgDbName As String = pIn2String(txtNpgSQLDbName.Text.Trim, False, "", False)
        ' One working structure is filled for each row and appended, then reused for the next row.
        Dim infObj As pinfNpgFields = pNPG_iniFields()
        Dim intCntTbl As Integer = 0
        Dim intCntView As Integer = 0
        Dim intCntMView As Integer = 0
        Dim infFDW As minfFDWServer = Nothing
        Dim strOption As String = ""
        Dim strOptions() As String = Nothing
        ' Falls back to the login user when the database row is not found.
        Dim strOwner As String = txtNpgSQLUserName.Text.Trim
        Dim strTablelist As New List(Of String)
        Dim strSchemalist As New List(Of String)
        Dim NpgConn As New NpgsqlConnection
        Dim intFromPos As Integer = 0

        Dim NpgCmd As New NpgsqlCommand
        Dim NpgData As NpgsqlDataReader = Nothing
        Dim strSQL As String = ""
        Dim strRedData As String = ""

        lstObject.Items.Clear()
        lstObject.Sorted = False

        mbolSomeTable = False

        Call AddLog(" FDW.対象のオブジェクトを取得します.", True)
        Try
            NpgCmd.Connection = mNpgConn

            ' The owner query uses a named parameter, so the database name needs no quoting; the
            ' parameters are cleared afterwards because the same command object runs the next
            ' queries.
            strSQL = " SELECT"
            strSQL = strSQL & "  datname"
            strSQL = strSQL & " ,pg_catalog.pg_get_userbyid(datdba) AS owner "
            strSQL = strSQL & " FROM pg_database"
            strSQL = strSQL & " WHERE datname = @datname "

            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgCmd.Parameters.AddWithValue("datname", txtNpgSQLDbName.Text.Trim)
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                strOwner = txtNpgSQLUserName.Text.Trim
            Else
                NpgData.Read()
                strOwner = pIn2String(NpgData("owner"), False, "", False)
            End If

            NpgData.Close()
            NpgCmd.Parameters.Clear()

            '============================================================
            'オブジェクト収集
            '============================================================
            '------------------------------------------------------------
            'VIEW
            '------------------------------------------------------------
            strSQL = " SELECT" & vbCrLf
            ' View query: a view is paired with a foreign table when its definition contains,
            ' ignoring case, either the bare table name or schema.name, so a view over tables of
            ' two servers gives one row per server and a table name that occurs inside other text
            ' also matches. The EXISTS clause repeats that test, and DISTINCT removes repeats of
            ' the same view and server.
            strSQL = strSQL & "    " & vbTab & "DISTINCT"
            strSQL = strSQL & "    v.schemaname AS view_schema" & vbCrLf
            strSQL = strSQL & "   ,v.viewname AS view_name" & vbCrLf
            strSQL = strSQL & "   ,v.definition AS view_sql" & vbCrLf
            strSQL = strSQL & "   ,fs.srvname" & vbCrLf
            strSQL = strSQL & "   ,o.schemaowner" & vbCrLf
            strSQL = strSQL & " FROM" & vbCrLf
            strSQL = strSQL & "   pg_views as v" & vbCrLf
            strSQL = strSQL & " INNER JOIN (" & vbCrLf
            strSQL = strSQL & "     SELECT" & vbCrLf
            strSQL = strSQL & "          n.nspname AS foreign_table_schema" & vbCrLf
            strSQL = strSQL & "         ,c.relname AS foreign_table_name" & vbCrLf
            strSQL = strSQL & "         ,fs.srvname" & vbCrLf
            strSQL = strSQL & "         ,c.relname AS fqtn1 " & vbCrLf
            strSQL = strSQL & "         ,n.nspname || '.' || c.relname AS fqtn2 " & vbCrLf
            strSQL = strSQL & "     FROM" & vbCrLf
            strSQL = strSQL & "         pg_foreign_table as ft" & vbCrLf
            strSQL = strSQL & "     INNER JOIN pg_foreign_server as fs"
            strSQL = strSQL & "        ON ft.ftserver = fs.oid" & vbCrLf
            strSQL = strSQL & "     INNER JOIN pg_class as c"
            strSQL = strSQL & "         ON ft.ftrelid = c.oid" & vbCrLf
            strSQL = strSQL & "     INNER JOIN pg_namespace as n "
            strSQL = strSQL & "         ON c.relnamespace = n.oid" & vbCrLf
            strSQL = strSQL & " ) as fs" & vbCrLf
            strSQL = strSQL & "     ON v.definition ILIKE '%' || fs.fqtn1 || '%'" & vbCrLf
            strSQL = strSQL & "     OR v.definition ILIKE '%' || fs.fqtn2 || '%'" & vbCrLf
            strSQL = strSQL & " INNER JOIN (" & vbCrLf
            strSQL = strSQL & "    SELECT " & vbCrLf
            strSQL = strSQL & "     n.nspname As schemaname" & vbCrLf
            strSQL = strSQL & "    ,pg_catalog.pg_get_userbyid(n.nspowner) As schemaowner" & vbCrLf
            strSQL = strSQL & "    FROM pg_catalog.pg_namespace n " & vbCrLf
            strSQL = strSQL & " ) As o" & vbCrLf
            strSQL = strSQL & "     ON v.schemaname = o.schemaname " & vbCrLf
            strSQL = strSQL & " WHERE EXISTS (" & vbCrLf
            strSQL = strSQL & "    Select" & vbCrLf
            strSQL = strSQL & "        FROM(" & vbCrLf
            strSQL = strSQL & "            Select" & vbCrLf
            strSQL = strSQL & "                 n.nspname As foreign_table_schema" & vbCrLf
            strSQL = strSQL & "                ,c.relname As foreign_table_name" & vbCrLf
            strSQL = strSQL & "                ,fs.srvname As server_name" & vbCrLf
            strSQL = strSQL & "            FROM  pg_foreign_table As ft" & vbCrLf
            strSQL = strSQL & "            INNER JOIN" & vbCrLf
            strSQL = strSQL & "                pg_foreign_server As fs " & vbCrLf
            strSQL = strSQL & "                On ft.ftserver = fs.oid" & vbCrLf
            strSQL = strSQL & "            INNER JOIN" & vbCrLf
            strSQL = strSQL & "                pg_class As c " & vbCrLf
            strSQL = strSQL & "                On ft.ftrelid = c.oid" & vbCrLf
            strSQL = strSQL & "            INNER JOIN" & vbCrLf
            strSQL = strSQL & "                pg_namespace As n" & vbCrLf
            strSQL = strSQL & "                On c.relnamespace = n.oid" & vbCrLf
            strSQL = strSQL & "            ) As ft" & vbCrLf
            strSQL = strSQL & "    WHERE v.definition ILIKE '%' || ft.foreign_table_schema || '.' || ft.foreign_table_name || '%'" & vbCrLf
            strSQL = strSQL & "    OR    v.definition ILIKE '%' || ft.foreign_table_name || '%'" & vbCrLf
            strSQL = strSQL & "   )" & vbCrLf
            strSQL = strSQL & " ORDER BY v.schemaname, v.viewname" & vbCrLf

            ' In debug mode the query is saved as written, before line breaks and tabs are
            ' flattened for execution.
            If mbolDebugMode Then pPutStringToFile(strSQL, "sql_NPGGetFDWobject_01_", False)
            ' Line breaks and tabs become spaces, sending the statement as one line.
            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            ' With no rows, lstObject shows a single "none" line for this kind.
            If NpgData.HasRows = False Then
                strRedData = mstrVIEW & vbTab & " -- なし"
                Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)
            Else
                While NpgData.Read()
                    infObj.strRelkind = mstrVIEW 'r:TABLE","v:VIEW","m:MateVIEW
                    infObj.strSchemaName = pIn2String(NpgData("view_schema"), False, "", False)
                    infObj.strSchemaOwner = pIn2String(NpgData("schemaowner"), False, "", False)
                    infObj.strTableName = pIn2String(NpgData("view_name"), False, "", False)
                    infObj.strDDL = pIn2String(NpgData("view_sql"), False, "", False)
                    infObj.strDDLorg = infObj.strDDL
                    infObj.strHostName = pIn2String(NpgData("srvname"), False, "", False)

                    ' strMatchData is the comparison key used after a rebuild: kind, schema, name,
                    ' definition with line breaks flattened, and server name, joined by tabs. It
                    ' is built from the definition as read, before any single-table rewrite below.
                    infObj.strMatchData = infObj.strRelkind & vbTab _
                                            & infObj.strSchemaName & vbTab _
                                            & infObj.strTableName & vbTab _
                                            & infObj.strDDL.Replace(vbCrLf, " ") & vbTab _
                                            & infObj.strHostName

                    ' Display line: kind and schema padded to width 10, then the object name.
                    strRedData = pAddRightSpace(mstrVIEW, 10) & vbTab _
                            & pAddRightSpace(infObj.strSchemaName, 10) & vbTab _
                            & infObj.strTableName
                    Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)

                    infObj.strDbOwner = strOwner

                    rinfObj.Add(infObj)
                    intCntView = intCntView + 1
                End While
            End If

            NpgData.Close()

            '------------------------------------------------------------
            'MVIEW
            '------------------------------------------------------------
            strSQL = "SELECT " & vbCrLf
            ' Materialized view query: pg_depend links each materialized view to a foreign table
            ' it depends on, giving one row per dependency found, and pg_get_viewdef with the
            ' pretty flag returns its query; format('%I.%I') quotes schema and name so unusual
            ' identifiers still resolve.
            strSQL = strSQL & "  mv.view_schema " & vbCrLf
            strSQL = strSQL & " ,mv.matview_name " & vbCrLf
            strSQL = strSQL & " ,pg_get_viewdef(format('%I.%I', mv.view_schema, mv.matview_name), true) AS view_sql" & vbCrLf
            strSQL = strSQL & " ,fs.srvname" & vbCrLf
            strSQL = strSQL & " ,o.schemaowner" & vbCrLf
            strSQL = strSQL & " FROM (" & vbCrLf
            strSQL = strSQL & "    SELECT" & vbCrLf
            strSQL = strSQL & "        n.nspname AS view_schema" & vbCrLf
            strSQL = strSQL & "        ,c.relname AS matview_name" & vbCrLf
            strSQL = strSQL & "        ,ftt.ftserver AS server_oid" & vbCrLf
            strSQL = strSQL & "    FROM pg_class as c" & vbCrLf
            strSQL = strSQL & "    INNER JOIN pg_namespace as n " & vbCrLf
            strSQL = strSQL & "        ON c.relnamespace = n.oid" & vbCrLf
            strSQL = strSQL & "    INNER JOIN pg_depend as d" & vbCrLf
            strSQL = strSQL & "        ON d.objid = c.oid" & vbCrLf
            strSQL = strSQL & "    INNER JOIN pg_class as ft" & vbCrLf
            strSQL = strSQL & "        ON d.refobjid = ft.oid" & vbCrLf
            strSQL = strSQL & "    INNER JOIN pg_foreign_table as ftt" & vbCrLf
            strSQL = strSQL & "        ON ft.oid = ftt.ftrelid" & vbCrLf
            strSQL = strSQL & "    WHERE  c.relkind = 'm'" & vbCrLf
            strSQL = strSQL & " ) as mv" & vbCrLf
            strSQL = strSQL & "    INNER JOIN pg_foreign_server as fs" & vbCrLf
            strSQL = strSQL & "        ON mv.server_oid = fs.oid" & vbCrLf
            strSQL = strSQL & " INNER JOIN (" & vbCrLf
            strSQL = strSQL & "    SELECT " & vbCrLf
            strSQL = strSQL & "     n.nspname As schemaname" & vbCrLf
            strSQL = strSQL & "    ,pg_catalog.pg_get_userbyid(n.nspowner) As schemaowner" & vbCrLf
            strSQL = strSQL & "    FROM pg_catalog.pg_namespace n " & vbCrLf
            strSQL = strSQL & " ) As o" & vbCrLf
            strSQL = strSQL & "     ON mv.view_schema = o.schemaname " & vbCrLf
            strSQL = strSQL & " ORDER BY mv.view_schema, mv.matview_name" & vbCrLf

            If mbolDebugMode Then pPutStringToFile(strSQL, "sql_NPGGetFDWobject_02_", False)
            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                strRedData = mstrMVIEW & vbTab & " -- なし"
                Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)
            Else
                While NpgData.Read()
                    infObj.strRelkind = mstrMVIEW 'r:TABLE","v:VIEW","m:MateVIEW
                    infObj.strSchemaName = pIn2String(NpgData("view_schema"), False, "", False)
                    infObj.strSchemaOwner = pIn2String(NpgData("schemaowner"), False, "", False)
                    infObj.strTableName = pIn2String(NpgData("matview_name"), False, "", False)
                    infObj.strDDL = pIn2String(NpgData("view_sql"), False, "", False)
                    infObj.strHostName = pIn2String(NpgData("srvname"), False, "", False)

                    infObj.strMatchData = infObj.strRelkind & vbTab _
                                            & infObj.strSchemaName & vbTab _
                                            & infObj.strTableName & vbTab _
                                            & infObj.strDDL.Replace(vbCrLf, " ") & vbTab _
                                            & infObj.strHostName

                    strRedData = pAddRightSpace(mstrMVIEW, 10) & vbTab _
                            & pAddRightSpace(infObj.strSchemaName, 10) & vbTab _
                            & infObj.strTableName
                    Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)

                    infObj.strDbOwner = strOwner
                    rinfObj.Add(infObj)
                    intCntMView = intCntMView + 1
                End While
            End If

            NpgData.Close()

            '------------------------------------------------------------
            'Table (FDW)
            '------------------------------------------------------------
            strSQL = "SELECT " & vbCrLf
            ' Foreign table query: information_schema.tables marks foreign tables with table_type
            ' 'FOREIGN', and the joins through pg_class and pg_namespace by name and schema reach
            ' pg_foreign_table for the server.
            strSQL = strSQL & "  t.table_schema" & vbCrLf
            strSQL = strSQL & " ,t.table_name" & vbCrLf
            strSQL = strSQL & " ,fs.srvname" & vbCrLf
            strSQL = strSQL & " ,o.schemaowner" & vbCrLf
            strSQL = strSQL & " FROM information_schema.tables as t" & vbCrLf
            strSQL = strSQL & " INNER JOIN pg_class as c " & vbCrLf
            strSQL = strSQL & " " & vbTab & "ON c.relname = t.table_name" & vbCrLf
            strSQL = strSQL & " INNER JOIN pg_namespace as n " & vbCrLf
            strSQL = strSQL & " " & vbTab & "ON n.nspname = t.table_schema" & vbCrLf
            strSQL = strSQL & "  " & vbTab & "And n.oid = c.relnamespace" & vbCrLf
            strSQL = strSQL & " INNER JOIN pg_foreign_table as ft" & vbCrLf
            strSQL = strSQL & "  " & vbTab & "ON ft.ftrelid = c.oid" & vbCrLf
            strSQL = strSQL & " INNER JOIN pg_foreign_server as fs " & vbCrLf
            strSQL = strSQL & " " & vbTab & "ON fs.oid = ft.ftserver" & vbCrLf
            strSQL = strSQL & " INNER JOIN (" & vbCrLf
            strSQL = strSQL & "    SELECT " & vbCrLf
            strSQL = strSQL & "     n.nspname As schemaname" & vbCrLf
            strSQL = strSQL & "    ,pg_catalog.pg_get_userbyid(n.nspowner) As schemaowner" & vbCrLf
            strSQL = strSQL & "    FROM pg_catalog.pg_namespace n " & vbCrLf
            strSQL = strSQL & " ) As o" & vbCrLf
            strSQL = strSQL & "     ON t.table_schema = o.schemaname " & vbCrLf
            strSQL = strSQL & " WHERE t.table_type = 'FOREIGN'" & vbCrLf
            strSQL = strSQL & " ORDER BY t.table_schema, t.table_name" & vbCrLf

            If mbolDebugMode Then pPutStringToFile(strSQL, "sql_NPGGetFDWobject_03_", False)
            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                strRedData = mstrFTABLE & vbTab & " -- なし"
                Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)
            Else
                While NpgData.Read()
                    infObj.strRelkind = mstrFTABLE 'r:TABLE","v:VIEW","m:MateVIEW
                    infObj.strSchemaName = pIn2String(NpgData("table_schema"), False, "", False)
                    infObj.strSchemaOwner = pIn2String(NpgData("schemaowner"), False, "", False)
                    infObj.strTableName = pIn2String(NpgData("table_name"), False, "", False)
                    ' Foreign tables carry no DDL; the rebuild recreates them with IMPORT FOREIGN
                    ' SCHEMA.
                    infObj.strDDL = ""
                    infObj.strHostName = pIn2String(NpgData("srvname"), False, "", False)

                    infObj.strMatchData = infObj.strRelkind & vbTab _
                                            & infObj.strSchemaName & vbTab _
                                            & infObj.strTableName & vbTab _
                                            & infObj.strDDL.Replace(vbCrLf, " ") & vbTab _
                                            & infObj.strHostName

                    strRedData = pAddRightSpace(mstrFTABLE, 10) & vbTab _
                            & pAddRightSpace(infObj.strSchemaName, 10) & vbTab _
                            & infObj.strTableName
                    Call pAddListBoxItem(strRedData, lstObject, False, False, True, False, False, False, True)

                    infObj.strDbOwner = strOwner
                    rinfObj.Add(infObj)
                    intCntTbl = intCntTbl + 1
                    ' Lowercased names, used for the SELECT * substitution search below, and
                    ' their schemas, which qualify the name written there.
                    strTablelist.Add(infObj.strTableName.ToLower)
                    strSchemalist.Add(infObj.strSchemaName)
                End While
            End If

            NpgData.Close()

            '============================================================
            'オブジェクト
            '============================================================
            For intLoop = 0 To rinfObj.Count - 1
                ' Second pass over the collected objects. Foreign tables are skipped; for each
                ' view and materialized view pNPGViewTableOne reports whether its query reads a
                ' single table and returns the query text in strOption, and in that case the
                ' stored body is replaced.
                infObj = rinfObj.Item(intLoop)

                Select Case infObj.strRelkind
                    Case mstrFTABLE
                        Continue For
                End Select

                infObj.bolViewTableOne = pNPGViewTableOne(mNpgConn, infObj.strTableName, strOption, strMsg)

                If infObj.bolViewTableOne Then
                    ' Only the text after the first " from " is searched. The first foreign table
                    ' name found as a substring wins, checked in the schema/name order of the
                    ' table query, lowercase and without schema. The view body then becomes "
                    ' SELECT * FROM <schema>.<name>;".
                    intFromPos = strOption.IndexOf(" from ")
                    ' The query text must contain " from " in lowercase; otherwise IndexOf gives
                    ' -1, Substring throws and the outer Catch fails the whole collection.
                    ' Example: "select u.id from ext.users u" becomes " from ext.users u"; with
                    ' the list ["orders","users"] and schemas ["ext","ext"], "users" is found and
                    ' the body becomes " SELECT * FROM ext.users;".
                    strOption = strOption.Substring(intFromPos)
                    For intLoop01 = 0 To strTablelist.Count - 1
                        If strOption.IndexOf(strTablelist(intLoop01)) = -1 Then Continue For
                        infObj.strDDL = " SELECT * FROM " & strSchemalist(intLoop01) & "." & strTablelist(intLoop01) & ";"
                        Exit For
                    Next
                End If

                ' The changed copy is written back into the list.
                rinfObj.Item(intLoop) = infObj
            Next

            '------------------------------------------------------------
            '外部サーバー毎の数
            '------------------------------------------------------------
            strSQL = " SELECT" & vbCrLf
            ' Count query, one row per foreign server and local schema: fdw_count counts the
            ' joined rows, and MIN picks a single options array from the server and from its user
            ' mappings. Both arrays are text[] and may be NULL.
            strSQL = strSQL & "    s.srvname          AS server_name" & vbCrLf
            strSQL = strSQL & "   ,n.nspname          AS schema_name" & vbCrLf
            strSQL = strSQL & "   ,COUNT(*)           AS fdw_count" & vbCrLf
            strSQL = strSQL & "   ,MIN(fd.srvoptions) AS srvoptions" & vbCrLf
            strSQL = strSQL & "   ,MIN(u.user_info)   AS user_info" & vbCrLf
            strSQL = strSQL & " FROM" & vbCrLf
            strSQL = strSQL & "   pg_foreign_table ft" & vbCrLf
            strSQL = strSQL & "   INNER JOIN pg_class c " & vbCrLf
            strSQL = strSQL & "        ON c.oid = ft.ftrelid" & vbCrLf
            strSQL = strSQL & "   INNER JOIN pg_namespace n" & vbCrLf
            strSQL = strSQL & "        ON c.relnamespace = n.oid" & vbCrLf
            strSQL = strSQL & "   INNER JOIN pg_foreign_server s" & vbCrLf
            strSQL = strSQL & "        ON s.oid = ft.ftserver" & vbCrLf
            strSQL = strSQL & "   LEFT OUTER JOIN (" & vbCrLf
            strSQL = strSQL & vbTab & "SELECT" & vbCrLf
            strSQL = strSQL & vbTab & "  srvname" & vbCrLf
            strSQL = strSQL & vbTab & "  ,srvoptions" & vbCrLf
            strSQL = strSQL & vbTab & "FROM" & vbCrLf
            strSQL = strSQL & vbTab & "  pg_foreign_server" & vbCrLf
            strSQL = strSQL & "   ) fd" & vbCrLf
            strSQL = strSQL & "        ON s.srvname = fd.srvname" & vbCrLf
            strSQL = strSQL & "   LEFT OUTER JOIN (" & vbCrLf
            strSQL = strSQL & vbTab & "SELECT" & vbCrLf
            strSQL = strSQL & vbTab & "  s.srvname" & vbCrLf
            strSQL = strSQL & vbTab & "  ,u.umuser::regrole AS local_user" & vbCrLf
            strSQL = strSQL & vbTab & "  ,u.umoptions AS user_info" & vbCrLf
            strSQL = strSQL & vbTab & "FROM" & vbCrLf
            strSQL = strSQL & vbTab & "  pg_user_mappings u" & vbCrLf
            strSQL = strSQL & vbTab & "  INNER JOIN pg_foreign_server s " & vbCrLf
            strSQL = strSQL & "        ON u.srvid = s.oid" & vbCrLf
            strSQL = strSQL & "   ) u" & vbCrLf
            strSQL = strSQL & "        ON s.srvname = u.srvname" & vbCrLf
            strSQL = strSQL & " GROUP BY s.srvname ,n.nspname " & vbCrLf
            strSQL = strSQL & " ORDER BY s.srvname ,n.nspname " & vbCrLf

            If mbolDebugMode Then pPutStringToFile(strSQL, "sql_NPGGetFDWobject_04_", False)
            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                strRedData = "[ERROR] :  FDW Server Table Count -- なし"
                Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
            Else
                While NpgData.Read()
                    infFDW.strServer = pIn2String(NpgData("server_name"), False, "", False)
                    infFDW.strSchemaName = pIn2String(NpgData("schema_name"), False, "", False)
                    infFDW.intCountFDW = pIn2Number(NpgData("fdw_count"))

                    ' PostgreSQL text[] arrives as String(). Each option is "key=value", and the
                    ' value is the part after "=". A server without options reads as none.
                    strOptions = If(IsDBNull(NpgData("srvoptions")), New String() {}, CType(NpgData("srvoptions"), String()))

                    For intLoop = 0 To strOptions.Count - 1
                        If intLoop = 0 Then
                            strOption = strOptions(intLoop)
                        Else
                            strOption = strOption & "," & strOptions(intLoop)
                        End If

                        If strOptions(intLoop).ToLower.IndexOf("host") > -1 Then
                            infFDW.strHostName = pSeparatorStringTostrSecond(strOptions(intLoop), "=")
                        ElseIf strOptions(intLoop).ToLower.IndexOf("dbname") > -1 Then
                            infFDW.strDbName = pSeparatorStringTostrSecond(strOptions(intLoop), "=")
                        ElseIf strOptions(intLoop).ToLower.IndexOf("port") > -1 Then
                            infFDW.lngPort = pIn2Number(pSeparatorStringTostrSecond(strOptions(intLoop), "="))
                        End If
                    Next

                    infFDW.strServerOption = strOption

                    ' With no user mapping, or only mappings whose options this login cannot read,
                    ' user_info is NULL and no user or password is read.
                    strOptions = If(IsDBNull(NpgData("user_info")), New String() {}, CType(NpgData("user_info"), String()))

                    ' Same scan over the mapping options: an option containing "user" sets the
                    ' remote user, otherwise one containing "password" sets the password; the
                    ' joined text goes to strUserInfo.
                    For intLoop = 0 To strOptions.Count - 1
                        If intLoop = 0 Then
                            strOption = strOptions(intLoop)
                        Else
                            strOption = strOption & "," & strOptions(intLoop)
                        End If

                        If strOptions(intLoop).ToLower.IndexOf("user") > -1 Then
                            infFDW.strUserName = pSeparatorStringTostrSecond(strOptions(intLoop), "=")
                        ElseIf strOptions(intLoop).ToLower.IndexOf("password") > -1 Then
                            infFDW.strPassword = pSeparatorStringTostrSecond(strOptions(intLoop), "=")
                        End If
                    Next

                    infFDW.strUserInfo = strOption

                    infFDW.strDbOwner = strOwner

                    rFDWSv.Add(infFDW)
                End While
            End If

            NpgData.Close()

            ' With no server rows the remote checks are skipped.
            If rFDWSv.Count = 0 Then GoTo SkipCheckTable

            NpgCmd.Dispose()
            '------------------------------------------------------------
            '外部サーバーから接続
            '------------------------------------------------------------
            strRedData = "- Check Table Count"
            Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)

            ' For each server and schema row, connects to the remote database and counts its base
            ' tables outside pg_catalog and information_schema. The host comes from the local host
            ' box, while port, database, user and password come from the server and mapping
            ' options. A failed connection logs an error line and moves on to the next row.
            For intLoop = 0 To rFDWSv.Count - 1
                infFDW = rFDWSv(intLoop)

                Dim infNpgDb As pinfDbSetting = Nothing
                Dim NpgCmdRef As New NpgsqlCommand
                Dim strOptRef As List(Of String) = New List(Of String)

                infNpgDb.strHostName = txtNpgSQLHostName.Text.Trim
                infNpgDb.lngPort = infFDW.lngPort
                infNpgDb.strUserName = infFDW.strUserName
                infNpgDb.strPassword = infFDW.strPassword
                infNpgDb.strDBname = infFDW.strDbName

                pRetVal = pNPGDbConnection(infNpgDb, NpgConn, strOptRef, True)

                If pRetVal = eRetCode.failed Then
                    strRedData = "[ERROR] :  FDW Server Connect : " & infFDW.strServer
                    Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
                    Continue For
                End If

                NpgCmdRef.Connection = NpgConn
                strSQL = " SELECT "
                strSQL = strSQL & " COUNT(*) as ref_table_count_all"
                strSQL = strSQL & " FROM information_schema.tables"
                strSQL = strSQL & " WHERE table_type = 'BASE TABLE'"
                strSQL = strSQL & " AND table_schema NOT IN ('pg_catalog', 'information_schema')"
                NpgCmdRef.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
                NpgData = NpgCmdRef.ExecuteReader(CommandBehavior.[Default])

                If NpgData.HasRows = False Then
                    strRedData = "[ERROR] :  FDW Server Table Count : " & infFDW.strServer
                    Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
                Else
                    NpgData.Read()
                    infFDW.intCountTableAll = pIn2Number(NpgData("ref_table_count_all"))

                    ' Example: 12 remote base tables and 12 foreign tables log "FDW Server All
                    ' Table"; 12 and 5 log "[ 12 = 5 ]" as an INFO line and set mbolSomeTable. A
                    ' row whose count could not be read keeps intCountTableAll at 0.
                    If infFDW.intCountTableAll = infFDW.intCountFDW Then
                        strRedData = mSPACE02 + "FDW Server All Table  : " & infFDW.strServer
                        Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
                    Else
                        strOption = infFDW.strServer & " [ " & infFDW.intCountTableAll.ToString & " = " & infFDW.intCountFDW.ToString & " ]"
                        strRedData = mSPACE02 & "[INFO]  : FDW Server Some Table : " & strOption
                        Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
                        mbolSomeTable = True
                    End If

                    ' Only a row whose count was read is written back.
                    rFDWSv(intLoop) = infFDW
                End If

                NpgData.Close()

                NpgCmdRef.Dispose()
                ' Each remote connection is closed and disposed before the next server.
                NpgConn.Close()
                NpgConn.Dispose()
            Next

SkipCheckTable:
            '============================================================
            '結果
            '============================================================
            If rinfObj.Count = 0 Then
                ' With no objects the function returns failed, so no rebuild prompt follows.
                Call AddLog(" 再構築対象の、FDW.オブジェクトはありませんでした.", False)
                Exit Try
            End If

            ' Distinct server and schema pairs, trimmed and lowercased, skipping objects with an
            ' empty server or schema; here they only feed the summary log. strHostName holds the
            ' foreign server name.
            Dim objSvr = rinfObj.
                        Where(Function(x) Not String.IsNullOrEmpty(x.strHostName) AndAlso
                                          Not String.IsNullOrEmpty(x.strSchemaName)).
                        GroupBy(
                            Function(x) New With {
                                Key .Host = x.strHostName.Trim.ToLowerInvariant(),
                                Key .Schema = x.strSchemaName.Trim.ToLowerInvariant()
                            }).
                        Select(Function(g) g.Key).
                        ToList()

            Call AddLog("", False)
            Call AddLog(" SEVER / SCHEMA  : " & objSvr.Count.ToString & " 件ありました. ", False)
            For intLoop = 0 To objSvr.Count - 1
                strOption = objSvr(intLoop).Host & " - " & objSvr(intLoop).Schema
                Call AddLog(mSPACE02 & " SEVER / SCHEMA  : " & strOption, False)
            Next

            Call AddLog("", False)
            ' Owner and login user are compared ignoring case; a difference is logged as an INFO
            ' line.
            If strOwner.ToLower = txtNpgSQLUserName.Text.Trim.ToLower Then
                Call AddLog(" DB Owner と DB Userは同じです.", False)
            Else
                strRedData = mSPACE02 + "[INFO]  :  DB Owner と DB Userが違います."
                Call pAddListBoxItem(strRedData, lstLog, False, False, True, False, False, False, True)
            End If
            Call AddLog(" DB Owner        : " & strOwner, False)
            Call AddLog(" DB User         : " & txtNpgSQLUserName.Text.Trim, False)

            Call AddLog("", False)
            ' Counts print with three digits, 7 as "007".
            Call AddLog(" TABLE           : " & intCntTbl.ToString("000") & " 件", False)
            Call AddLog(" VIEW            : " & intCntView.ToString("000") & " 件", False)
            Call AddLog(" MATE VIEW       : " & intCntMView.ToString("000") & " 件", False)

            Call AddLog("", False)

            ' Reached only when every query and check above completed.
            NPGGetFDWobject = eRetCode.ok

        Catch ex As Exception
            ' Any failure leaves the result failed, shows a message unless auto-running and logs
            ' host and database.
            strMsg = "NPGGetFDWobject.でエラーがありました."
            strMsg = strMsg & vbCrLf & " " & ex.Message

            If Me.mbolAutoRun = False Then
                MessageBox.Show(Me, strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            Call AddLog(strMsg.Replace(vbCrLf, ""), True, True)
            Call AddLog(strNpgHost & " : " & strNpgDbName, False)

        Finally
            ' A failed query leaves its reader open; the shared connection takes no other command
            ' until it is closed.
            If NpgData IsNot Nothing Then NpgData.Close()
            ' Disposes the remote connection object and the shared command; the shared connection
            ' itself stays open.
            NpgConn.Dispose()
            NpgCmd.Dispose()
        End Try

        lstObject.Sorted = False

        Call pDoevents()

    End Function

    ''' <summary>
    ''' Builds and optionally runs the rebuild script from the lists NPGGetFDWobject filled. It
    ''' reads the database owner and the other superusers, then for each distinct server and schema
    ''' pair the dbname option of the server (lstNpgFDW) and the user mapping credentials
    ''' (lstNpgMap). The script drops the foreign tables, drops and recreates each server, creates
    ''' user mappings for the owner and each superuser, re-imports the foreign schemas and recreates
    ''' the views, in that order. It is always saved to a file and executed only when chkExecuteSQL
    ''' was checked, after which a second collection is compared with the first. Errors go to an
    ''' error log file and old logs are pruned at the end.
    ''' </summary>
    Private Function NPGRebildFDWobject(ByVal infObj As List(Of pinfNpgFields), ByVal infFDWSv As List(Of minfFDWServer)) As eRetCode

        NPGRebildFDWobject = eRetCode.failed

        Dim strMsg As String = ""
        Dim strNpgHost As String = pIn2String(txtNpgSQLHostName.Text.Trim, False, "", False)
        Dim strNpgDbName As String = pIn2String(txtNpgSQLDbName.Text.Trim, False, "", False)
        Dim strSQLs As New List(Of String)
        Dim infMatch As pinfNpgFields = pNPG_iniFields()
        Dim infNpgSrc As pinfNpgFields = pNPG_iniFields()
        Dim infFDW As minfFDWServer = Nothing

        Dim lstNpgObj As New List(Of pinfNpgFields)
        Dim lstNpgFDW As New List(Of pinfNpgFields)
        Dim lstNpgMap As New List(Of pinfNpgFields)

        Dim strTmp As String = ""

        Dim strAfterHost As New List(Of String)
        Dim intLoop As Integer = 0
        Dim intLoop02 As Integer = 0
        Dim intLoop03 As Integer = 0

        Dim intCntTbl As Integer
        Dim intCntFDW As Integer
        Dim intCntView As Integer

        Dim bolSkip As Boolean

        Dim strLimit As String = ""
        Dim strErrList As New List(Of String)

        ' Read once, so the mode cannot change during the run.
        Dim bolSQL_Exec As Boolean = chkExecuteSQL.Checked
        Dim intErr As Integer = 0
        Dim strOption() As String = Nothing

        Dim strOwner As String = ""
        Dim strSuper As String = ""
        Dim strSuperList As New List(Of String)

        Dim NpgCmd As New NpgsqlCommand
        Dim NpgData As NpgsqlDataReader = Nothing
        Dim strSQL As String = ""

        Try

            NpgCmd.Connection = mNpgConn

            strSQL = " SELECT"
            strSQL = strSQL & "  datname"
            strSQL = strSQL & " ,pg_catalog.pg_get_userbyid(datdba) AS owner "
            strSQL = strSQL & " FROM pg_database"
            strSQL = strSQL & " WHERE datname = @datname "

            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgCmd.Parameters.AddWithValue("datname", txtNpgSQLDbName.Text.Trim)
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                strOwner = txtNpgSQLUserName.Text.Trim
            Else
                NpgData.Read()
                strOwner = pIn2String(NpgData("owner"), False, "", False)
            End If

            NpgData.Close()
            NpgCmd.Parameters.Clear()

            '------------------------------------------------------------
            'Super User リスト
            '------------------------------------------------------------
            strSuperList.Add(strOwner)

            ' strSuperList starts with the database owner and gets every other superuser,
            ' lowercased, from this query; each name receives a user mapping in step 2.2.
            strSQL = " SELECT"
            strSQL = strSQL & "  rolname "
            strSQL = strSQL & " FROM pg_roles "
            strSQL = strSQL & " WHERE rolsuper = true"
            strSQL = strSQL & " AND   rolname <> @owner "

            NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
            NpgCmd.Parameters.AddWithValue("owner", strOwner)
            NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

            If NpgData.HasRows = False Then
                ' With no other superuser the reader is closed and the list holds only the owner.
                GoTo Skip
            End If

            While NpgData.Read()
                strSuper = pIn2String(NpgData("rolname"), False, "", False).ToLower()
                strSuperList.Add(strSuper)
            End While
Skip:
            NpgData.Close()
            NpgCmd.Parameters.Clear()

            '============================================================
            'オブジェクトを集計
            '============================================================
            '------------------------------------------------------------
            '対象外除外
            '------------------------------------------------------------
            Dim objSvr = infObj.
              Where(Function(x) Not String.IsNullOrEmpty(x.strHostName) AndAlso
                                Not String.IsNullOrEmpty(x.strSchemaName)).
              GroupBy(
                  Function(x) New With {
                      Key .Host = x.strHostName.Trim.ToLowerInvariant(),
                      Key .Schema = x.strSchemaName.Trim.ToLowerInvariant()
                  }).
              Select(Function(g) g.Key).
              ToList()

            '==============================================================
            '外部サーバー作成用データの作成
            '==============================================================
            '------------------------------------------------------------
            '外部サーバーデータの作成
            '------------------------------------------------------------
            For intLoop = 0 To objSvr.Count - 1
                ' For each server and schema pair: unnest gives one row per server option per
                ' foreign table, and the first option starting with "dbname=" produces one
                ' lstNpgFDW entry before Exit While, so a server used by two schemas yields two
                ' entries. The server name parameter is the lowercased key.
                strSQL = " SELECT"
                strSQL = strSQL & "  ft.ftrelid::regclass AS foreign_table"
                strSQL = strSQL & " ,fs.srvname"
                strSQL = strSQL & " ,unnest(fs.srvoptions) AS option"
                strSQL = strSQL & " FROM pg_foreign_table as ft"
                strSQL = strSQL & " INNER JOIN pg_foreign_server as fs"
                strSQL = strSQL & vbTab & "ON ft.ftserver = fs.oid"
                strSQL = strSQL & " WHERE fs.srvname = @srvname "

                NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
                NpgCmd.Parameters.AddWithValue("srvname", objSvr(intLoop).Host)
                NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

                If NpgData.HasRows = False Then
                    GoTo NextMapping
                End If

                While NpgData.Read()
                    strTmp = pIn2String(NpgData("option"), False, "", False).ToLower

                    If strTmp.StartsWith("dbname=") = False Then
                        Continue While
                    End If

                    ' The whole option was lowercased, so "dbname=Sales" gives the database
                    ' "sales".
                    strTmp = strTmp.Replace("dbname=", "")

                    infNpgSrc.strDbName = strTmp
                    infNpgSrc.strHostName = objSvr(intLoop).Host
                    infNpgSrc.strSchemaName = objSvr(intLoop).Schema
                    infNpgSrc.strDbOwner = strOwner

                    lstNpgFDW.Add(infNpgSrc)

                    Exit While
                End While
NextMapping:
                NpgData.Close()
                NpgCmd.Parameters.Clear()

                '------------------------------------------------------------
                'マッピング
                '------------------------------------------------------------
                strSQL = "SELECT"
                ' Reads all user mappings of the server; usename is the local role and umoptions
                ' holds the remote user and password.
                strSQL = strSQL & "  * FROM pg_user_mappings "
                strSQL = strSQL & " WHERE srvname = @srvname "

                NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
                NpgCmd.Parameters.AddWithValue("srvname", objSvr(intLoop).Host)
                NpgData = NpgCmd.ExecuteReader(CommandBehavior.[Default])

                If NpgData.HasRows = False Then
                    GoTo NextHostReDate
                End If

                infNpgSrc = pNPG_iniFields()

                ' With several mapping rows, later rows overwrite the user and password set by
                ' earlier ones. The entry is kept only when both values end up non-empty.
                ' A login that is not a superuser reads NULL options for other users' mappings.
                While NpgData.Read()
                    infNpgSrc.strFDW_MAP_ServerName = objSvr(intLoop).Host
                    infNpgSrc.strFDW_MAP_UserName = pIn2String(NpgData("usename"), False, "", False)
                    infNpgSrc.strDbOwner = strOwner

                    If IsDBNull(NpgData("umoptions")) Then
                        Continue While
                    End If

                    ' Each option is key=value; "user=app" gives "app". Only options that start
                    ' with exactly "user=" or "password=" are taken.
                    strOption = CType(NpgData("umoptions"), String())

                    For intLoop03 = 0 To strOption.Length - 1
                        strTmp = strOption(intLoop03)
                        If strTmp.StartsWith("user=") Then
                            infNpgSrc.strFDW_OPT_umUserName = strTmp.Replace("user=", "")
                        ElseIf strTmp.StartsWith("password=") Then
                            infNpgSrc.strFDW_OPT_umPassword = strTmp.Replace("password=", "")
                        End If
                    Next
                End While

                If infNpgSrc.strFDW_OPT_umUserName.Length > 0 And infNpgSrc.strFDW_OPT_umPassword.Length > 0 Then
                    lstNpgMap.Add(infNpgSrc)
                End If
NextHostReDate:
                NpgData.Close()
                NpgCmd.Parameters.Clear()
            Next

            ' Script header; lines starting with "--" are written to the file but skipped when
            ' executing.
            strSQLs.Add("--")
            strSQLs.Add("-- Server Name    : " & txtNpgSQLHostName.Text.Trim)
            strSQLs.Add("-- DataBase Name  : " & txtNpgSQLDbName.Text.Trim)
            strSQLs.Add("-- DataBase Owner : " & strOwner)
            strSQLs.Add("-- User Name      : " & txtNpgSQLUserName.Text.Trim)
            strSQLs.Add("--")

            '============================================================
            'オブジェクト出力用SQL定義
            '============================================================
            '************************************************************

            '------------------------------------------------------------
            '1.外部サーバーを削除する.
            '------------------------------------------------------------
            strTmp = "-- 1.Objectを削除する.    : " & pAddLeftSpace(infObj.Count, 3) & " 件 "
            ' Step 1 counts every collected object in its header but emits only foreign table
            ' drops; views and materialized views are counted for the view step. CASCADE also
            ' removes dependent views, which step 4 recreates.
            Call AddLog(strTmp, False)
            strSQLs.Add(strTmp)

            For intLoop = 0 To infObj.Count - 1
                '------------------------------------------------------------
                'オブジェクトの出力順
                '------------------------------------------------------------
                infNpgSrc = infObj.Item(intLoop)

                Select Case infNpgSrc.strRelkind
                    Case mstrFTABLE
                        ' Trailing line breaks stay in the file and are flattened when executed.
                        strTmp = "DROP FOREIGN TABLE IF EXISTS " & infNpgSrc.strSchemaName & "." & infNpgSrc.strTableName & " CASCADE;" & vbCrLf
                        intCntTbl = intCntTbl + 1
                    Case mstrVIEW
                        strTmp = ""
                        intCntView = intCntView + 1
                    Case mstrMVIEW
                        strTmp = ""
                        intCntView = intCntView + 1
                    Case Else
                        strTmp = ""
                End Select

                If strTmp.Length = 0 Then Continue For

                infNpgSrc.strDbOwner = strOwner
                strSQLs.Add(strTmp)

            Next

            '------------------------------------------------------------
            '2.1.外部サーバーを定義
            '------------------------------------------------------------
            strTmp = "-- 2.1.外部サーバーを定義 : " & pAddLeftSpace(lstNpgFDW.Count, 3) & " 件"
            Call AddLog(strTmp, False)
            strTmp = "-- [CASCADE] 指定しているので、関連する VIEW も削除されます."
            Call AddLog(strTmp, False)
            strSQLs.Add("")
            strSQLs.Add(strTmp)
            For intLoop = 0 To lstNpgFDW.Count - 1
                infNpgSrc = lstNpgFDW(intLoop)
                bolSkip = False

                If strAfterHost.Count = 0 Then
                    bolSkip = False
                Else
                    For intLoop02 = 0 To strAfterHost.Count - 1
                        If infNpgSrc.strHostName = strAfterHost(intLoop02) Then
                            bolSkip = True
                            Exit For
                        End If
                    Next
                End If

                If bolSkip Then
                    GoTo NextFDWrebild
                End If

                strSQLs.Add("")
                strTmp = "DROP SERVER IF EXISTS " & infNpgSrc.strHostName & " CASCADE;" & vbCrLf
                strSQLs.Add(strTmp)
                strTmp = "CREATE SERVER " & infNpgSrc.strHostName & " FOREIGN DATA WRAPPER " & vbCrLf
                strTmp = strTmp & "postgres_fdw OPTIONS (host '127.0.0.1', dbname '" & infNpgSrc.strDbName.Replace("'", "''") & "', port '5432');" & vbCrLf
                strSQLs.Add(strTmp)

                strAfterHost.Add(infNpgSrc.strHostName)
NextFDWrebild:

            Next

            '------------------------------------------------------------
            '2.2.ユーザーマップを定義
            '------------------------------------------------------------
            strTmp = "-- 2.2.マッピングの作成   : " & pAddLeftSpace(lstNpgMap.Count, 3) & " 件"
            Call AddLog(strTmp, False)
            strSQLs.Add("")
            strSQLs.Add(strTmp)
            '対象外処理
            strAfterHost.Clear()

            ' Step 2.2: one block per distinct server among the kept mappings, with a CREATE USER
            ' MAPPING for each name in strSuperList using the remote user and password found
            ' earlier; quotes in those values are doubled. Example: owner dbowner and superuser
            ' postgres give two mappings per server.
            For intLoop = 0 To lstNpgMap.Count - 1
                infNpgSrc = lstNpgMap(intLoop)
                bolSkip = False

                If strAfterHost.Count = 0 Then
                    bolSkip = False
                Else
                    For intLoop02 = 0 To strAfterHost.Count - 1
                        If infNpgSrc.strFDW_MAP_ServerName = strAfterHost(intLoop02) Then
                            bolSkip = True
                            Exit For
                        End If
                    Next
                End If

                If bolSkip Then
                    GoTo NextMapRebild
                End If

                strSQLs.Add("")
                strSQLs.Add("-- MAPPING は、データベースの所有者(Owner)および利用できるSuperUser分作成する必要があります.")
                strSQLs.Add("-- pgAdmin4 なので、データベースユーザー以外で接続したとき、MAPPINGが存在しないとエラーになります.")
                strSQLs.Add("")

                For intLoop03 = 0 To strSuperList.Count - 1
                    strTmp = " CREATE USER MAPPING FOR " & strSuperList(intLoop03) & vbCrLf
                    strTmp = strTmp & " SERVER  " & infNpgSrc.strFDW_MAP_ServerName & vbCrLf
                    strTmp = strTmp & " OPTIONS (user '" & infNpgSrc.strFDW_OPT_umUserName.Replace("'", "''") & "', password '" & infNpgSrc.strFDW_OPT_umPassword.Replace("'", "''") & "');" & vbCrLf
                    strSQLs.Add(strTmp)
                    strSQLs.Add("")
                Next

                strAfterHost.Add(infNpgSrc.strFDW_MAP_ServerName)
NextMapRebild:
            Next

            '------------------------------------------------------------
            '3.FDWの、CREATE構文の作成
            '------------------------------------------------------------
            strTmp = "-- Rebild Server          : " & pAddLeftSpace(intCntTbl, 3) & " 件"
            ' The header shows the number of foreign tables dropped in step 1, while one IMPORT
            ' statement is written per lstNpgFDW entry.
            Call AddLog(strTmp, False)
            strSQLs.Add("")
            strSQLs.Add(strTmp)
            strSQLs.Add("-- 　外部(FDW)テーブルは、この時点で作成されます.")
            ' Step 3: for each server and schema pair, looks up the matching count row in
            ' infFDWSv. Equal counts give an unrestricted import; otherwise every collected
            ' foreign table of that server and schema goes into LIMIT TO. The remote schema is
            ' always public and the target is the local schema. Example: server s1, schema ext, 10
            ' remote tables and foreign tables a, b, c give "IMPORT FOREIGN SCHEMA public LIMIT TO
            ' ( a,b,c ) FROM SERVER s1 INTO ext;" with a "-- LIMIT = 3" line before it.
            For intLoop = 0 To lstNpgFDW.Count - 1
                infNpgSrc = lstNpgFDW(intLoop)
                strLimit = ""
                intCntFDW = 0

                '件数が、すべてと同じ場合除外
                For intLoop02 = 0 To infFDWSv.Count - 1
                    infFDW = infFDWSv(intLoop02)
                    infFDW.strDbOwner = strOwner
                    If infNpgSrc.strHostName <> infFDW.strServer Then Continue For
                    If infNpgSrc.strSchemaName <> infFDW.strSchemaName Then Continue For

                    ' A whole-schema row clears strLimit, giving an unrestricted import for this
                    ' pair.
                    If infFDW.intCountTableAll = infFDW.intCountFDW Then
                        strLimit = ""
                        Continue For
                    End If

                    For intLoop03 = 0 To infObj.Count - 1
                        infMatch = infObj.Item(intLoop03)
                        If infMatch.strRelkind <> mstrFTABLE Then
                            Continue For
                        End If

                        If infMatch.strHostName <> infFDW.strServer Then
                            Continue For
                        End If

                        If infMatch.strSchemaName <> infFDW.strSchemaName Then
                            Continue For
                        End If

                        intCntFDW = intCntFDW + 1
                        If strLimit.Length = 0 Then
                            strLimit = infMatch.strTableName
                        Else
                            strLimit = strLimit & "," & infMatch.strTableName
                        End If
                    Next
                Next

                strSQLs.Add("")
                ' The LIMIT comment is added only for a restricted import.
                If strLimit.Length = 0 Then
                    strTmp = ""
                Else
                    strTmp = "-- LIMIT = " & intCntFDW.ToString & " テーブル" & vbCrLf
                    strSQLs.Add(strTmp)
                End If

                strTmp = "IMPORT FOREIGN SCHEMA public" & vbCrLf

                If strLimit.Length = 0 Then
                Else
                    strTmp = strTmp & " LIMIT TO ( " & strLimit & " ) " & vbCrLf
                End If

                strTmp = strTmp & " FROM SERVER " & infNpgSrc.strHostName & vbCrLf
                strTmp = strTmp & " INTO " & infNpgSrc.strSchemaName & ";" & vbCrLf

                strSQLs.Add(strTmp)
            Next

            '------------------------------------------------------------
            '4.VIEWの作成
            '------------------------------------------------------------
            strTmp = "-- Create VIEW            : " & pAddLeftSpace(intCntView, 3) & " 件"
            Call AddLog(strTmp, False)
            strSQLs.Add("")
            strSQLs.Add(strTmp)
            strSQLs.Add("")
            ' Step 4: CREATE VIEW or CREATE MATERIALIZED VIEW in collection order, each from
            ' strDDL. The "-- n" line uses the 1-based position in infObj, so the numbers skip
            ' foreign tables, and a note marks views rewritten to SELECT *.
            For intLoop = 0 To infObj.Count - 1
                '------------------------------------------------------------
                'オブジェクトの出力順
                '------------------------------------------------------------
                infNpgSrc = infObj.Item(intLoop)

                Select Case infNpgSrc.strRelkind
                    Case mstrFTABLE
                        strTmp = ""
                    Case mstrVIEW
                        strTmp = "CREATE VIEW " & infNpgSrc.strSchemaName & "." & infNpgSrc.strTableName & " As" & vbCrLf
                        strTmp = strTmp & " " & infNpgSrc.strDDL
                    Case mstrMVIEW
                        strTmp = "CREATE MATERIALIZED VIEW " & infNpgSrc.strSchemaName & "." & infNpgSrc.strTableName & " As" & vbCrLf
                        strTmp = strTmp & " " & infNpgSrc.strDDL
                    Case Else
                        strTmp = ""
                End Select

                If strTmp.Length = 0 Then Continue For

                strSQLs.Add("-- " & (intLoop + 1).ToString)

                If infNpgSrc.bolViewTableOne = False Then
                Else
                    strSQLs.Add("-- 単一テーブルのため、SELECT * FROM に変更しました.")
                End If

                strSQLs.Add("")
                strSQLs.Add(strTmp)
                strSQLs.Add("")
            Next

            '------------------------------------------------------------
            '5.すべて書き込み
            '------------------------------------------------------------
            strSQLs.Add("")
            If strSQLs.Count = 0 Then Exit Try

            ' Footer with application name, version and generation time, all as comment lines.
            strSQLs.Add("--")
            strSQLs.Add("-- Applicaton    : " & pGetAppExeName())
            strSQLs.Add("-- Version       : " & pGetAppVersion(True))
            strSQLs.Add("-- DATE          : " & Now.ToString("yyyy/MM/dd HH:mm:ss"))
            strSQLs.Add("--")

            ' The script file is written before any statement runs, so it exists even if execution
            ' stops partway.
            Call PutSQLStringToFile(strSQLs)

            If bolSQL_Exec Then
                ' Each list element runs as one statement on the shared connection without a
                ' transaction, so each succeeds or fails on its own and a failure moves on to the
                ' next element. In the log and the error list, password values are masked:
                ' "password 'a''b'" becomes "password '****'", the regex accepting doubled quotes.
                For intLoop = 0 To strSQLs.Count - 1
                    strSQL = strSQLs.Item(intLoop)

                    If strSQL.Trim.Length = 0 Then Continue For
                    If strSQL.Trim.StartsWith("--") Then Continue For

                    Try
                        Call AddLog("Execute : " & intLoop.ToString("000") & vbCrLf & Regex.Replace(strSQL.Replace(vbCrLf, " "), "password '(?:[^']|'')*'", "password '****'"), False)

                        NpgCmd.CommandText = strSQL.Replace(vbCrLf, " ").Replace(vbTab, " ")
                        NpgCmd.ExecuteNonQuery()

                        ' pSleepDoEvents(1000) follows each successful statement.
                        pSleepDoEvents(1000)
                    Catch ex As Exception
                        Call AddLog("Error   : " & ex.Message, False, True)

                        strTmp = " Rebuild Error : " & ex.Message
                        strErrList.Add(strTmp)

                        strTmp = " -> SQL        : " & Regex.Replace(strSQL, "password '(?:[^']|'')*'", "password '****'")
                        strErrList.Add(strTmp)
                    End Try
                Next
            End If

            '==============================================================
            '再作成の検証
            '==============================================================
            If mbolDebugMode = False And bolSQL_Exec = False Then GoTo SQL_OK

            ' A script-only run stops here: debug mode logs a note, otherwise the note is skipped.
            ' After execution the objects are collected again and compared.
            If bolSQL_Exec = False Then
                Call AddLog("", False)
                Call AddLog("[INFO]  : SQL文のみ作成をしました.", False)
                Call AddLog("----#----#----#----#----#----#----#----#----#----#", False)
                GoTo SQL_OK
            End If

            ' The new collection fills lstNpgObj and appends fresh server rows to infFDWSv; it
            ' also redraws lstObject and resets mbolSomeTable.
            pRetVal = NPGGetFDWobject(lstNpgObj, infFDWSv)

            If pRetVal = eRetCode.failed Then
                Call AddLog("再作成に失敗しました.FDW.のオブジェクトが正しくありません.", False, True)
                Call AddLog("----#----#----#----#----#----#----#----#----#----#", False)
            Else
                ' A difference in object count is counted as one error.
                If infObj.Count <> lstNpgObj.Count Then
                    strMsg = "作成前と作成後で、Objectの件数が一致しません.From : " & infObj.Count.ToString & " - To : " & lstNpgObj.Count.ToString
                    Call AddLog(strMsg, False, True)
                    Call AddLog("----#----#----#----#----#----#----#----#----#----#", False)
                    strErrList.Add(strMsg)
                    intErr = intErr + 1
                End If

                ' Each original object must find a recollected object with the same strMatchData;
                ' the search runs backwards and stops at the first hit. Example: 5 objects before
                ' and after, with one view whose definition text changed, give intErr 1.
                For intLoop = 0 To infObj.Count - 1
                    infNpgSrc = infObj.Item(intLoop)
                    For intLoop02 = lstNpgObj.Count - 1 To 0 Step -1
                        infMatch = lstNpgObj(intLoop02)
                        If infNpgSrc.strMatchData <> infMatch.strMatchData Then Continue For
                        infNpgSrc.bolMatch = True
                        Exit For
                    Next

                    If infNpgSrc.bolMatch = False Then
                        strMsg = "UnMatch : " & infNpgSrc.strMatchData
                        Call AddLog(strMsg, False, True)

                        strErrList.Add(strMsg)
                        intErr = intErr + 1
                    Else
                        infObj.Item(intLoop) = infNpgSrc
                    End If
                Next
            End If

            If intErr = 0 Then
                strMsg = "再構築が成功しました.(完全一致)"
                Call AddLog(strMsg, False)
            Else
                strMsg = "再構築による、不一致が " & intErr.ToString & " 件 ありました."
                Call AddLog(strMsg, False, True)

                strErrList.Add(strMsg)
            End If

SQL_OK:
            ' Reached both after a script-only run and after execution with verification, so ok
            ' does not mean every statement succeeded.
            NPGRebildFDWobject = eRetCode.ok
        Catch ex As Exception
            strMsg = "NPGRebildFDWobject.でエラーがありました."
            strMsg = strMsg & vbCrLf & " " & ex.Message

            If Me.mbolAutoRun = False Then
                MessageBox.Show(Me, strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            Call AddLog(strMsg.Replace(vbCrLf, ""), True, True)
            Call AddLog(strNpgHost & " : " & strNpgDbName, False)

            ' The exception text is also kept for the error log file.
            strErrList.Add(strMsg.Replace(vbCrLf, ""))
        Finally
            NpgCmd.Dispose()
        End Try

        If strErrList.Count = 0 Then GoTo skip_ErrorLog

        ' strErrList holds execution errors, verification mismatches and any exception; the file
        ' is written only when it has entries.
        Call pLogPutToFile(strErrList, "NPGRebildFDWobject", True)

skip_ErrorLog:

        ' After every rebuild attempt, files older than 90 days, per the status text and the -90
        ' argument, are pruned from the log, error log and SQL folders.
        lblMessageStatus.Text = " ログファイルを削除中です...(90日以前)"

        Call pLogFileDel("", pGetFolderAppPathLog(), -90)
        Call pLogFileDel("", pGetFolderAppPathLogErr(), -90)
        Call pLogFileDel("", pAdd_PathFileNet(pGetAppPath, "SQL"), -90)

        lblMessageStatus.Visible = False
        Me.objProgressBar.Visible = False
    End Function

    ''' <summary>
    ''' Writes the script lines to the SQL folder under the application path, creating it if needed,
    ''' in Shift-JIS; an element containing line breaks spans several lines. The file name is
    ''' "SQL_", the lowercased executable name without ".exe", "_", a 14-digit timestamp and ".txt",
    ''' so App.exe gives "SQL_app_" plus the timestamp. A second write within the same second
    ''' replaces the file, and a write failure is logged and the writer closed.
    ''' </summary>
    Public Sub PutSQLStringToFile(ByVal strSQL As List(Of String))
        Dim strOutLogPath As String = pAdd_PathFileNet(pGetAppPath, "SQL")
        Dim strAppLogFile As String = "SQL_" & pGetAppExeName.ToLower.Replace(".exe", "") _
                                    & "_" & Now.ToString("yyyyMMddHHmmss") & ".txt"

        Dim strOutLogFile As String = ""
        Dim intLoop As Integer = 0
        Dim objW As System.IO.StreamWriter = Nothing

        Call pCreateFolder(strOutLogPath)

        strOutLogFile = pAdd_PathFileNet(strOutLogPath, strAppLogFile)
        Try
            '書き込みファイルオープン,
            objW = New System.IO.StreamWriter(strOutLogFile, False, System.Text.Encoding.GetEncoding("Shift-JIS"))

            For intLoop = 0 To strSQL.Count - 1
                objW.WriteLine(strSQL.Item(intLoop))
            Next
            objW.Close()

        Catch ex As Exception
            Call AddLog("PutSQLStringToFile.でエラーがありました. " & ex.Message, False, True)
            If objW IsNot Nothing Then objW.Close()
        End Try
    End Sub
End Class
