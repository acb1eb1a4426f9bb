' Tests of RunSetupQueries' jobs, each through a New RunQuery and its own methods. Run by Mono under
' Xvfb with MONO_IOMAP=all, with the SQL Server stand-in (stubs/SqlServer) listening on
' 127.0.0.1,<SQLSERVER_PORT> and keeping its databases in the folder SQLSERVER_DATA, and HOME at an
' empty folder: Mono keeps the CurrentUser registry under $HOME/.mono/registry.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Mono.Data.Sqlite
Imports RunSetupQueries

Module Tests
    Const LoginInfo As String = "Software\Fennoren\DShopaid\LoginInfo"
    ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    ReadOnly Server As String = "127.0.0.1," & Environment.GetEnvironmentVariable("SQLSERVER_PORT")
    ReadOnly DataFolder As String = Environment.GetEnvironmentVariable("SQLSERVER_DATA")
    ReadOnly Queries As String = AppDomain.CurrentDomain.BaseDirectory & "Queries"
    ReadOnly Log As String = Path.Combine(Home, "QueryLog" & Format(Today, "ddMMyy") & ".txt")
    Dim Passed As Integer = 0
    Dim Failed As Integer = 0

    Function Main() As Integer
        Environment.SetEnvironmentVariable("SystemRoot", Nothing)
        Directory.SetCurrentDirectory(Home)
        File.WriteAllText(Path.Combine(DataFolder, "Shop.db"), "")
        Run("settings from the registry, one organisation", AddressOf RegistryOneOrganisation)
        Run("settings from the registry, several organisations", AddressOf RegistrySeveralOrganisations)
        Run("settings from Ws_RegSettings.Xml when no key exists", AddressOf SettingsFromXml)
        Run("the log writer creates the file, then appends", AddressOf LogWriter)
        Run("DeleteFolder removes Queries beside the exe", AddressOf DeleteQueries)
        Run("UpdateQueries runs the root and subfolder files", AddressOf QueriesCreateTables)
        Run("UpdateQueries retries CREATE as ALTER and ALTER as CREATE", AddressOf QueriesRetry)
        Run("UpdateQueries logs a failing file", AddressOf QueriesError)
        Run("GetOrgDatabase lists master's sysorgdata", AddressOf OrganisationDatabases)
        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        Return If(Failed = 0, 0, 1)
    End Function

    Private Sub Run(ByVal Name As String, ByVal Test As Func(Of Boolean))
        Dim Ok As Boolean = False
        Try
            Ok = Test()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
        If Ok Then Passed += 1 Else Failed += 1
        Console.WriteLine(If(Ok, "PASS ", "FAIL ") & Name)
    End Sub

    Private Function Field(ByVal Name As String) As FieldInfo
        Return GetType(RunQuery).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance)
    End Function

    Private Function Settings(ByVal Form As RunQuery) As String
        Form.GetDbInformation()
        Return Field("OrgCount").GetValue(Form) & " " & Field("ServerIp").GetValue(Form) & " " & Field("Database").GetValue(Form)
    End Function

    Private Function RegistryOneOrganisation() As Boolean
        Dim Form As New RunQuery
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(LoginInfo)
            Key.SetValue(Form.Encrypt("NoofOrg"), Form.Encrypt("1"))
            Key.SetValue(Form.Encrypt("Server"), Form.Encrypt("127.0.0.1,1433"))
            Key.SetValue(Form.Encrypt("Database"), Form.Encrypt("Shop"))
        End Using
        Try
            Return Settings(Form) = "1 127.0.0.1,1433 Shop"
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(LoginInfo)
        End Try
    End Function

    Private Function RegistrySeveralOrganisations() As Boolean
        Dim Form As New RunQuery
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(LoginInfo)
            Key.SetValue(Form.Encrypt("NoofOrg"), Form.Encrypt("2"))
        End Using
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(LoginInfo & "\Org1")
            Key.SetValue(Form.Encrypt("Server"), Form.Encrypt("Head"))
            Key.SetValue(Form.Encrypt("Database"), Form.Encrypt("Main"))
        End Using
        Try
            Return Settings(Form) = "2 Head Main"
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(LoginInfo)
        End Try
    End Function

    Private Function SettingsFromXml() As Boolean
        Dim Form As New RunQuery
        Dim Xml As XElement = <LoginInfo><Settings>
                                  <Server><%= Form.Encrypt("127.0.0.1,1433") %></Server>
                                  <Database><%= Form.Encrypt("Shop") %></Database>
                                  <NoOforg><%= Form.Encrypt("1") %></NoOforg>
                              </Settings></LoginInfo>
        Xml.Save("Ws_RegSettings.Xml")
        Return Settings(Form) = "1 127.0.0.1,1433 Shop"
    End Function

    Private Function LogWriter() As Boolean
        Dim Form As New RunQuery
        Dim FileName As String = Path.Combine(Home, "Writer.txt")
        Form.WriteToTextFile(FileName, "first")
        Form.WriteToTextFile(FileName, "second")
        Return String.Join("|", File.ReadAllLines(FileName)) = "first|second"
    End Function

    Private Function DeleteQueries() As Boolean
        Directory.CreateDirectory(Path.Combine(Queries, "Sub"))
        File.WriteAllText(Path.Combine(Queries, "Sub", "a.txt"), "")
        Dim Form As New RunQuery
        Form.DeleteFolder()
        Return Not Directory.Exists(Queries)
    End Function

    ' Lays out Queries beside the exe (name, text, name, text, ...), runs UpdateQueries on the
    ' database Shop of the stand-in and returns the log.
    Private Function UpdateQueries(ByVal ParamArray Files() As String) As String
        Dim Form As New RunQuery
        Form.DeleteFolder()
        File.Delete(Log)
        For I As Integer = 0 To Files.Length - 1 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Queries, Files(I))))
            File.WriteAllText(Path.Combine(Queries, Files(I)), Files(I + 1))
        Next
        Field("AppPath").SetValue(Form, Home)
        Form.OpenConnection(Server, "Shop")
        Form.UpdateQueries("Queries")
        Return File.ReadAllText(Log)
    End Function

    Private Function Scalar(ByVal Database As String, ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
        Using Con As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Database & ".db"))
            Con.Open()
            Using Cmd As New SqliteCommand(Sql, Con)
                For I As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("@p" & I, Values(I))
                Next
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function QueriesCreateTables() As Boolean
        Dim Text As String = UpdateQueries("root.txt", "create table Root(a)", "Sub/nested.txt", "create table Nested(a)")
        Return Text.Contains("Query Updation Strating Time") AndAlso Text.Contains("All Queries Updated Successfully") AndAlso
            Text.Contains("Query Updation End Time") AndAlso
            Scalar("Shop", "select count(*) from sqlite_master where name in (@p0, @p1)", "Root", "Nested") = 2
    End Function

    Private Function QueriesRetry() As Boolean
        Scalar("Shop", "create view Existing as select 1 as x")
        Dim Text As String = UpdateQueries("existing.txt", "create view Existing as select 'two' as x", "missing.txt", "alter view Missing as select 3 as x")
        Return Text.Contains("All Queries Updated Successfully") AndAlso
            Scalar("Shop", "select x from Existing") = "two" AndAlso Scalar("Shop", "select x from Missing") = 3
    End Function

    Private Function QueriesError() As Boolean
        Dim Text As String = UpdateQueries("Sub/broken.txt", "create tabel Broken(a)")
        Return Text.Contains("broken.txt :near ""tabel"": syntax error") AndAlso Not Text.Contains("All Queries Updated Successfully")
    End Function

    Private Function OrganisationDatabases() As Boolean
        Scalar("master", "create table sysorgdata(Db text)")
        Scalar("master", "insert into sysorgdata values (@p0), (@p1)", "Shop", "Branch")
        Dim Form As New RunQuery
        Form.GetOrgDatabase(Server, "user", "password")
        Dim Sheet As FarPoint.Win.Spread.SheetView = CType(GetType(RunQuery).GetProperty("SprDbList", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), FarPoint.Win.Spread.FpSpread).ActiveSheet
        Return Sheet.Rows.Count = 2 AndAlso Sheet.Cells(0, 0).Text = Server AndAlso Sheet.Cells(1, 0).Text = Server AndAlso
            Sheet.Cells(0, 1).Text = "Shop" AndAlso Sheet.Cells(1, 1).Text = "Branch"
    End Function
End Module
