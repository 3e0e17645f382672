Option Strict Off
Option Explicit On

Imports Npgsql

Module basNpgSQL

    ''' <summary>
    ''' A value type, so a copy taken from a list or array is independent; changes to it have to be
    ''' written back to take effect.
    ''' </summary>
    Public Structure pinfNpgFields
        Dim strRelkind As String
        Dim strSchemaName As String
        Dim strSchemaOwner As String
        Dim strTableName As String
        Dim strDDL As String
        Dim strDDLorg As String
        Dim strHostName As String
        Dim strDbName As String
        Dim strDbOwner As String
        Dim strMatchData As String
        Dim strFDW_MAP_ServerName As String
        Dim strFDW_MAP_UserName As String
        Dim strFDW_OPT_umUserName As String
        Dim strFDW_OPT_umPassword As String
        Dim bolViewTableOne As Boolean
        Dim bolMatch As Boolean
    End Structure

    ''' <summary>
    ''' lngPort is a Long, but the builder's Port is an Integer, so a value outside the Integer
    ''' range throws on assignment and is reported as a failed connection.
    ''' </summary>
    Public Structure pinfDbSetting
        Dim strHostName As String
        Dim lngPort As Long
        Dim strUserName As String
        Dim strPassword As String
        Dim strDBname As String
    End Structure

    ''' <summary>
    ''' String fields of a New structure start as Nothing. This sets them all to "" and the Booleans
    ''' to False, so callers can concatenate and call string methods without null checks.
    ''' </summary>
    Public Function pNPG_iniFields() As pinfNpgFields
        Dim infFields As New pinfNpgFields

        With infFields
            .strRelkind = ""
            .strSchemaName = ""
            .strSchemaOwner = ""
            .strTableName = ""
            .strDDL = ""
            .strDDLorg = ""
            .strHostName = ""
            .strDbName = ""
            .strDbOwner = ""
            .strMatchData = ""
            .strFDW_MAP_ServerName = ""
            .strFDW_MAP_UserName = ""
            .strFDW_OPT_umUserName = ""
            .strFDW_OPT_umPassword = ""
            .bolViewTableOne = False
            .bolMatch = False
        End With

        Return infFields
    End Function

    Public Function pNPGDbConnection(ByVal infDb As pinfDbSetting, _
                                     ByRef rNpgConn As NpgsqlConnection, _
                                     ByVal strMsgList As List(Of String), _
                                     ByVal bolFlag1 As Boolean _
                                     ) As eRetCode
        ' The builder quotes each value, so a password containing ";" or "=" cannot break the
        ' connection string.
        Dim NpgConnBuilder As New NpgsqlConnectionStringBuilder

        Try
            ' A server without a port option gives port 0, which the builder refuses.
            With NpgConnBuilder
                .Host = infDb.strHostName
                .Port = infDb.lngPort
                .Username = infDb.strUserName
                .Password = infDb.strPassword
                .Database = infDb.strDBname
            End With

            ' On success the caller owns the open connection and must close it. If Open throws,
            ' rNpgConn still holds the new, unopened connection while the result is failed.
            rNpgConn = New NpgsqlConnection(NpgConnBuilder.ConnectionString)
            rNpgConn.Open()
        Catch ex As Exception
            ' strMsgList must be a non-null list; the driver's message is appended to whatever it
            ' already holds.
            strMsgList.Add(ex.Message)
            Return eRetCode.failed
        End Try

        Return eRetCode.ok
    End Function

    ''' <summary>
    ''' True when the view or materialized view reads from exactly one table or foreign table.
    ''' The definition is returned in lower case.
    ''' </summary>
    Public Function pNPGViewTableOne(ByVal NpgConn As NpgsqlConnection, _
                                     ByVal strViewName As String, _
                                     ByRef rstrDefinition As String, _
                                     ByRef rstrMsg As String _
                                     ) As Boolean
        Dim strSQL As String = ""
        Dim intCount As Integer = 0

        rstrDefinition = ""

        ' The tables a view reads are the dependencies of its rewrite rule.
        strSQL = " SELECT"
        strSQL = strSQL & "  pg_get_viewdef(c.oid) AS view_sql"
        strSQL = strSQL & " ,(SELECT COUNT(DISTINCT d.refobjid)"
        strSQL = strSQL & "   FROM pg_rewrite AS r"
        strSQL = strSQL & "   INNER JOIN pg_depend AS d ON d.classid = 'pg_rewrite'::regclass AND d.objid = r.oid"
        strSQL = strSQL & "   INNER JOIN pg_class AS t ON t.oid = d.refobjid"
        strSQL = strSQL & "   WHERE r.ev_class = c.oid AND t.oid <> c.oid AND t.relkind IN ('r', 'f', 'p')) AS table_count"
        strSQL = strSQL & " FROM pg_class AS c"
        ' The match is by name only, across all schemas. When several schemas hold a view of that
        ' name, only the first row read is used. Materialized views match as well.
        strSQL = strSQL & " WHERE c.relname = @relname AND c.relkind IN ('v', 'm')"

        Try
            Using NpgCmd As New NpgsqlCommand(strSQL, NpgConn)
                ' The name is sent as a bound parameter rather than concatenated, so quotes in it
                ' need no escaping.
                NpgCmd.Parameters.AddWithValue("relname", strViewName)
                Using NpgData As NpgsqlDataReader = NpgCmd.ExecuteReader()
                    ' A missing view returns False with rstrDefinition "" and rstrMsg untouched,
                    ' so only a query error sets rstrMsg.
                    If NpgData.Read() = False Then Return False
                    rstrDefinition = pIn2String(NpgData("view_sql"), False, "", False).ToLower
                    intCount = pIn2Number(NpgData("table_count"))
                End Using
            End Using
        Catch ex As Exception
            rstrMsg = ex.Message
            Return False
        End Try

        ' A view over one foreign table gives 1 and True. A join of two tables gives 2 and False,
        ' and a view built only on other views gives 0 and False.
        Return intCount = 1
    End Function

End Module
