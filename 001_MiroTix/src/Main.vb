' Creates or upgrades the application's database on SQL Server or PostgreSQL, and picks which one
' when the form loads. Main_Load fills in a default server, credentials, data folder and database
' name, then makes a first attempt at once; if that attempt fails the form stays open and
' CreateButton retries with whatever the user changes. On SQL Server, ExecCreate connects to
' master, checks whether the database exists and passes control to CreateDatabase or
' UpdateDatabase, which share the Cn, Cmd, Da and Ds fields. The paths that finish call End, so
' the form outlives only a failed connection or a failed check.
Imports System.IO
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Main
    ''' <summary>
    ''' The number of arguments chooses the behaviour: none allows Web.config to be rewritten, two
    ''' or more launch path.exe, exactly two also update SYS_BASIS, and a third argument of "2"
    ''' forces PostgreSQL.
    ''' </summary>
    Dim Args As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Cn is reused for every SQL Server step. It is closed and reopened with a new connection
    ''' string whenever the target database changes, first master and then the application database.
    ''' </summary>
    Dim Cn As New SqlConnection
    Dim Da As New SqlDataAdapter
    Dim Cmd As New SqlCommand
    Dim Ds As New DataSet
    ''' <summary>
    ''' When this is 1, the default data folder, instance name and password switch to the alternate
    ''' set used throughout the form.
    ''' </summary>
    Dim OEM As Integer
    ''' <summary>
    ''' A value of 2 selects the PostgreSQL path. Any other value, 0 by default or 1 when the web
    ''' config names sqlsrv, takes the SQL Server path.
    ''' </summary>
    Dim DBT As Integer
    ''' <summary>
    ''' Holds the number of rows sysdatabases returned for the chosen name: 0 means create, and any
    ''' other count means upgrade.
    ''' </summary>
    Dim DBCount As Integer
    ''' <summary>
    ''' Holds the number of numbered install scripts, read from 0.sql.
    ''' </summary>
    Dim SQLCount As Integer
    Dim SQL As String
    Dim CX As String
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles Me.Load
        Args = My.Application.CommandLineArgs
        ' PostgreSQL is chosen by the third argument or by a PGSql folder beside the executable.
        ' The check below turns it back to SQL Server when the sibling web app's config.php
        ' mentions sqlsrv.
        If (Args.Count = 3 AndAlso Args(2) = "2") OrElse Directory.Exists(My.Application.Info.DirectoryPath & "\PGSql") Then   '2为PG库,否则为MS
            DBT = 2
            If File.ReadAllText(Directory.GetParent(My.Application.Info.DirectoryPath).FullName & "\ThinkPHP\kbwebapp\index\config.php").IndexOf("sqlsrv") > -1 Then
                DBT = 1
            End If
        End If
        If OEM = 1 Then
            DataPath.Text = "D:\DATA"
        Else
            DataPath.Text = "D:\MiroTix"
        End If
        '判断有没有D盘——无D盘,改C
        If Not Directory.Exists("D:\") Then '假设未分区
            If OEM = 1 Then
                DataPath.Text = "C:\DATA"
            Else
                DataPath.Text = "C:\MiroTix"
            End If
        Else
            '保障盘符弹出后，将C改成D盘
            Dim Drives() As DriveInfo = DriveInfo.GetDrives()
            ' A D: drive that is an optical drive cannot hold data files, so C: is used instead.
            For Each DInfo As DriveInfo In Drives
                If DInfo.Name = "D:\" AndAlso DInfo.DriveType = DriveType.CDRom Then
                    If OEM = 1 Then
                        DataPath.Text = "C:\DATA"
                    Else
                        DataPath.Text = "C:\MiroTix"
                    End If
                    Exit For
                End If
            Next
        End If
        ' CreateCF.txt is either "folder,name" or just a name. With "ERP,Shop" and a path of
        ' "D:\DATA", the path becomes "D:\ERP" and the name becomes "Shop". The non-OEM default
        ' folder contains no "DATA", so for it only the name changes.
        Dim CCF = File.ReadAllText(Application.StartupPath & "\CreateCF.txt")
        Dim CC() = Split(CCF, ",")
        If CC.Length > 1 Then
            DataPath.Text = Replace(DataPath.Text, "DATA", CC(0))
            DataName.Text = CC(1)
        Else
            DataName.Text = CCF
        End If
        ' PostgreSQL starts from fixed localhost credentials and tries at once. SQL Server first
        ' lists the local instances so the server box has choices.
        If DBT = 2 Then
            SERVERIP.Text = "127.0.0.1"
            Username.Text = "postgres"
            Password.Text = "<DB_PASSWORD>"
            ExecPGCreate(0)
        Else
            BuildServer()
            ' T=0 is the quiet first attempt: a 3-second timeout, and on failure a switch to the
            ' SQLEXPRESS preset instead of an error dialog.
            ExecCreate(0)
        End If
    End Sub
    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        ' TopMost is dropped so the confirmation dialog is not hidden behind the form. Exit code 1
        ' marks the install as cancelled.
        TopMost = False
        If MessageBox.Show("是否取消软件的安装？", "提示！",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            System.Environment.Exit(1)
        End If
    End Sub
    Private Sub CreateButton_Click(sender As Object, e As EventArgs) Handles CreateButton.Click
        If DBT = 2 Then
            ' ExecPGCreate receives the same argument on the first try and on a retry. On SQL
            ' Server, T=1 gives a 15-second timeout and shows connection errors.
            ExecPGCreate(0)
        Else
            ExecCreate(1)
        End If
    End Sub
    Private Sub JumpButton_Click(sender As Object, e As EventArgs) Handles JumpButton.Click
        '变更文件夹下WEB配置
        If Args.Count = 0 Then
            ' When run with no arguments, Web.config placeholders are filled with the preset local
            ' instance and login, not with the server and password typed on the form. Then the
            ' program ends.
            CX = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Web.config", System.Text.Encoding.Default)
            CX = Replace(CX, "#1002", DataName.Text)
            CX = Replace(CX, "#1003", "sa")
            CX = Replace(CX, "#1005", DataPath.Text)
            If OEM = 1 Then
                CX = Replace(CX, "#1001", "(local)\DBS")
                CX = Replace(CX, "#1004", "DBS")
            Else
                CX = Replace(CX, "#1001", "(local)\KBDB")
                CX = Replace(CX, "#1004", "<DB_PASSWORD>")
            End If
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Web.config", CX, False)
        End If
        '退出
        End
    End Sub
    Private Sub ExecCreate(ByVal T As Integer)
        ' Each required field stops the attempt with its own message. Password may be left empty.
        If SERVERIP.Text = "" Then
            TopMost = False
            MessageBox.Show("服务器地址不能为空！", "提示！",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TopMost = True
            Exit Sub
        ElseIf DataName.Text = "" Then
            TopMost = False
            MessageBox.Show("数据库名称不能为空！", "提示！",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TopMost = True
            Exit Sub
        ElseIf DataPath.Text = "" Then
            TopMost = False
            MessageBox.Show("数据库地址不能为空！", "提示！",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TopMost = True
            Exit Sub
        ElseIf Username.Text = "" Then
            TopMost = False
            MessageBox.Show("数据库用户不能为空！", "提示！",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            TopMost = True
            Exit Sub
        End If
        State.Text = "正在连接数据库,请稍后..."
        State.Refresh()
        Me.Refresh()
        ' The connection string can only be changed while the connection is closed, so an earlier
        ' open connection is closed first.
        If Cn.State = ConnectionState.Open Then
            Cn.Close()
        End If
        If T = 0 Then
            Cn.ConnectionString = "Server=" & SERVERIP.Text & ";database=master;uid=" & Username.Text & ";pwd=" & Password.Text & ";Connect Timeout=3"
        Else
            Cn.ConnectionString = "Server=" & SERVERIP.Text & ";database=master;uid=" & Username.Text & ";pwd=" & Password.Text & ";Connect Timeout=15"
        End If
        '连接数据库服务器
        Try
            Cn.Open()
        Catch v As Exception
            State.Text = "状态："
            If T = 1 Then
                TopMost = False
                ' Network-level failures get a generic "cannot reach the instance" message. All
                ' other errors show their own text.
                If v.Message.IndexOf("SQL Network") > -1 Then
                    MessageBox.Show("不能连接对应SQLSERVER实例，请检查后重试！", "提示！",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show(v.Message, "提示！",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                TopMost = True
            Else
                ' After a silent first failure, the form switches to the SQLEXPRESS preset and
                ' selects R2, so the user can simply press Create.
                SERVERIP.Text = "(Local)\SQLEXPRESS"
                Password.Text = "sa"
                R2.Checked = True
            End If
            Exit Sub
        End Try
        '数据库是否存在
        Try
            State.Text = "正在检查数据库,请稍后..."
            State.Refresh()
            ' Ds is cleared so that Tables(0) is this query's result and not a table left from an
            ' earlier attempt.
            Ds.Tables.Clear()
            ' A fresh command is created each time so the @name parameter is not added twice on a
            ' retry.
            Cmd = Cn.CreateCommand
            Cmd.CommandText = "Select * from sysdatabases Where name=@name"
            Cmd.Parameters.AddWithValue("@name", DataName.Text)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
            DBCount = Ds.Tables(0).Rows.Count
            Dim myDir = IO.Directory.GetParent(Application.StartupPath).FullName
            Dim myPath = myDir & "\path.exe"
            If Args.Count >= 2 AndAlso System.IO.File.Exists(myPath) Then
                ' path.exe receives one quoted, pipe-separated argument, for example
                ' "a|b|(Local)\SQLEXPRESS|1433|Shop|sa|pw". The port 1433 is fixed.
                System.Diagnostics.Process.Start(myPath, """" & Args(0) & "|" & Args(1) & "|" & SERVERIP.Text & "|1433|" &
                                                 DataName.Text & "|" & Username.Text & "|" & Password.Text & """")
            End If
            If DBCount = 0 Then
                CreateDatabase()
            Else
                UpdateDatabase()
            End If
        Catch b As Exception
            State.Text = "状态： "
            TopMost = False
            MessageBox.Show(b.Message, "提示！",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            TopMost = True
        End Try
    End Sub

    ''' <summary>
    ''' Creates the database files in DataPath, runs the numbered scripts 1..N, then hands off to
    ''' UpdateDatabase. The process ends whether or not these steps succeed.
    ''' </summary>
    Private Sub CreateDatabase()
        '创建数据库
        If Not Mid(DataPath.Text, DataPath.Text.Length, 1) = "\" Then
            DataPath.Text = DataPath.Text & "\"
        End If
        ' Only a new folder gets the NETWORK SERVICE full-control rules. The permissions of an
        ' existing folder are left as they are.
        If Not My.Computer.FileSystem.DirectoryExists(DataPath.Text) Then
            '创建指定目录并附权限
            Lob_NewPath("NETWORK SERVICE", DataPath.Text)
        End If
        State.Text = "正在创建数据库,请稍后..."
        State.Refresh()
        Cmd = Cn.CreateCommand
        ' ] is doubled inside the bracketed names and ' inside the quoted file paths, so a name or
        ' path with these characters stays one identifier or literal. Files start at 5 MB of data
        ' and 1 MB of log and grow by 10%.
        Cmd.CommandText = "Create database [" & Replace(DataName.Text, "]", "]]") & "] on (name=[" & Replace(DataName.Text, "]", "]]") & "_data],filename='" &
            Replace(DataPath.Text & DataName.Text, "'", "''") & "_data.mdf',size=5,maxsize=UNLIMITED,filegrowth=10%) log on (name=[" & Replace(DataName.Text, "]", "]]") & "_log],filename='" &
            Replace(DataPath.Text & DataName.Text, "'", "''") & "_log.ldf',size=1,maxsize=UNLIMITED,filegrowth=10%)"
        Try
            Cmd.ExecuteNonQuery()
            '创建数据库完成
            Cn.Close()
            ' The connection now targets the new database, so the scripts run inside it and not in
            ' master.
            Cn.ConnectionString = "Server=" & SERVERIP.Text & ";database=" & DataName.Text & ";uid=" & Username.Text & ";pwd=" & Password.Text & ";Connect Timeout=15"
            '连接创建的新库
            Try
                Cn.Open()
            Catch v As Exception
                State.Text = "状态："
                TopMost = False
                MessageBox.Show(v.Message, "提示！",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                TopMost = True
                Exit Sub
            End Try
            ' The placeholders #1001 to #1005 become the form's server, name, user, password and
            ' folder. Once replaced they are gone, so the same replacement in UpdateDatabase
            ' changes nothing further.
            If Args.Count = 0 AndAlso System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\bin") Then
                '变更文件夹下WEB配置
                CX = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Web.config", System.Text.Encoding.Default)
                CX = Replace(CX, "#1001", SERVERIP.Text)
                CX = Replace(CX, "#1002", DataName.Text)
                CX = Replace(CX, "#1003", Username.Text)
                CX = Replace(CX, "#1004", Password.Text)
                CX = Replace(CX, "#1005", DataPath.Text)
                My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Web.config", CX, False)
            End If
            ' 0.sql holds only a count, converted implicitly to Integer. A value of "12" runs
            ' 1.sql through 12.sql in order.
            SQLCount = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Sql\0.sql", System.Text.Encoding.UTF8)
            For i = 1 To SQLCount
                SQL = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Sql\" & i.ToString & ".sql", System.Text.Encoding.UTF8)
                State.Text = "正在执行脚本" & i.ToString & ".sql,请稍后..."
                State.Refresh()
                Cmd = Cn.CreateCommand
                Cmd.CommandTimeout = 600
                Cmd.CommandText = SQL
                Try
                    Cmd.ExecuteNonQuery()
                Catch a As Exception
                    ' Errors whose message mentions 'text' are ignored. Any other error is shown,
                    ' and the loop goes on to the next script.
                    If InStr(a.Message, "'text'") <= 0 Then
                        TopMost = False
                        MessageBox.Show(a.Message, "提示！",
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                        TopMost = True
                    End If
                End Try
            Next
            ' The new database then receives the versioned upgrade scripts. UpdateDatabase ends
            ' the process itself unless it fails.
            UpdateDatabase()
        Catch c As Exception
            State.Text = "状态："
            TopMost = False
            MessageBox.Show(c.Message, "提示！",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            TopMost = True
        End Try
        End
    End Sub

    ''' <summary>
    ''' Reads the stored schema version from SYS_SYSTEM (SID=3) and runs the scripts listed in U.sql
    ''' for every later version. U.sql is a JSON object whose integer keys map to arrays of script
    ''' names, taken in file order.
    ''' </summary>
    Private Sub UpdateDatabase()
        Cn.Close()
        ' Data Source is reused but the database is now the application database, because
        ' SYS_SYSTEM lives there.
        Cn.ConnectionString = "Server=" & SERVERIP.Text & ";database=" & DataName.Text & ";uid=" & Username.Text & ";pwd=" & Password.Text & ";Connect Timeout=15"
        '连接库
        Try
            Cn.Open()
            If Args.Count = 0 AndAlso System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\bin") Then
                '变更文件夹下WEB配置
                CX = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Web.config", System.Text.Encoding.Default)
                CX = Replace(CX, "#1001", SERVERIP.Text)
                CX = Replace(CX, "#1002", DataName.Text)
                CX = Replace(CX, "#1003", Username.Text)
                CX = Replace(CX, "#1004", Password.Text)
                CX = Replace(CX, "#1005", DataPath.Text)
                My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Web.config", CX, False)
            End If
            '开始更新
            State.Text = "正在获取版本号,请稍后..."
            State.Refresh()
            Cmd = Cn.CreateCommand
            Cmd.CommandText = "SELECT MAXID FROM SYS_SYSTEM WHERE SID=3"
            Da.SelectCommand = Cmd
            Da.Fill(Ds, "SYS_SYSTEM")
            ' If SID=3 has no row, Rows(0) throws. The outer Catch then shows the error and leaves
            ' the form open.
            Dim VER As Integer = Ds.Tables("SYS_SYSTEM").Rows(0)(0)
            '循环执行
            Dim jObj As JObject = JsonConvert.DeserializeObject(System.IO.File.ReadAllText(Application.StartupPath & "\Sql\U.sql", System.Text.Encoding.UTF8))
            For Each item As KeyValuePair(Of String, JToken) In jObj
                Dim Key As String = item.Key
                Dim Value As JArray = item.Value
                ' With VER=5 and {"5":["a"],"6":["b","c"]}, key 5 is skipped, then b.sql and c.sql
                ' run. A non-numeric key makes CInt throw into the outer Catch.
                If VER < CInt(Key) Then
                    For i = 0 To Value.Count - 1
                        SQL = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\Sql\" & Value(i).ToString & ".sql", System.Text.Encoding.UTF8)
                        State.Text = "正在执行脚本" & Value(i).ToString & ".sql,请稍后..."
                        State.Refresh()
                        Cmd = Cn.CreateCommand
                        Cmd.CommandTimeout = 600
                        Cmd.CommandText = SQL
                        Try
                            Cmd.ExecuteNonQuery()
                        Catch a As Exception
                            If InStr(a.Message, "'text'") <= 0 Then
                                MsgBox(a.Message, MsgBoxStyle.Exclamation, "提示！")
                            End If
                        End Try
                        '更新
                        State.Text = "正在更新版本号,请稍后..."
                        State.Refresh()
                        Cmd = Cn.CreateCommand
                        Cmd.CommandTimeout = 600
                        ' MAXID is set to the key after each script, even one whose error was
                        ' ignored. A rerun therefore starts after the last version attempted.
                        Cmd.CommandText = "UPDATE SYS_SYSTEM SET MAXID=" & Key & " WHERE SID=3"
                        Try
                            Cmd.ExecuteNonQuery()
                        Catch a As Exception
                            If InStr(a.Message, "'text'") <= 0 Then
                                MsgBox(a.Message, MsgBoxStyle.Exclamation, "提示！")
                            End If
                        End Try
                    Next
                End If
            Next
            ' With exactly two arguments, SYS_BASIS row 4 becomes 'PATH' and row 5 becomes the
            ' first argument plus "\Tools". Trailing quote characters are trimmed first, so
            ' C:\App" becomes C:\App\Tools.
            If Args.Count = 2 Then
                Try
                    State.Text = "正在更新配置1,请稍后..."
                    State.Refresh()
                    Cmd = Cn.CreateCommand
                    Cmd.CommandTimeout = 600
                    Cmd.CommandText = "UPDATE SYS_BASIS SET TITLE='PATH' WHERE ID = 4;"
                    Cmd.ExecuteNonQuery()
                    State.Text = "正在更新配置2,请稍后..."
                    State.Refresh()
                    Cmd = Cn.CreateCommand
                    Cmd.CommandTimeout = 600
                    Cmd.CommandText = "UPDATE SYS_BASIS SET TITLE=@title WHERE ID = 5;"
                    Cmd.Parameters.AddWithValue("@title", Args(0).TrimEnd("""") & "\Tools")
                    Cmd.ExecuteNonQuery()
                Catch a As Exception
                    MsgBox(a.Message, MsgBoxStyle.Exclamation, "提示！")
                End Try
            End If
        Catch c As Exception
            State.Text = "状态："
            TopMost = False
            MessageBox.Show(c.Message, "提示！",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            TopMost = True
            ' Exit Sub skips the End below, so the form stays open for a retry.
            Exit Sub
        End Try
        End
    End Sub

    ''' <summary>
    ''' The first connection names no database and is used only to check for the target name and
    ''' create it if absent. The database is then opened by name to run the PGSql scripts.
    ''' </summary>
    Private Sub ExecPGCreate(ByVal T As Integer)
        ' 构建 PostgreSQL 连接字符串
        Dim connectionString As String = "Host=" & SERVERIP.Text & ";Username=" & Username.Text & ";Password=" & Password.Text & ";Port=5432"
        Dim KeepOpen As Boolean
        Try
            Using connection As New Npgsql.NpgsqlConnection(connectionString)
                Try
                    connection.Open()
                    '判断数据库是否存在
                    Dim ckSql As String = "SELECT 1 FROM pg_catalog.pg_database WHERE datname = @dbname;"
                    Using ckCmd As New Npgsql.NpgsqlCommand(ckSql, connection)
                        ' The name is lowercased both here and in CREATE DATABASE, so the
                        ' existence check matches what was created. For example, "ShopDb" is
                        ' checked and created as "shopdb".
                        ckCmd.Parameters.AddWithValue("dbname", DataName.Text.ToLower)
                        ' ExecuteScalar returns 1 when a row exists and Nothing when none does,
                        ' and CBool(Nothing) is False.
                        Dim databaseExists As Boolean = CBool(ckCmd.ExecuteScalar())
                        If Not databaseExists Then
                            Dim createSql As String = "CREATE DATABASE """ & DataName.Text.ToLower.Replace("""", """""") & """;"
                            Using createCmd As New Npgsql.NpgsqlCommand(createSql, connection)
                                createCmd.ExecuteNonQuery()
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    ' Messages that mention "Password" are shown as a user-name or password error.
                    If ex.Message.IndexOf("Password") > -1 Then
                        MessageBox.Show("用户名或密码错误！", "提示！", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        MessageBox.Show(ex.Message, "提示！", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' Exit Sub still runs the outer Finally, where KeepOpen keeps End from running.
                    KeepOpen = True
                    Exit Sub
                Finally
                    ' 关闭连接
                    If connection.State = ConnectionState.Open Then
                        connection.Close()
                    End If
                End Try
            End Using
            Dim myDir = IO.Directory.GetParent(Application.StartupPath).FullName
            Dim myPath = myDir & "\path.exe"
            If Args.Count >= 2 AndAlso System.IO.File.Exists(myPath) Then
                ' Same hand-off as the SQL Server path, with the PostgreSQL port 5432 instead of
                ' 1433.
                System.Diagnostics.Process.Start(myPath, """" & Args(0) & "|" & Args(1) & "|" & SERVERIP.Text & "|5432|" &
                                             DataName.Text & "|" & Username.Text & "|" & Password.Text & """")
            End If
            System.Threading.Thread.Sleep(2000)
            '执行建表等语句
            Dim newConnectionString As String = "Host=" & SERVERIP.Text & ";Username=" & Username.Text & ";Password=" & Password.Text & ";Database=" & DataName.Text.ToLower & ";Port=5432"
            Using connection As New Npgsql.NpgsqlConnection(newConnectionString)
                connection.Open()
                ' The numbered-script scheme matches the SQL Server one, but reads from the PGSql
                ' folder. No version-based upgrade step follows here.
                SQLCount = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\PGSql\0.sql", System.Text.Encoding.UTF8)
                For i = 1 To SQLCount
                    SQL = My.Computer.FileSystem.ReadAllText(My.Application.Info.DirectoryPath & "\PGSql\" & i.ToString & ".sql", System.Text.Encoding.UTF8)
                    State.Text = "正在执行脚本" & i.ToString & ".sql,请稍后..."
                    State.Refresh()
                    Try
                        Using Cmd As New Npgsql.NpgsqlCommand(SQL, connection)
                            Cmd.ExecuteNonQuery()
                        End Using
                    Catch a As Exception
                        If InStr(a.Message, "'text'") <= 0 Then
                            TopMost = False
                            ' The message names the failing script so the user can tell which step
                            ' broke.
                            MessageBox.Show(i.ToString & ".sql" & vbNewLine & a.Message, "提示！",
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                            TopMost = True
                        End If
                    End Try
                Next
            End Using
        Catch ex As Exception
            ' Failures outside the first block, such as opening the new database, are shown here.
            ' Finally then ends the process because KeepOpen is still False.
            MessageBox.Show(ex.Message, "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The process ends here on every path except a failed first connection or database
            ' creation, which sets KeepOpen so the form stays open for another try. A failure while
            ' running the scripts shows its message and still ends the process.
            If KeepOpen = False Then
                End
            End If
        End Try
    End Sub

    Private Sub BrowseButton_Click(sender As Object, e As EventArgs) Handles BrowseButton.Click
        ' The chosen folder replaces DataPath. CreateDatabase adds the trailing backslash later.
        If FBD.ShowDialog = Windows.Forms.DialogResult.OK Then
            DataPath.Text = FBD.SelectedPath
            Me.Refresh()
        End If
    End Sub

    Private Sub R1_Click(sender As Object, e As EventArgs) Handles R1.Click
        ' Preset for the default SQL Server instance.
        SERVERIP.Text = "(Local)"
        Password.Text = "sa"
    End Sub

    Private Sub R2_Click(sender As Object, e As EventArgs) Handles R2.Click
        ' Preset for a SQLEXPRESS named instance, the same one ExecCreate falls back to.
        SERVERIP.Text = "(Local)\SQLEXPRESS"
        Password.Text = "sa"
    End Sub

    Private Sub R3_Click(sender As Object, e As EventArgs) Handles R3.Click
        ' Preset for the bundled instance. OEM picks between the two name and password pairs.
        If OEM = 1 Then
            SERVERIP.Text = "(Local)\DBS"
            Password.Text = "DBS"
        Else
            SERVERIP.Text = "(Local)\KBDB"
            Password.Text = "<DB_PASSWORD>"
        End If
    End Sub

    ''' <summary>
    ''' Creates the folder, then applies three Allow rules for the given account: full control on
    ''' the folder itself, one rule inherited only by subfolders and one inherited only by files.
    ''' Together they cover the folder and everything created under it.
    ''' </summary>
    Public Shared Sub Lob_NewPath(ByVal Str_User As String, ByVal Str_Path As String)
        Dim dirSecurity As New System.Security.AccessControl.DirectorySecurity
        My.Computer.FileSystem.CreateDirectory(Str_Path)
        dirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(Str_User, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.InheritanceFlags.ContainerInherit, System.Security.AccessControl.PropagationFlags.InheritOnly, System.Security.AccessControl.AccessControlType.Allow))
        dirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(Str_User, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.InheritanceFlags.None, System.Security.AccessControl.PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow))
        dirSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(Str_User, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.InheritanceFlags.ObjectInherit, System.Security.AccessControl.PropagationFlags.InheritOnly, System.Security.AccessControl.AccessControlType.Allow))
        IO.Directory.SetAccessControl(Str_Path, dirSecurity)
    End Sub

    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing by the user is cancelled, so the program ends only through the exit paths: Close
        ' with confirmation, Jump, or End after an attempt.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True             ' Cancel the FormClosing event
        End If
    End Sub

    Private Sub BuildServer()
        Try
            Dim ServiceArray() As ServiceController
            ' Services named "SQL Server (X)" become server choices. "SQL Server (SQLEXPRESS)"
            ' becomes "(Local)\SQLEXPRESS", and the default instance MSSQLSERVER becomes
            ' "(Local)".
            ServiceArray = ServiceController.GetServices(System.Environment.MachineName)
            Dim Service As ServiceController
            For Each Service In ServiceArray
                If Service.DisplayName.IndexOf("SQL Server (") > -1 Then
                    Dim ServerName = Service.DisplayName.Replace("SQL Server (", "").Replace(")", "")
                    Dim Local As String
                    If ServerName = "MSSQLSERVER" Then
                        Local = "(Local)"
                    Else
                        Local = "(Local)\" & ServerName
                    End If
                    Me.SERVERIP.Items.Add(Local)
                End If
            Next
            ' With no instances found the server box is blank, so the first ExecCreate stops at
            ' the empty-server message. Otherwise the preset instance is selected whether or not
            ' it was among those found.
            If Me.SERVERIP.Items.Count = 0 Then
                Me.SERVERIP.Text = ""
            Else
                If OEM = 1 Then
                    Me.SERVERIP.Text = "(Local)\DBS"
                    Me.Password.Text = "DBS"
                Else
                    Me.SERVERIP.Text = "(Local)\KBDB"
                    Me.Password.Text = "<DB_PASSWORD>"
                End If
            End If
        Catch

        End Try
    End Sub


End Class
