Option Strict Off
Option Explicit On

''' <summary>再構築: collecting the FDW objects, the script, its execution and verification.</summary>
Public Class RebuildTests
    Public Sub New()
        ResetAppFolders()
    End Sub

    ''' <summary>
    ''' Returns how many dialogs were answered, so a test can check that exactly one confirmation
    ''' was asked.
    ''' </summary>
    Private Shared Function Rebuild(ByVal objForm As dormeTec.frmMain, ByVal answer As DialogResult) As Integer
        Using objAnswer As New DialogAnswer(answer)
            objForm.cmdRebuild.PerformClick()
            Return objAnswer.Count
        End Using
    End Function

    ''' <summary>Connects, answers Yes to 再構築 and returns the log.</summary>
    Private Shared Function RebuildLog(ByVal bolExecute As Boolean) As String
        Using objForm = OpenForm()
            Connect(objForm)
            objForm.chkExecuteSQL.Checked = bolExecute
            Rebuild(objForm, DialogResult.Yes)
            ' The log text is read before the Using block disposes the form.
            Return LogText(objForm)
        End Using
    End Function

    Private Shared Function Script() As String
        ' Max picks the greatest file name among the matching scripts.
        Return ReadSjis(Directory.GetFiles(AppFile("SQL"), "SQL_dormetec_*.txt").Max())
    End Function

    Private Shared Function TableOid() As Object
        ' The regclass cast resolves the name to its oid. A table that is dropped and created
        ' again gets a new oid, so an unchanged oid shows the table was left alone.
        Return Query("fdw_local", "SELECT 'fdw_goods'::regclass::oid")
    End Function

    <Fact>
    Public Sub ScriptOnly_WritesTheScriptAndLeavesTheDatabase()
        ' fdw_nomap has neither a port option nor a user mapping.
        Seed(IMPORT_TWO, "CREATE SERVER fdw_nomap FOREIGN DATA WRAPPER postgres_fdw OPTIONS (host '127.0.0.1', dbname 'fdw_remote');" &
                         "CREATE FOREIGN TABLE fdw_nomap_stock (goods_id int, amount int) SERVER fdw_nomap;")
        ' Captured before any rebuild, to prove that a script-only run does not touch the
        ' database.
        Dim objOid As Object = TableOid()
        ' Two files on either side of the 90-day limit, at -91 and -89 days.
        Directory.CreateDirectory(AppFile("SQL"))
        File.WriteAllText(AppFile("SQL", "old.txt"), "")
        File.SetLastWriteTime(AppFile("SQL", "old.txt"), Now.AddDays(-91))
        File.WriteAllText(AppFile("SQL", "new.txt"), "")
        File.SetLastWriteTime(AppFile("SQL", "new.txt"), Now.AddDays(-89))

        Using objForm = OpenForm()
            Connect(objForm)
            ' Answering No still counts one dialog, but no script is written.
            Assert.Equal(1, Rebuild(objForm, DialogResult.No))
            Assert.Empty(Directory.GetFiles(AppFile("SQL"), "SQL_*"))

            Assert.Equal(1, Rebuild(objForm, DialogResult.Yes))
            ' Lines are joined with LF so Contains can search the whole list. Columns are padded
            ' to fixed widths and separated by tabs, and a kind with no objects gets a placeholder
            ' line.
            Dim strObjects As String = String.Join(vbLf, objForm.lstObject.Items.Cast(Of Object))
            Assert.Contains("v:VIEW    " & vbTab & "public    " & vbTab & "v_goods_orders", strObjects)
            Assert.Contains("m:MateVIEW" & vbTab & " -- なし", strObjects)
            Assert.Contains("f:ForTABLE" & vbTab & "public    " & vbTab & "fdw_orders", strObjects)
            Assert.Contains("[INFO]  : FDW Server Some Table : fdw_srv [ 3 = 2 ]", LogText(objForm))
        End Using

        Dim strScript As String = Script()
        Assert.Contains("DROP FOREIGN TABLE IF EXISTS public.fdw_goods CASCADE;", strScript)
        Assert.Contains("DROP SERVER IF EXISTS fdw_srv CASCADE;", strScript)
        ' The server options are written out again with port '5432' added.
        Assert.Contains("postgres_fdw OPTIONS (host '127.0.0.1', dbname 'fdw_remote', port '5432');", strScript)
        Assert.Contains(" CREATE USER MAPPING FOR dormetest" & vbCrLf & " SERVER  fdw_srv" & vbCrLf & " OPTIONS (user 'dormetest', password 'dormetest');", strScript)
        Assert.Contains("IMPORT FOREIGN SCHEMA public" & vbCrLf & " LIMIT TO ( fdw_goods,fdw_orders ) " & vbCrLf & " FROM SERVER fdw_srv" & vbCrLf & " INTO public;", strScript)
        Assert.Contains(" LIMIT TO ( fdw_nomap_stock ) " & vbCrLf & " FROM SERVER fdw_nomap", strScript)
        Assert.Contains("CREATE VIEW public.v_goods As" & vbCrLf & "  SELECT * FROM public.fdw_goods;", strScript)
        Assert.Contains("CREATE VIEW public.v_goods_orders As" & vbCrLf & "  SELECT g.name,", strScript)
        ' An unchanged oid shows that the script-only run executed nothing.
        Assert.Equal(objOid, TableOid())

        ' After every rebuild, files older than 90 days leave the SQL folder.
        Assert.False(File.Exists(AppFile("SQL", "old.txt")))
        Assert.True(File.Exists(AppFile("SQL", "new.txt")))
    End Sub

    <Fact>
    Public Sub Execute_RebuildsTheObjectsAndVerifiesAFullMatch()
        Seed(IMPORT_TWO, "CREATE SCHEMA sales;" &
                         "IMPORT FOREIGN SCHEMA public LIMIT TO (fdw_stock) FROM SERVER fdw_srv INTO sales;" &
                         "CREATE VIEW sales.v_stock AS SELECT * FROM sales.fdw_stock;")
        ' The sales objects check that objects outside public are rebuilt in their own schema.
        Dim objOid As Object = TableOid()

        Dim strLog As String = RebuildLog(True)
        Assert.EndsWith("再構築が成功しました.(完全一致)", strLog)
        ' The log shows passwords masked as '****', never the real value.
        Assert.Contains("password '****'", strLog)
        Assert.DoesNotContain("password 'dormetest'", strLog)

        ' A new oid proves that fdw_goods was dropped and imported again.
        Assert.NotEqual(objOid, TableOid())
        Assert.Equal(2L, Query("fdw_local", "SELECT COUNT(*) FROM v_goods"))
        Assert.Equal("pen", Query("fdw_local", "SELECT name FROM v_goods_orders WHERE qty = 5"))
        Assert.Equal(0L, Query("fdw_local", "SELECT COUNT(*) FROM sales.v_stock"))
        ' Passes when LogErr is missing or empty, that is, when no error was logged.
        Assert.False(Directory.Exists(AppFile("LogErr")) AndAlso Directory.GetFiles(AppFile("LogErr")).Any())
    End Sub

    <Fact>
    Public Sub OwnerNotSuperuser_RebuildsASecondTime()
        ' The usual owner of a database: a login that is not a superuser. The first rebuild maps
        ' every superuser too, and the owner reads NULL options for those mappings.
        Query("postgres", "DO $$BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'dormeowner') THEN CREATE ROLE dormeowner LOGIN PASSWORD 'dormeowner'; END IF; END$$")
        Seed(IMPORT_TWO, strOwner:="dormeowner")

        Using objForm = OpenForm()
            Connect(objForm, strPassword:="dormeowner", strUser:="dormeowner")
            objForm.chkExecuteSQL.Checked = True
            Rebuild(objForm, DialogResult.Yes)
            ' A second rebuild, run over what the first one produced, must also end in a full
            ' match.
            Rebuild(objForm, DialogResult.Yes)
            Assert.EndsWith("再構築が成功しました.(完全一致)", LogText(objForm))
        End Using

        Assert.Equal("pen", Query("fdw_local", "SELECT name FROM v_goods_orders WHERE qty = 5"))
    End Sub

    <Fact>
    Public Sub FullServer_ImportsWithoutLimitTo()
        Seed("")

        Assert.Contains("FDW Server All Table  : fdw_srv", RebuildLog(False))

        ' With the whole server in use, the import has no LIMIT TO clause.
        Assert.Contains("IMPORT FOREIGN SCHEMA public" & vbCrLf & " FROM SERVER fdw_srv" & vbCrLf & " INTO public;", Script())
        Assert.DoesNotContain("LIMIT TO", Script())
    End Sub

    <Fact>
    Public Sub FailingStatement_IsLoggedAndTheRunGoesOn()
        ' fdw_alias reads the remote fdw_stock under another name, so the import does not bring
        ' it back and the view over it cannot be created again.
        Seed(IMPORT_TWO, "CREATE FOREIGN TABLE fdw_alias (goods_id int, amount int) SERVER fdw_srv OPTIONS (table_name 'fdw_stock');" &
                         "CREATE VIEW v_alias AS SELECT * FROM fdw_alias;")

        Dim strLog As String = RebuildLog(True)
        Assert.Contains("[ERROR] : Error   : ", strLog)
        Assert.Contains("[ERROR] : UnMatch : v:VIEW" & vbTab & "public" & vbTab & "v_alias", strLog)
        Assert.Contains("[ERROR] : 再構築による、不一致が 3 件 ありました.", strLog)

        ' v_goods_orders is still recreated after the failed statement, so the statements that
        ' follow keep running.
        Assert.Equal(1L, Query("fdw_local", "SELECT COUNT(*) FROM v_goods_orders"))
        ' Exactly one error-log file holds the procedure name and the failing SQL.
        Dim strErr As String = ReadSjis(Directory.GetFiles(AppFile("LogErr")).Single())
        Assert.Contains("NPGRebildFDWobject", strErr)
        Assert.Contains(" -> SQL        : CREATE VIEW public.v_alias As", strErr)
    End Sub

    <Fact>
    Public Sub DebugMode_DumpsTheQueriesAndLogsAScriptOnlyRun()
        Seed(IMPORT_TWO)
        ' An empty Debug.txt is enough, because pGetDebugMode checks only whether the file exists.
        File.WriteAllText(AppFile("Debug.txt"), "")

        Assert.Contains("[INFO]  : SQL文のみ作成をしました.", RebuildLog(False))

        ' The dumps land in Log as prefix plus timestamp plus ".txt", the name pPutStringToFile
        ' builds. Single requires exactly one dump for each query number.
        Assert.Contains("pg_views", ReadSjis(Directory.GetFiles(AppFile("Log"), "sql_NPGGetFDWobject_01_*.txt").Single()))
        Assert.Single(Directory.GetFiles(AppFile("Log"), "sql_NPGGetFDWobject_04_*.txt"))
    End Sub
End Class
