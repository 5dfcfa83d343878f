Imports System.Configuration
Imports System.Data.Odbc
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Form2 as the program builds it, against MariaDB (stubs/setup makes TMW and TCBS) directly, through
' the Oracle stand-in, and through the SQL Server stand-in on 127.0.0.1:14330.
Public Class Form2Tests
    ''' <summary>
    ''' Ends at Database= so each caller appends TMW or TCBS; Query and Execute open TMW and reach
    ''' the other database by qualified names such as TCBS.ACCOUNTS.
    ''' </summary>
    Private Const MariaDB As String = "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;User=mw;Password=mw;Database="
    ''' <summary>
    ''' A SqlClient string for the listener on port 14330; the login's user and password are handed
    ''' on to MariaDB, and the appended catalog becomes the MariaDB database.
    ''' </summary>
    Private Const SqlServer As String = "Data Source=127.0.0.1,14330;User ID=mw;Password=mw;Initial Catalog="

    Private Shared ReadOnly Property LogFile As String
        Get
            ' The name changes with the current day, and the file sits in the test's startup
            ' folder, so LogLength and the asserts read the log of the day the test runs.
            Return Path.Combine(Application.StartupPath, "ScriptLog" & Now.ToString("ddMMyyyy") & ".txt")
        End Get
    End Property

    ' Writes Form2's settings for dbType, with a new folder that holds both connection files, and
    ' returns that folder.
    Private Shared Function Configure(dbType As String) As String
        ' A new GUID-named folder per call keeps one test's deleted or changed connection files
        ' from affecting another.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        ' ORACLE and MYSQL both get the ODBC string, which the OracleConnection class in this
        ' program passes unchanged to OdbcConnection.
        Dim prefix = If(dbType = "MSSQL", SqlServer, MariaDB)
        File.WriteAllText(Path.Combine(folder, "CBSMWDBConn.txt"), prefix & "TMW")
        File.WriteAllText(Path.Combine(folder, "cbsdbconn.txt"), prefix & "TCBS")
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        ' Cleared first so the saved file holds only these three keys with these values, whatever
        ' an earlier test wrote.
        config.AppSettings.Settings.Clear()
        config.AppSettings.Settings.Add("DBTYPE", dbType)
        config.AppSettings.Settings.Add("CBSDatabaseName", "TCBS")
        config.AppSettings.Settings.Add("MiddlewareDatabseFilePath", folder)
        config.Save()
        ' Mono reads the config file once per process, and its RefreshSection does nothing, so its
        ' cached copy is dropped.
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        system.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(system, Nothing)
        ' Returned so a test can delete one of the two files or look for its path in the log.
        Return folder
    End Function

    Private Shared Function Query(sql As String) As DataTable
        Dim dt As New DataTable
        ' Reads TMW straight through ODBC, bypassing both bridges, so the view checks see what
        ' MariaDB itself holds.
        Using adapter As New OdbcDataAdapter(sql, MariaDB & "TMW")
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    Private Shared Sub Execute(ParamArray sql As String())
        ' All statements run in order on one connection; the first that throws stops the rest and
        ' fails the test.
        Using conn As New OdbcConnection(MariaDB & "TMW")
            conn.Open()
            For Each statement In sql
                Using cmd As New OdbcCommand(statement, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Private Shared Function LogLength() As Long
        ' A missing log counts as length 0, so a before and after comparison also holds on the
        ' first run of the day.
        Return If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
    End Function

    <Fact>
    Public Sub TheProgramOpensForm2AndExitEndsIt()
        ' Lets this process take down the windows of the forms that other tests closed.
        Application.DoEvents()
        ' Runs the built program under Mono from the test output folder; UseShellExecute must be
        ' False for a process started without a shell.
        Dim start As New ProcessStartInfo("mono", "eBankMWDataGeneration.exe") With {.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False}
        ' The program reads its connection files from the exe's folder.
        File.WriteAllText(Path.Combine(start.WorkingDirectory, "CBSMWDBConn.txt"), SqlServer & "TMW")
        ' These files stay in the shared output folder after the test and point the program at the
        ' SQL Server listener.
        File.WriteAllText(Path.Combine(start.WorkingDirectory, "cbsdbconn.txt"), SqlServer & "TCBS")
        Using program = Process.Start(start)
            ' Exit's middle, in the window as Mono lays it out here.
            Using click = Process.Start("xdotool", "search --sync --onlyvisible --name ""Middleware Data Generation"" mousemove --window %1 239 140 click 1")
                ' search --sync waits until the window is visible; False from WaitForExit means
                ' the click did not finish within 30 seconds.
                Assert.True(click.WaitForExit(30000))
            End Using
            ' Passes only if clicking Exit ends the whole process within 30 seconds.
            Assert.True(program.WaitForExit(30000))
        End Using
    End Sub

    <Theory>
    <InlineData("MSSQL")>
    <InlineData("ORACLE")>
    <InlineData("MYSQL")>
    Public Sub LoadShowsBothDatabases(dbType As String)
        Configure(dbType)
        Dim logBefore = LogLength()
        Using f As New Form2
            f.Show()
            Assert.Equal("TCBS", f.Controls("lblCBSDatabaseName").Text)
            If dbType = "MSSQL" Then
                ' The SQL Server form is the data source, a dot and the database; for ODBC types
                ' only the .TMW end is fixed.
                Assert.Equal("127.0.0.1,14330.TMW", f.Controls("lblMiddlewareDatabase").Text)
            Else
                Assert.EndsWith(".TMW", f.Controls("lblMiddlewareDatabase").Text)
            End If
            ' Enabled when both connection files were found, unlike the missing-file case below.
            Assert.True(f.Controls("Button1").Enabled)
        End Using
        ' An unchanged length proves Load logged nothing.
        Assert.Equal(logBefore, LogLength())
    End Sub

    <Theory>
    <InlineData("CBSMWDBConn.txt")>
    <InlineData("cbsdbconn.txt")>
    Public Sub LoadShowsAndLogsAMissingConnectionFile(missing As String)
        Dim folder = Configure("MSSQL")
        File.Delete(Path.Combine(folder, missing))
        Dim messages = 0
        ' Closes each message box that Load shows.
        Using closer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each open As Form In Application.OpenForms
                                            ' Any open form other than Form2 is taken as a message
                                            ' box; Exit For stops the loop right after Close
                                            ' changes OpenForms, so one box is counted and closed
                                            ' per tick.
                                            If TypeOf open IsNot Form2 Then messages += 1 : open.Close() : Exit For
                                        Next
                                    End Sub
            closer.Start()
            Using f As New Form2
                f.Show()
                Assert.False(f.Controls("Button1").Enabled)
            End Using
        End Using
        ' One missing file must give exactly one message box.
        Assert.Equal(1, messages)
        ' The expected path is joined with a backslash, as the log text must show it.
        Assert.Contains(folder & "\" & missing & " not found", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub AFailingStatementIsLoggedWithItsText()
        Configure("MSSQL")
        Using f As New Form2
            f.Show()
            ' The statement goes through the SQL Server listener to MariaDB, whose unknown-column
            ' error comes back as an error token that SqlClient raises as SqlException;
            ' ExecuteQuery must then return 0.
            Assert.Equal(0, f.ExecuteQuery("create view BROKEN as select NOCOLUMN from sysobjects"))
        End Using
        Dim log = File.ReadAllText(LogFile)
        Assert.Contains("ExecuteQuery - create view BROKEN as select NOCOLUMN from sysobjects", log)
        Assert.Contains("SqlException", log)
        ' The message is MariaDB's own text, passed on unchanged by the listener.
        Assert.Contains("Unknown column 'NOCOLUMN'", log)
    End Sub

    <Theory>
    <InlineData("MSSQL")>
    <InlineData("ORACLE")>
    Public Sub GenerateViewMakesAViewOverEachCbsTable(dbType As String)
        ' Drops the TMW views and the TCBS tables, then rebuilds TCBS with ACCOUNTS holding 2 rows
        ' and CUSTOMERS holding 1, so each run starts from the same state.
        Execute("drop view if exists ACCOUNTS, CUSTOMERS", "drop table if exists BRANCHES, TCBS.ACCOUNTS, TCBS.CUSTOMERS, TCBS.BRANCHES",
                "create table TCBS.ACCOUNTS (ACNO int, NAME varchar(20))", "insert into TCBS.ACCOUNTS values (1, 'A'), (2, 'B')",
                "create table TCBS.CUSTOMERS (ID int)", "insert into TCBS.CUSTOMERS values (7)")
        ' SQL Server's run skips a middleware table of the same name; CheckTableExists is SQL Server only.
        If dbType = "MSSQL" Then Execute("create table TCBS.BRANCHES (CODE int)", "create table BRANCHES (NAME int)")
        Configure(dbType)
        Dim logBefore = LogLength()
        Using f As New Form2
            f.Show()
            DirectCast(f.Controls("Button1"), Button).PerformClick()
            ' Two views, ACCOUNTS and CUSTOMERS: under ORACLE no BRANCHES table exists in TCBS,
            ' and under MSSQL it is skipped.
            Assert.Equal("2 View(s) Generated.", f.Controls("lblStatus").Text)
            Assert.Equal(2, Query("select ACNO, NAME from ACCOUNTS").Rows.Count)
            Assert.Equal(7, CInt(Query("select ID from CUSTOMERS").Rows(0)(0)))

            ' The new column makes the second click replace the existing views rather than create
            ' new ones.
            Execute("alter table TCBS.ACCOUNTS add BALANCE int")
            DirectCast(f.Controls("Button1"), Button).PerformClick()
            Assert.Equal("2 View(s) Generated.", f.Controls("lblStatus").Text)
            ' Three columns show that the replaced ACCOUNTS view now includes BALANCE.
            Assert.Equal(3, Query("select * from ACCOUNTS").Columns.Count)
        End Using
        ' Nothing failed: the second run altered the views, and BRANCHES was skipped, not tried.
        Assert.Equal(logBefore, LogLength())
    End Sub
End Class
