Option Strict Off
Option Explicit On

Imports Npgsql

' The window and its files are shared by every test, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared test steps: the program's folders, the test login (made by tests/run.sh), the seed
''' databases, and the window with its message boxes answered by a timer.
''' </summary>
Module TestHelper
    ''' <summary>
    ''' These same values log in to PostgreSQL for seeding, and they also fill every row made by
    ''' DbListEntry.
    ''' </summary>
    Public Const HOST As String = "127.0.0.1"
    Public Const USER As String = "dormetest"
    Public Const PASSWORD As String = "dormetest"

    ''' <summary>
    ''' Read once when the module loads, so every test uses the same folder.
    ''' </summary>
    Public ReadOnly AppPath As String = dormeTec.pGetAppPath()

    Public Function AppFile(ByVal ParamArray strParts() As String) As String
        ' AppPath always comes first, so AppFile("Setting", "x.ini") gives AppPath\Setting\x.ini.
        Return Path.Combine({AppPath}.Concat(strParts).ToArray())
    End Function

    Public Function ReadSjis(ByVal strFile As String) As String
        Return File.ReadAllText(strFile, System.Text.Encoding.GetEncoding("Shift-JIS"))
    End Function

    Public Sub WriteSjis(ByVal strFile As String, ByVal strText As String)
        ' The folder may have been removed by ResetAppFolders, so it is created before writing.
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText, System.Text.Encoding.GetEncoding("Shift-JIS"))
    End Sub

    ''' <summary>Removes what earlier runs left in the program's folder.</summary>
    Public Sub ResetAppFolders()
        For Each strName As String In {"Setting", "Log", "LogErr", "SQL"}
            If Directory.Exists(AppFile(strName)) Then Directory.Delete(AppFile(strName), True)
        Next
        ' File.Delete does not throw when the file is missing, so a clean folder is fine here.
        File.Delete(AppFile("Debug.txt"))
    End Sub

    Public Function DbListEntry(ByVal strDb As String) As String
        ' For "postgres", the host is padded to 20 characters, then a tab and the user, a tab and
        ' 10 spaces before the name, a tab and 100 spaces before the password, and a tab and 100
        ' spaces before the port.
        Return HOST.PadRight(20) & vbTab & USER & vbTab & Space(10) & strDb & vbTab & Space(100) & PASSWORD & vbTab & Space(100) & "5432"
    End Function

    Public Sub WriteDbList(ByVal ParamArray strDbs() As String)
        ' The header line comes first, then one row per name, each ending in CRLF; with no names
        ' the file is the header and an empty line.
        WriteSjis(AppFile("Setting", "DbListPostgreSQL.ini"), "#header" & vbCrLf & String.Join(vbCrLf, strDbs.Select(AddressOf DbListEntry)) & vbCrLf)
    End Sub

    '------------------------------------------------------------
    ' PostgreSQL
    '------------------------------------------------------------
    Public Function OpenDb(ByVal strDb As String) As NpgsqlConnection
        ' The port is always 5432 here, whatever the window's port field says.
        Dim conn As New NpgsqlConnection("Host=" & HOST & ";Port=5432;Username=" & USER & ";Password=" & PASSWORD & ";Database=" & strDb)
        conn.Open()
        Return conn
    End Function

    Public Function Query(ByVal strDb As String, ByVal strSQL As String) As Object
        Using conn = OpenDb(strDb), cmd As New NpgsqlCommand(strSQL, conn)
            ' Both the command and the connection are disposed on return; for multi-statement text
            ' the result is the first value returned, and it is Nothing when no row comes back.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A remote database with three tables, and fdw_local with a server pointing at it, a user
    ''' mapping, the imported tables, a view over one foreign table and a view joining two, all
    ''' owned by strOwner.
    ''' </summary>
    Public Sub Seed(ByVal strImport As String, Optional ByVal strExtra As String = "", Optional ByVal strOwner As String = USER)
        ' Pooled idle connections would keep fdw_local in use, so they are cleared before the
        ' drops, and WITH (FORCE) ends any other sessions.
        NpgsqlConnection.ClearAllPools()
        Query("postgres", "DROP DATABASE IF EXISTS fdw_local WITH (FORCE)")
        Query("postgres", "DROP DATABASE IF EXISTS fdw_remote WITH (FORCE)")
        Query("postgres", "CREATE DATABASE fdw_remote")
        ' Only fdw_local gets the chosen owner; fdw_remote belongs to the login that runs the
        ' seed.
        Query("postgres", "CREATE DATABASE fdw_local OWNER " & strOwner)
        Query("fdw_remote", "CREATE TABLE fdw_goods (id int PRIMARY KEY, name text);" &
                            "CREATE TABLE fdw_orders (id int, goods_id int, qty int);" &
                            "CREATE TABLE fdw_stock (goods_id int, amount int);" &
                            "INSERT INTO fdw_goods VALUES (1, 'pen'), (2, 'ink');" &
                            "INSERT INTO fdw_orders VALUES (1, 1, 5);")
        ' The extension is created and the wrapper granted as the seed login, then SET ROLE makes
        ' strOwner the owner of the server, mapping, imported tables, views and strExtra, and also
        ' the CURRENT_USER that the mapping is for.
        Query("fdw_local", "CREATE EXTENSION postgres_fdw;" &
                           "GRANT USAGE ON FOREIGN DATA WRAPPER postgres_fdw TO " & strOwner & ";" &
                           "SET ROLE " & strOwner & ";" &
                           "CREATE SERVER fdw_srv FOREIGN DATA WRAPPER postgres_fdw OPTIONS (host '127.0.0.1', dbname 'fdw_remote', port '5432');" &
                           "CREATE USER MAPPING FOR CURRENT_USER SERVER fdw_srv OPTIONS (user '" & USER & "', password '" & PASSWORD & "');" &
                           "IMPORT FOREIGN SCHEMA public " & strImport & " FROM SERVER fdw_srv INTO public;" &
                           "CREATE VIEW v_goods AS SELECT * FROM fdw_goods;" &
                           "CREATE VIEW v_goods_orders AS SELECT g.name, o.qty FROM fdw_goods g JOIN fdw_orders o ON o.goods_id = g.id;" &
                           strExtra)
    End Sub

    ''' <summary>
    ''' Passed as strImport so that fdw_stock is left unimported.
    ''' </summary>
    Public Const IMPORT_TWO As String = "LIMIT TO (fdw_goods, fdw_orders)"

    '------------------------------------------------------------
    ' The window
    '------------------------------------------------------------
    Public Function OpenForm() As dormeTec.frmMain
        Dim objForm As New dormeTec.frmMain
        ' Show raises the form's Load, which must have filled the fields before callers read them.
        objForm.Show()
        dormeTec.pSleepDoEvents(300)
        Return objForm
    End Function

    Public Sub Connect(ByVal objForm As dormeTec.frmMain, _
                       Optional ByVal strDb As String = "fdw_local", _
                       Optional ByVal strHost As String = HOST, _
                       Optional ByVal strPassword As String = PASSWORD, _
                       Optional ByVal strUser As String = USER, _
                       Optional ByVal strPort As String = "5432")
        objForm.txtNpgSQLHostName.Text = strHost
        objForm.txtNpgSQLPort.Text = strPort
        objForm.txtNpgSQLUserName.Text = strUser
        objForm.txtNpgSQLPassword.Text = strPassword
        objForm.txtNpgSQLDbName.Text = strDb
        ' Same path as a person typing the five fields and pressing connect.
        objForm.cmdPostgreSQLConnect.PerformClick()
    End Sub

    Public Function LogText(ByVal objForm As dormeTec.frmMain) As String
        ' Log lines are joined with LF so tests can search them as one string.
        Return String.Join(vbLf, objForm.lstLog.Items.Cast(Of Object))
    End Function

    ''' <summary>
    ''' Answers every message box that opens over the window with the given result,
    ''' so nothing waits for a person. Count is the number of boxes answered so far.
    ''' </summary>
    Public Class DialogAnswer
        Implements IDisposable
        Private WithEvents mTimer As New Timer With {.Interval = 100}
        Private mAnswer As DialogResult
        Public Count As Integer

        Public Sub New(ByVal answer As DialogResult)
            mAnswer = answer
            mTimer.Start()
        End Sub

        Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
            ' Taken as a list first, because setting DialogResult can close a form while the loop
            ' runs.
            For Each objForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                If TypeOf objForm Is dormeTec.frmMain Then Continue For
                Count += 1
                ' Setting DialogResult on a modal box closes it with that result, as if a button
                ' had been pressed.
                objForm.DialogResult = mAnswer
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing stops the timer, so boxes opened after the Using block are no longer
            ' answered.
            mTimer.Dispose()
        End Sub
    End Class
End Module
