' Checks two database connections when the form loads and, on Button1, builds middleware views
' over the CBS database's user tables. Form2_Load sets DBType, which picks the provider classes
' and SQL dialect for every later call. It then opens and closes myConn (middleware) and ConnCBS
' (CBS), and disables Button1 if either fails. Each connection is a field that cnOpen/cnOpenCBS
' create and open, the query helpers use, and cnClose/cnCloseCBS dispose and reset to Nothing, so
' the next call builds a fresh object. Connection strings come from encrypted text files in a
' configured folder, and errors are appended to a daily log through AddLog.
Imports System.Configuration
Imports Oracle.ManagedDataAccess.Client
Public Class Form2

    ''' <summary>
    ''' Middleware connection used by cnOpen, GetDataCommand, ExecuteScalar and GetDataAdapter. It
    ''' is Nothing between calls whenever the last helper closed it.
    ''' </summary>
    Public myConn As System.Data.Common.DbConnection
    ''' <summary>
    ''' CBS connection, used the same way by the ...CBS helpers. Button1 reads table lists and
    ''' column schemas through it.
    ''' </summary>
    Public ConnCBS As System.Data.Common.DbConnection
    ''' <summary>
    ''' Only a file name, set in Form2_Load. AddLog puts it under Application.StartupPath.
    ''' </summary>
    Dim sLogFile As String
    ''' <summary>
    ''' Holds the view statement Button1 builds. Methods with a strQuery parameter hide this field,
    ''' but AddLog reads the field, so each log entry ends with the last view statement built,
    ''' whatever query actually failed.
    ''' </summary>
    Dim strQuery As String
    ''' <summary>
    ''' CBS database name from the CBSDatabaseName setting. GetCBSDataName uses it as the prefix for
    ''' source tables, and AddLog writes it to the log.
    ''' </summary>
    Dim CBSData As String = ""
    ''' <summary>
    ''' Filled from myConn.Database during load and used only in log entries.
    ''' </summary>
    Dim MWData As String = ""
    ''' <summary>
    ''' Views confirmed to exist during the current Button1 run.
    ''' </summary>
    Dim intCounter As Integer
    Dim blnCreatAlterOnly  As Boolean = True

    ''' <summary>
    ''' Table list for the current Button1 run, with one "name" column whatever the database kind.
    ''' </summary>
    Dim dtTmp As DataTable
    ''' <summary>
    ''' Comma-separated column list for the table being processed.
    ''' </summary>
    Dim sFields As String

    ''' <summary>
    ''' MySQL is reached through ODBC and DB2 through OleDb classes. Only SQL Server and Oracle have
    ''' their own branches in the command builders.
    ''' </summary>
    Public Enum DataBaseTypeEnum
        dbSQLServer = 1
        dbOracle = 2
        dbMySQL = 3
        dbDB2 = 4
    End Enum

    ''' <summary>
    ''' Set once from GetDBType in Form2_Load. Every open, command and adapter method branches on
    ''' it.
    ''' </summary>
    Public DBType As DataBaseTypeEnum

    ''' <summary>
    ''' The provider object is created only when myConn is Nothing, and an already open connection
    ''' is reused. Failures are logged and rethrown.
    ''' </summary>
    Private Sub cnOpen()
        Try
            Select Case DBType
                Case DataBaseTypeEnum.dbSQLServer
                    If myConn Is Nothing Then myConn = New System.Data.SqlClient.SqlConnection
                Case DataBaseTypeEnum.dbDB2
                    If myConn Is Nothing Then myConn = New System.Data.OleDb.OleDbConnection
                Case DataBaseTypeEnum.dbOracle
                    If myConn Is Nothing Then myConn = New Oracle.ManagedDataAccess.Client.OracleConnection
                Case DataBaseTypeEnum.dbMySQL
                    If myConn Is Nothing Then myConn = New System.Data.Odbc.OdbcConnection
            End Select

            ' Assigning ConnectionString to an open ADO.NET connection throws, so the string is
            ' set only while the connection is not open. The encrypted file is read again each
            ' time the connection is reopened.
            If myConn.State <> ConnectionState.Open Then
                myConn.ConnectionString = ConnectionString
                myConn.Open()
            End If
        Catch ex As Exception
            AddLog(ex, "cnOpen")
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Closes, disposes and clears myConn so the next cnOpen creates a new provider object. Errors
    ''' are logged and swallowed, which lets callers run it from Finally blocks without masking
    ''' their own result.
    ''' </summary>
    Private Sub cnClose()
        Try
            If myConn IsNot Nothing Then
                Try
                    If myConn.State <> ConnectionState.Closed Then
                        myConn.Close()
                    End If
                    myConn.Dispose()
                    myConn = Nothing
                Catch ex As Exception
                    AddLog(ex, "cnClose")
                End Try
            End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Returns the rows affected. On error the query is logged and the function returns the default
    ''' 0; a connection that cannot be opened is thrown by cnOpen. The connection is closed after every
    ''' call.
    ''' </summary>
    Public Function ExecuteQuery(strQuery As String) As Integer

        Dim intRet As Integer = 0
        cnOpen()
        Dim cmd As System.Data.Common.DbCommand
        Try
            cmd = GetDataCommand(strQuery)
            ' CommandTimeout is in seconds, so each statement may run for up to five minutes.
            cmd.CommandTimeout = 300
            If cmd IsNot Nothing Then
                intRet = cmd.ExecuteNonQuery()
            End If
            Return intRet
        Catch ex As Exception
            ' Closing here and again in Finally is harmless, because cnClose does nothing once
            ' myConn is Nothing.
            cnClose()
            AddLog(ex, "ExecuteQuery - " + strQuery)
        Finally
            cmd = Nothing
            cnClose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a command bound to myConn for SQL Server or Oracle. For a blank query or any other
    ''' DBType, the result is the parameterless SqlCommand from the next lines, with no text and no
    ''' connection. A Nothing query throws on Trim, and that error is logged and rethrown.
    ''' </summary>
    Private Function GetDataCommand(strQuery As String) As System.Data.Common.DbCommand
        Dim cmd As System.Data.Common.DbCommand = Nothing
        cnOpen()
        Try
            cmd = New SqlClient.SqlCommand()
            If strQuery.Trim <> "" Then
                If DBType = DataBaseTypeEnum.dbSQLServer Then
                    cmd = New System.Data.SqlClient.SqlCommand(strQuery, myConn)
                ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                    cmd = New Oracle.ManagedDataAccess.Client.OracleCommand(strQuery, myConn)
                End If
            End If

        Catch ex As Exception
            AddLog(ex, "GetDataCommand")
            Throw ex
        Finally
        End Try
        Return cmd
    End Function
    ''' <summary>
    ''' Takes the folder from MiddlewareDatabseFilePath, or the application base directory when the
    ''' setting is absent. It reads CBSMWDBConn.txt there and decrypts it with
    ''' GetStringFromEncryptedFile. For example, a setting of C:\Cfg gives C:\Cfg\CBSMWDBConn.txt.
    ''' </summary>
    Private ReadOnly Property ConnectionString() As String
        Get
            Dim strConn As String = ""
            Dim strCnFilePath As String = ""
            Dim FStr As String = ""

            If IsNothing(ConfigurationManager.AppSettings("MiddlewareDatabseFilePath")) Then
                strCnFilePath = System.AppDomain.CurrentDomain.BaseDirectory
            Else
                strCnFilePath = If(ConfigurationManager.AppSettings("MiddlewareDatabseFilePath"), "")
            End If

            ' An empty value reaches this check only when the setting exists but is blank or
            ' whitespace.
            If String.IsNullOrEmpty(strCnFilePath) OrElse strCnFilePath.Trim = "" Then
                Throw New Exception("MiddlewareDatabseFilePath is not set in config file.")
            End If

            FStr = strCnFilePath + "\CBSMWDBConn.txt"
            If My.Computer.FileSystem.FileExists(FStr) Then
                Dim ob As New Solroza.General.clsFunctions
                strConn = ob.GetStringFromEncryptedFile(FStr)
                ob = Nothing
            Else
                Throw New Exception(FStr + " not found")
            End If

            Return strConn
        End Get

    End Property

    ''' <summary>
    ''' Matching ignores case through ToUpper, and a missing or unknown value falls back to SQL
    ''' Server. For example, "oracle" becomes "ORACLE" and gives dbOracle, while "Postgres" gives
    ''' dbSQLServer. The local DBType hides the field of the same name.
    ''' </summary>
    Private Function GetDBType() As DataBaseTypeEnum
        Dim DBType As DataBaseTypeEnum = DataBaseTypeEnum.dbSQLServer
        Dim dbTypeStr As String = ""
        If ConfigurationManager.AppSettings("DBTYPE") IsNot Nothing Then
            dbTypeStr = ConfigurationManager.AppSettings("DBTYPE").ToUpper
            If dbTypeStr = "MSSQL" Then
                DBType = DataBaseTypeEnum.dbSQLServer
            ElseIf dbTypeStr = "MYSQL" Then
                DBType = DataBaseTypeEnum.dbMySQL
            ElseIf dbTypeStr = "ORACLE" Then
                DBType = DataBaseTypeEnum.dbOracle
            ElseIf dbTypeStr = "DB2" Then
                DBType = DataBaseTypeEnum.dbDB2
            End If
        End If
        Return DBType
    End Function
    ''' <summary>
    ''' For Oracle the CBS name is used as a schema, giving CORE.ACCT for CBSData "CORE" and table
    ''' "ACCT". Other kinds get the three-part form CORE.dbo.ACCT.
    ''' </summary>
    Private Function GetCBSDataName(ByVal pTblName As String) As String
        If DBType = DataBaseTypeEnum.dbOracle Then
            Return CBSData & "." & pTblName
        Else
            Return CBSData & ".dbo." & pTblName
        End If
    End Function
    ''' <summary>
    ''' Returns the name unchanged, so each view takes the same name as its source table.
    ''' </summary>
    Private Function GetMWDataName(ByVal pTblName As String) As String
        Return pTblName
    End Function
    ''' <summary>
    ''' DBType must be set before cnOpen and cnOpenCBS, since both branch on it. The connections are
    ''' opened only as a test and closed again in Finally, so MWData must be read from myConn before
    ''' that.
    ''' </summary>
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            DBType = GetDBType()
            ' Formatted with en-US and a day-month-year pattern, so a new log file starts each
            ' day.
            sLogFile = "ScriptLog" & Now.ToString("ddMMyyyy", (New System.Globalization.CultureInfo("en-US"))) & ".txt"

            lblMiddlewareDatabase.Text = ""
            lblCBSDatabaseName.Text = If(ConfigurationManager.AppSettings("CBSDatabaseName"), "")

            If lblCBSDatabaseName.Text = "" Then
                MsgBox("CBS Database Not Set in Config.")
                Me.Button1.Enabled = False
            End If

            CBSData = lblCBSDatabaseName.Text

            Try
                cnOpen()
            Catch ex As Exception
                MsgBox("Middleware Databse Connection Error.")
                Me.Button1.Enabled = False
            End Try

            Try
                cnOpenCBS()
            Catch ex As Exception
                MsgBox("CBS Databse Connection Error.")
                Me.Button1.Enabled = False
            End Try

            ' myConn is Nothing only when DBType matched no provider case. A failed Open leaves it
            ' created, so that case was already caught by the Try above.
            If myConn IsNot Nothing Then
                lblMiddlewareDatabase.Text = myConn.DataSource & "." & myConn.Database
                MWData = myConn.Database
            Else
                Me.Button1.Enabled = False
            End If

        Catch ex As Exception
        Finally
            cnClose()
            cnCloseCBS()
        End Try
    End Sub
    ''' <summary>
    ''' Each entry holds a timestamp, the caller's label, the MW and CBS names, the full exception
    ''' text and the strQuery field. Any I/O error while writing is swallowed, so logging never
    ''' raises.
    ''' </summary>
    Private Sub AddLog(ByRef ex1 As Exception, ByVal sFunction As String)
        Try
            System.IO.File.AppendAllText(Application.StartupPath & "\" & sLogFile, Now.ToString("dd/MM/yyyy HH:mm:ss:tt") & " " & sFunction & " (MW:" & MWData & ", CBS:" & CBSData & ")" & vbCrLf & ex1.ToString & vbCrLf + strQuery & vbCrLf)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Queries the SQL Server sysobjects catalog for a user table (XType 'U'), doubling quotes in
    ''' the name. ExecuteScalar returns 0 after a logged error, so a failed query gives False. The
    ''' Catch returns True, which makes Button1 skip the view.
    ''' </summary>
    Function CheckTableExists(ByVal pTableName As String) As Boolean
        Try
            Dim cnt As Integer = 0
            Dim strS As String = ""
            strS = "select count(*) from sysobjects where name = '" & Replace(pTableName, "'", "''") & "' And XType='U'"
            cnt = CInt(ExecuteScalar(strS))
            If cnt > 0 Then
                CheckTableExists = True
            Else
                CheckTableExists = False
            End If
        Catch ex As Exception
            CheckTableExists = True
        End Try
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, Nothing when there are no rows, or 0 after a
    ''' logged error; a connection that cannot be opened is thrown by cnOpen. Pass CloseTheConnection
    ''' False to keep myConn open for following calls.
    ''' </summary>
    Protected Function ExecuteScalar(strQuery As String, Optional CloseTheConnection As Boolean = True)

        Dim cmd As System.Data.Common.DbCommand
        Dim xData As Object = Nothing
        cnOpen()
        Try
            ' This placeholder stays in use for MySQL and DB2, where it has no text or connection.
            ' ExecuteScalar then fails, the error is logged and the method returns 0.
            cmd = New SqlClient.SqlCommand()
            If DBType = DataBaseTypeEnum.dbSQLServer Then
                cmd = New System.Data.SqlClient.SqlCommand(strQuery, myConn)
            ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                cmd = New Oracle.ManagedDataAccess.Client.OracleCommand(strQuery, myConn)
            End If

            xData = cmd.ExecuteScalar()
        Catch ex As Exception
            AddLog(ex, "ExecuteScalar - " + strQuery)
            Return 0
        Finally
            ' Finally also runs after the Return in Catch, so on both paths the command is
            ' disposed and, by default, the connection closed.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If CloseTheConnection Then
                cnClose()
            End If
        End Try
        Return xData
    End Function


    ''' <summary>
    ''' Makes a view in the middleware database over each user table of the CBS database. A failed
    ''' statement is logged by ExecuteQuery and the run goes on with the next table.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            intCounter = 0
            If DBType = DataBaseTypeEnum.dbOracle Then
                ' The Oracle query aliases tname to "name" so that the loop can read dr("name")
                ' for both dialects.
                dtTmp = OpenDataTableCBS("select tname as name from tab where tabtype = 'TABLE' order by tname")
            Else
                dtTmp = OpenDataTableCBS("select name from sysobjects where xtype = 'U' order by name")
            End If

            For Each dr As DataRow In dtTmp.Rows
                ' Appending "" turns a DBNull name into an empty string instead of throwing.
                Dim sTblName As String = dr("name") & ""
                Dim sViewName As String = GetMWDataName(sTblName)
                lblStatus.Text = "Generating View " & sViewName & " ..."
                lblStatus.Refresh()
                Try
                    sFields = ""
                    ' The WHERE 1 = 0 filter returns no rows but still fills the column schema.
                    ' For example, columns ID and NAME give "ID, NAME". Each such call opens and
                    ' closes ConnCBS.
                    For Each dc As DataColumn In OpenDataTableCBS("select * from " & GetCBSDataName(sTblName) & " where 1 = 0").Columns
                        sFields = sFields & If(sFields = "", "", ", ") & dc.ColumnName
                    Next

                    ' Oracle replaces views in one statement, so the existence checks run only for
                    ' the other kinds. There, a middleware table with the same name skips the
                    ' table, and an existing view is altered rather than created.
                    If DBType = DataBaseTypeEnum.dbOracle Then
                        strQuery = "CREATE OR REPLACE VIEW "
                    ElseIf CheckTableExists(sViewName) Then
                        Continue For
                    ElseIf IsViewExist(sViewName) Then
                        strQuery = "ALTER VIEW "
                    Else
                        strQuery = "CREATE VIEW "
                    End If
                    ' For table ACCT with columns ID and NAME on SQL Server with CBSData "CORE",
                    ' this gives CREATE VIEW ACCT AS SELECT ID, NAME FROM CORE.dbo.ACCT.
                    strQuery = strQuery & sViewName & " AS SELECT " & sFields & " FROM " & GetCBSDataName(sTblName)
                    ExecuteQuery(strQuery)
                    ' ExecuteQuery logs failures and returns 0 instead of throwing, so the view is
                    ' counted only if it exists afterwards. Altered views count as well.
                    If IsViewExist(sViewName) Then intCounter = intCounter + 1
                Catch ex As Exception
                    ' OpenDataTableCBS or cnOpen has logged why the view could not be made.
                End Try
            Next
            lblStatus.Text = intCounter & " View(s) Generated."
        Catch ex As Exception
            lblStatus.Text = "View Generation Failed."
        End Try
    End Sub

    ''' <summary>
    ''' End stops the process at once, without raising the form's closing events.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        End
    End Sub

    ''' <summary>
    ''' Checks sysobjects xtype 'v' on SQL Server, or Oracle's TAB view with the name upper-cased to
    ''' match how unquoted identifiers are stored. Appending "" lets Val read a Nothing or DBNull
    ''' count as 0. After a logged error the function returns its default, False.
    ''' </summary>
    Private Function IsViewExist(ByVal pViewName As String) As Boolean
        Dim strS As String = ""
        Try
            If DBType = DataBaseTypeEnum.dbSQLServer Then
                strS = "select count(*) from sysobjects where name = '" & Replace(pViewName, "'", "''") & "' and xtype='v'"
            ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                strS = " select count(*) from tab where Tname = '" & UCase(Replace(pViewName, "'", "''")) & "' and TabType = 'VIEW'"
            End If
            Dim iCount = ExecuteScalar(strS)

            If Val(iCount & "") > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            AddLog(ex, "IsViewExist - " & strS)
        End Try
    End Function


    ''' <summary>
    ''' Fills a DataTable from the middleware connection. Pass pCloseConn False to keep myConn open.
    ''' Errors are logged and rethrown. Setting dt to Nothing in Finally does not affect the caller,
    ''' because Return has already taken the reference.
    ''' </summary>
    Public Function OpenDataTable(strSQL As String, Optional ByVal TableName As String = "", Optional ByVal pCloseConn As Boolean = True) As DataTable
        Dim da As System.Data.Common.DbDataAdapter
        Dim dt As New DataTable
        Try
            cnOpen()
            da = GetDataAdapter(strSQL)
            da.Fill(dt)
            If TableName.Trim <> "" Then
                dt.TableName = TableName
            End If
            Return dt
        Catch ex As Exception
            cnClose()
            AddLog(ex, "OpenDataTable - " + strSQL)
            Throw ex
        Finally
            If pCloseConn Then
                cnClose()
            End If
            If da IsNot Nothing Then
                da.Dispose()
            End If
            da = Nothing
            dt = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks the adapter class for each of the four kinds and binds it to myConn. Clearing da in
    ''' Finally leaves the value already returned unchanged.
    ''' </summary>
    Private Function GetDataAdapter(strSQL As String) As System.Data.Common.DbDataAdapter
        Dim da As System.Data.Common.DbDataAdapter
        Try
            da = New SqlClient.SqlDataAdapter()
            If DBType = DataBaseTypeEnum.dbSQLServer Then
                da = New System.Data.SqlClient.SqlDataAdapter(strSQL, myConn)
            ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                da = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(strSQL, myConn)
            ElseIf DBType = DataBaseTypeEnum.dbMySQL Then
                da = New System.Data.Odbc.OdbcDataAdapter(strSQL, myConn)
            ElseIf DBType = DataBaseTypeEnum.dbDB2 Then
                da = New System.Data.OleDb.OleDbDataAdapter(strSQL, myConn)
            End If
            Return da
        Catch ex As Exception
            Throw ex
        Finally
            da = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same folder rule as ConnectionString but reads cbsdbconn.txt.
    ''' </summary>
    Private ReadOnly Property ConnectionStringCBS(ByVal pDbType As DataBaseTypeEnum) As String
        Get
            Dim strConn As String = ""
            Dim strCnFilePath As String = ""
            Dim FStr As String = ""

            If IsNothing(ConfigurationManager.AppSettings("MiddlewareDatabseFilePath")) Then
                strCnFilePath = System.AppDomain.CurrentDomain.BaseDirectory
            Else
                strCnFilePath = If(ConfigurationManager.AppSettings("MiddlewareDatabseFilePath"), "")
            End If

            If String.IsNullOrEmpty(strCnFilePath) OrElse strCnFilePath.Trim = "" Then
                Throw New Exception("MiddlewareDatabseFilePath is not set in config file.")
            End If

            FStr = strCnFilePath + "\cbsdbconn.txt"
            If My.Computer.FileSystem.FileExists(FStr) Then
                Dim ob As New Solroza.General.clsFunctions
                strConn = ob.GetStringFromEncryptedFile(FStr)
                ob = Nothing
            Else
                Throw New Exception(FStr + " not found")
            End If

            Return strConn
        End Get

    End Property

    ''' <summary>
    ''' Unlike GetDataCommand, this covers all four kinds. Appending "" makes a Nothing query count
    ''' as blank, which returns the unbound placeholder command.
    ''' </summary>
    Protected Function GetDataCommandCBS(strQuery As String) As System.Data.Common.DbCommand
        Dim cmd As System.Data.Common.DbCommand = Nothing
        cnOpenCBS()
        Try
            cmd = New SqlClient.SqlCommand()

            If (strQuery & "").Trim <> "" Then
                If DBType = DataBaseTypeEnum.dbSQLServer Then
                    cmd = New System.Data.SqlClient.SqlCommand(strQuery, ConnCBS)
                ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                    cmd = New Oracle.ManagedDataAccess.Client.OracleCommand(strQuery, ConnCBS)
                ElseIf DBType = DataBaseTypeEnum.dbDB2 Then
                    cmd = New System.Data.OleDb.OleDbCommand(strQuery, ConnCBS)
                ElseIf DBType = DataBaseTypeEnum.dbMySQL Then
                    cmd = New System.Data.Odbc.OdbcCommand(strQuery, ConnCBS)
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
        End Try
        Return cmd
    End Function

    ''' <summary>
    ''' Mirrors ExecuteQuery against ConnCBS: 0 on failure, a failed open thrown, and the connection is
    ''' closed after every call.
    ''' </summary>
    Public Function ExecuteQueryCBS(strQuery As String) As Integer
        Dim intRet As Integer = 0
        cnOpenCBS()
        Dim cmd As System.Data.Common.DbCommand
        Try
            cmd = GetDataCommandCBS(strQuery)
            cmd.CommandTimeout = 300
            If cmd IsNot Nothing Then
                intRet = cmd.ExecuteNonQuery()
            End If
            Return intRet
        Catch ex As Exception
            cnCloseCBS()
            AddLog(ex, "ExecuteQueryCBS - " + strQuery)
        Finally
            cmd = Nothing
            cnCloseCBS()
        End Try
    End Function
    ''' <summary>
    ''' Button1 uses this for the table list and each column schema. Errors are logged under the
    ''' label "OpenDataTable", the same label the middleware version uses.
    ''' </summary>
    Public Function OpenDataTableCBS(strSQL As String, Optional ByVal TableName As String = "", Optional ByVal pCloseConn As Boolean = True) As DataTable
        Dim da As System.Data.Common.DbDataAdapter
        Dim dt As New DataTable
        Try
            cnOpenCBS()
            da = GetDataAdapterCBS(strSQL)
            da.Fill(dt)
            If TableName.Trim <> "" Then
                dt.TableName = TableName
            End If
            Return dt
        Catch ex As Exception
            cnCloseCBS()
            AddLog(ex, "OpenDataTable - " + strSQL)
            Throw ex
        Finally
            If pCloseConn Then
                cnCloseCBS()
            End If
            If da IsNot Nothing Then
                da.Dispose()
            End If
            da = Nothing
            dt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors cnOpen for ConnCBS: the object is created once, the string is read only while not
    ''' open, and errors are logged and rethrown.
    ''' </summary>
    Private Sub cnOpenCBS()
        Try
            Select Case DBType
                Case DataBaseTypeEnum.dbSQLServer
                    If ConnCBS Is Nothing Then ConnCBS = New System.Data.SqlClient.SqlConnection
                Case DataBaseTypeEnum.dbDB2
                    If ConnCBS Is Nothing Then ConnCBS = New System.Data.OleDb.OleDbConnection
                Case DataBaseTypeEnum.dbOracle
                    If ConnCBS Is Nothing Then ConnCBS = New Oracle.ManagedDataAccess.Client.OracleConnection
                Case DataBaseTypeEnum.dbMySQL
                    If ConnCBS Is Nothing Then ConnCBS = New System.Data.Odbc.OdbcConnection
            End Select

            If ConnCBS.State <> ConnectionState.Open Then
                ' cnCloseCBS resets ConnCBS to Nothing, so every helper call that reopens it
                ' decrypts cbsdbconn.txt again.
                ConnCBS.ConnectionString = ConnectionStringCBS(DBType)
                ConnCBS.Open()
            End If
        Catch ex As Exception
            AddLog(ex, "cnOpenCBS")
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Same provider mapping as GetDataAdapter, bound to ConnCBS.
    ''' </summary>
    Private Function GetDataAdapterCBS(strSQL As String) As System.Data.Common.DbDataAdapter
        Dim da As System.Data.Common.DbDataAdapter
        Try
            da = New SqlClient.SqlDataAdapter()
            If DBType = DataBaseTypeEnum.dbSQLServer Then
                da = New System.Data.SqlClient.SqlDataAdapter(strSQL, ConnCBS)
            ElseIf DBType = DataBaseTypeEnum.dbOracle Then
                da = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(strSQL, ConnCBS)
            ElseIf DBType = DataBaseTypeEnum.dbMySQL Then
                da = New System.Data.Odbc.OdbcDataAdapter(strSQL, ConnCBS)
            ElseIf DBType = DataBaseTypeEnum.dbDB2 Then
                da = New System.Data.OleDb.OleDbDataAdapter(strSQL, ConnCBS)
            End If
            Return da
        Catch ex As Exception
            Throw ex
        Finally
            da = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Closes, disposes and clears ConnCBS, logging and swallowing any error so it can be called
    ''' from Finally blocks.
    ''' </summary>
    Protected Sub cnCloseCBS()
        Try
            If ConnCBS IsNot Nothing Then
                Try
                    If ConnCBS.State <> ConnectionState.Closed Then
                        ConnCBS.Close()
                    End If
                    ConnCBS.Dispose()
                    ConnCBS = Nothing
                Catch ex As Exception
                    AddLog(ex, "cnCloseCBS")
                End Try
            End If
        Finally

        End Try
    End Sub

End Class
