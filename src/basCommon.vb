Option Strict Off
Option Explicit On

Module basCommon

    ''' <summary>
    ''' Result code returned by pIsIpAddress and pNPGDbConnection; ok is the first member, so it has
    ''' the value 0, and a default-initialised eRetCode reads as ok.
    ''' </summary>
    Public Enum eRetCode
        ok
        failed
    End Enum

    ''' <summary>
    ''' Direction flag for pGetSaveFormSetting: eGet reads the saved position back into the form,
    ''' and eSave writes the form's current position out.
    ''' </summary>
    Public Enum eGetSave
        eGet
        eSave
    End Enum

    ''' <summary>
    ''' Module-level, so a single value is shared by every caller for the life of the process; it
    ''' starts as ok.
    ''' </summary>
    Public pRetVal As eRetCode = eRetCode.ok

    ''' <summary>
    ''' HH gives a 24-hour clock. In .NET custom formats the slash is the culture's date separator,
    ''' not a literal character, so the output can differ between machines.
    ''' </summary>
    Public Const pFORMAT_DATE_YMDTIME As String = "yyyy/MM/dd HH:mm:ss"

    '============================================================
    '文字・数値
    '============================================================
    Public Function pIn2String(ByVal objValue As Object, _
                               ByVal bolFlag1 As Boolean, _
                               ByVal strDefault As String, _
                               ByVal bolFlag2 As Boolean _
                               ) As String
        ' Nothing, and DBNull.Value as a data reader returns for SQL NULL, both give strDefault.
        ' Any other value goes through its own ToString, so a Double comes back as
        ' culture-formatted text.
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return strDefault
        Return objValue.ToString
    End Function

    ''' <summary>
    ''' Never throws on bad input: Nothing, DBNull and unparsable text all give 0, so a stored 0
    ''' cannot be told apart from a failed read. Parsing follows the current culture; "5432" gives
    ''' 5432 and "" gives 0.
    ''' </summary>
    Public Function pIn2Number(ByVal objValue As Object) As Double
        Dim dblValue As Double = 0

        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return 0
        If Double.TryParse(objValue.ToString, dblValue) = False Then Return 0
        Return dblValue
    End Function

    ''' <summary>
    ''' Pads to a fixed column width for aligned list lines, so "VIEW" padded to 6 gives "VIEW  ".
    ''' Text longer than intLength is returned whole, not cut, and a Nothing value throws.
    ''' </summary>
    Public Function pAddRightSpace(ByVal objValue As Object, ByVal intLength As Integer) As String
        Return objValue.ToString.PadRight(intLength)
    End Function

    ''' <summary>
    ''' Mirror of pAddRightSpace for right-aligned numbers: 7 padded to 3 gives "  7". Longer text
    ''' is not cut.
    ''' </summary>
    Public Function pAddLeftSpace(ByVal objValue As Object, ByVal intLength As Integer) As String
        Return objValue.ToString.PadLeft(intLength)
    End Function

    ' "port=5432" with "=" gives "5432"; text without the separator gives "".
    Public Function pSeparatorStringTostrSecond(ByVal strIn As String, ByVal strSeparator As String) As String
        ' Only the first occurrence counts, so "a:b:c" split on ":" gives "b:c", and a separator
        ' at the very end gives "".
        Dim intPos As Integer = strIn.IndexOf(strSeparator)

        If intPos = -1 Then Return ""
        Return strIn.Substring(intPos + strSeparator.Length)
    End Function

    ''' <summary>
    ''' The bytes come from the named code page before encoding, so pBase64Decord must be given the
    ''' same encoding name to round-trip. An unknown encoding name throws here.
    ''' </summary>
    Public Function pBase64Encord(ByVal strIn As String, ByVal strEncoding As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.GetEncoding(strEncoding).GetBytes(strIn))
    End Function

    Public Function pBase64Decord(ByVal strIn As String, ByVal strEncoding As String) As String
        ' Invalid Base64 and an unknown encoding name both return "" instead of throwing, so
        ' callers cannot tell an empty original from a failure.
        Try
            Return System.Text.Encoding.GetEncoding(strEncoding).GetString(Convert.FromBase64String(strIn))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' A host name is refused: IPv6 needs a colon, IPv4 four dotted parts ("1" alone would parse).
    Public Function pIsIpAddress(ByVal strIn As String) As eRetCode
        Dim objAddress As System.Net.IPAddress = Nothing

        If System.Net.IPAddress.TryParse(strIn, objAddress) = False Then Return eRetCode.failed
        If strIn.Contains(":") = False And strIn.Split("."c).Length <> 4 Then Return eRetCode.failed
        Return eRetCode.ok
    End Function

    '============================================================
    'アプリケーション・フォルダー
    '============================================================
    Public Function pGetAppPath() As String
        ' Uses the folder of the assembly holding this module, not the working directory, so
        ' Setting, Log and LogErr sit beside the program wherever it is started from.
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function pGetAppExeName() As String
        Return System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function pGetApp2RouteExecuteName() As String
        ' "dormeTec.exe" gives "dormeTec". This stem starts the day-log names and the form ini
        ' names.
        Return System.IO.Path.GetFileNameWithoutExtension(pGetAppExeName())
    End Function

    Public Function pGetAppVersion(ByVal bolFlag1 As Boolean) As String
        ' Returns all four parts, major.minor.build.revision, whatever the flag is.
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
    End Function

    Public Function pAdd_PathFileNet(ByVal strPath As String, ByVal strFile As String) As String
        ' Path.Combine drops strPath when strFile is itself a rooted path.
        Return System.IO.Path.Combine(strPath, strFile)
    End Function

    Public Function pAdd_PathFile(ByVal strPath As String, ByVal strFile As String) As String
        Return pAdd_PathFileNet(strPath, strFile)
    End Function

    Public Sub pCreateFolder(ByVal strPath As String)
        Try
            ' Any failure, such as a denied permission or an invalid path, is swallowed. The
            ' folder may therefore still be missing afterwards, and the error then appears at the
            ' first write instead.
            If System.IO.Directory.Exists(strPath) = False Then System.IO.Directory.CreateDirectory(strPath)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the subfolder beside the program on every call, so callers of the pGetPathApp and
    ''' pGetFolderAppPath functions can write into the returned path directly.
    ''' </summary>
    Private Function GetAppFolder(ByVal strName As String) As String
        Dim strPath As String = pAdd_PathFileNet(pGetAppPath(), strName)

        Call pCreateFolder(strPath)
        Return strPath
    End Function

    Public Function pGetPathAppSetting() As String
        Return GetAppFolder("Setting")
    End Function

    Public Function pGetPathAppPathSetting() As String
        Return pGetPathAppSetting()
    End Function

    Public Function pGetPathAppLog() As String
        Return GetAppFolder("Log")
    End Function

    Public Function pGetFolderAppPathLog() As String
        Return pGetPathAppLog()
    End Function

    Public Function pGetFolderAppPathLogErr() As String
        Return GetAppFolder("LogErr")
    End Function

    Public Function pGetDebugMode() As Boolean
        ' Debug mode depends only on whether a file named Debug.txt exists beside the program; its
        ' content does not matter. The check runs on each call, so adding or removing the file
        ' takes effect without a restart.
        Return System.IO.File.Exists(pAdd_PathFileNet(pGetAppPath(), "Debug.txt"))
    End Function

    Public Sub pOpenExplorer(ByVal strPath As String)
        ' The folder is created first so the file manager is never given a missing path. A failure
        ' to start the process is swallowed silently.
        Call pCreateFolder(strPath)
        Try
            System.Diagnostics.Process.Start("explorer.exe", strPath)
        Catch ex As Exception

        End Try
    End Sub

    '============================================================
    'ログ
    '============================================================
    Private Sub AppendLinesToFile(ByVal strFile As String, ByVal strLines As IEnumerable(Of String))
        Dim objW As System.IO.StreamWriter = Nothing

        Try
            '書き込みファイルオープン(追記)
            objW = New System.IO.StreamWriter(strFile, True, System.Text.Encoding.GetEncoding("Shift-JIS"))
            For Each strLine As String In strLines
                objW.WriteLine(strLine)
            Next
        Catch ex As Exception

        Finally
            'ファイルクローズ
            If objW IsNot Nothing Then objW.Close()
        End Try
    End Sub

    Private Function GetDayLogFile(ByVal strPath As String) As String
        ' Gives one file per program per folder per day, named "<stem>_<yyyyMMdd>.log", so every
        ' write on the same day appends to it. The date is read at each write, so a run that spans
        ' midnight is split across two files.
        Return pAdd_PathFileNet(strPath, pGetApp2RouteExecuteName() & "_" & Now.ToString("yyyyMMdd") & ".log")
    End Function

    Public Sub pLogListBoxPutToFile(ByVal objList As ListBox, ByVal strName As String, ByVal bolFlag1 As Boolean)
        ' Each item's ToString becomes one line appended to today's Log file, so saving the same
        ' list twice duplicates its lines.
        Call AppendLinesToFile(GetDayLogFile(pGetPathAppLog()), objList.Items.Cast(Of Object).Select(Function(x) x.ToString))
    End Sub

    ' Every caller writes an error list, so the lines go to the error-log folder.
    Public Sub pLogPutToFile(ByVal strLines As List(Of String), ByVal strProcName As String, ByVal bolErrLog As Boolean)
        Dim strOut As New List(Of String)

        ' A header line of "timestamp : procedure name" comes before each block, so blocks
        ' appended through the day can be told apart.
        strOut.Add(Now.ToString(pFORMAT_DATE_YMDTIME) & " : " & strProcName)
        strOut.AddRange(strLines)
        Call AppendLinesToFile(GetDayLogFile(pGetFolderAppPathLogErr()), strOut)
    End Sub

    Public Sub pPutStringToFile(ByVal strText As String, ByVal strPrefix As String, ByVal bolFlag1 As Boolean)
        ' The name has one-second resolution: two calls with the same prefix within the same
        ' second append to one file.
        Dim strFile As String = pAdd_PathFileNet(pGetPathAppLog(), strPrefix & Now.ToString("yyyyMMddHHmmss") & ".txt")

        Call AppendLinesToFile(strFile, {strText})
    End Sub

    ' Deletes every file in the folder last written before Now plus intDays (a negative number).
    Public Sub pLogFileDel(ByVal strPattern As String, ByVal strPath As String, ByVal intDays As Integer)
        ' The cutoff is computed once, before the loop. With intDays = -90, a file last written 91
        ' days ago is deleted and one written 89 days ago is kept.
        Dim datLimit As Date = Now.AddDays(intDays)

        Try
            If System.IO.Directory.Exists(strPath) = False Then Return

            For Each strFile As String In System.IO.Directory.GetFiles(strPath)
                ' Files are compared on last-write time, not creation time. An error on one file
                ' ends the whole loop through the Catch, leaving the remaining files in place.
                If System.IO.File.GetLastWriteTime(strFile) < datLimit Then System.IO.File.Delete(strFile)
            Next
        Catch ex As Exception

        End Try
    End Sub

    '============================================================
    '画面
    '============================================================
    Public Sub pDoevents()
        ' Handles pending window messages so the UI repaints during long work on the UI thread.
        ' Queued input such as clicks is handled too, so event handlers can run inside this call.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub pShowMessageLabel(ByVal objForm As Form, _
                                 ByVal objLabel As Label, _
                                 ByVal bolShow As Boolean, _
                                 ByVal strMsg As String, _
                                 ByVal intNumber1 As Integer _
                                 )
        ' Form.Refresh repaints synchronously, so the message is visible before the caller's long
        ' work continues without pumping messages.
        objLabel.Text = strMsg
        objLabel.Visible = bolShow
        If bolShow Then objLabel.BringToFront()
        objForm.Refresh()
    End Sub

    Public Sub pEnabledCommandBoutton(ByVal objParent As Control, _
                                      ByVal bolEnabled As Boolean, _
                                      ByVal bolFlag1 As Boolean, _
                                      ByVal bolFlag2 As Boolean _
                                      )
        ' The recursion descends into containers such as panels but not into Buttons. Every Button
        ' at any depth gets the same Enabled value, and all other controls are left unchanged.
        For Each objControl As Control In objParent.Controls
            If TypeOf objControl Is Button Then
                objControl.Enabled = bolEnabled
            Else
                Call pEnabledCommandBoutton(objControl, bolEnabled, bolFlag1, bolFlag2)
            End If
        Next
    End Sub

    Public Sub pAddListBoxItem(ByVal strItem As String, _
                               ByVal objList As ListBox, _
                               ByVal bolNoDuplicate As Boolean, _
                               ByVal bolFlag1 As Boolean, _
                               ByVal bolFlag2 As Boolean, _
                               ByVal bolFlag3 As Boolean, _
                               ByVal bolFlag4 As Boolean, _
                               ByVal bolFlag5 As Boolean, _
                               ByVal bolFlag6 As Boolean _
                               )
        ' The duplicate test uses Items.Contains, which compares strings exactly and
        ' case-sensitively, so "Abc" and "abc" are both kept.
        If bolNoDuplicate And objList.Items.Contains(strItem) Then Return

        objList.Items.Add(strItem)
        ' Setting TopIndex to the last index scrolls the newest item into view, and Refresh paints
        ' it at once.
        objList.TopIndex = objList.Items.Count - 1
        objList.Refresh()
    End Sub

    ' The position is kept as "LEFT:" and "TOP:" lines in Setting\<exe>_<form>_Form.ini.
    Public Sub pGetSaveFormSetting(ByVal bolGet As eGetSave, _
                                   ByVal objForm As Form, _
                                   ByVal bolFlag1 As Boolean, _
                                   ByVal bolFlag2 As Boolean, _
                                   ByVal bolPosition As Boolean, _
                                   ByVal bolFlag4 As Boolean, _
                                   ByVal bolFlag5 As Boolean, _
                                   ByVal bolFlag6 As Boolean, _
                                   ByVal bolFlag7 As Boolean, _
                                   ByVal bolFlag8 As Boolean _
                                   )
        ' pGetPathAppSetting creates the Setting folder even when bolPosition is False and nothing
        ' is read or written.
        Dim strFile As String = pAdd_PathFileNet(pGetPathAppSetting(), pGetApp2RouteExecuteName() & "_" & objForm.Name & "_Form.ini")
        Dim strRead() As String = Nothing

        If bolPosition = False Then Return

        Try
            If bolGet = eGetSave.eSave Then
                ' Overwrites the whole file. The order LEFT then TOP is what the read below
                ' depends on.
                System.IO.File.WriteAllLines(strFile, {"LEFT:" & objForm.Left, "TOP:" & objForm.Top}, System.Text.Encoding.GetEncoding("Shift-JIS"))
                Return
            End If

            ' With no saved file, the form keeps the start position set in its designer.
            If System.IO.File.Exists(strFile) = False Then Return

            strRead = System.IO.File.ReadAllLines(strFile, System.Text.Encoding.GetEncoding("Shift-JIS"))
            ' Manual is required; otherwise a Location set before the form is shown is replaced by
            ' the position its StartPosition computes.
            objForm.StartPosition = FormStartPosition.Manual
            objForm.Location = New Point(pIn2Number(pSeparatorStringTostrSecond(strRead(0), ":")), _
                                         pIn2Number(pSeparatorStringTostrSecond(strRead(1), ":")))
        Catch ex As Exception

        End Try
    End Sub

End Module
