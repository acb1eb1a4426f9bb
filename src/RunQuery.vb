Imports Microsoft.Win32
Imports System.Xml
Imports System.Data.common
Imports System.Data.SqlClient
Imports System.IO
Imports Scripting
''' <summary>
''' Runs every SQL script file from a local Queries folder against one or more SQL Server databases
''' and logs the outcome of each file. The Load handler drives everything. GetDbInformation finds
''' the server and database, first from the registry and then from an XML settings file.
''' GetOrgDatabase then fills the grid with one row per organization database, or Load puts a single
''' row there. Load next loops over the grid rows, pairing OpenConnection with UpdateQueries. It
''' finishes by copying the day's log to the Desktop and ending the application. The class fields
''' are shared state between these steps, so the call order in Load matters.
''' </summary>
Public Class RunQuery
    Dim Respath_Xml As String = ""
    ''' <summary>
    ''' Reg1 and Reg2 only test whether the LoginInfo key exists in either hive; RegKey holds
    ''' whichever key is being read at the moment.
    ''' </summary>
    Dim Reg1, Reg2, RegKey As RegistryKey
    Dim Enc_ServerIp As String = ""
    Dim Enc_Database As String = ""
    ''' <summary>
    ''' Decrypted server and database names. They are filled by the registry or XML branches, used
    ''' as the default grid row, and appended to DbInfo.Txt at the end.
    ''' </summary>
    Dim ServerIp As String = ""
    Dim Database As String = ""
    ''' <summary>
    ''' These come unencrypted from the app settings and are shared by OpenConnection and
    ''' GetOrgDatabase.
    ''' </summary>
    Dim Username As String = ""
    Dim Password As String = ""
    Dim Con As SqlConnection
    Dim ExecuteCmd As SqlCommand
    Dim Fso As FileSystemObject = New FileSystemObjectClass
    Dim Ts As TextStream
    Dim AppPath As String = ""
    ''' <summary>
    ''' Stays 0 unless a registry value or the XML file supplies a count; only a value above 1 makes
    ''' Load read the organization list.
    ''' </summary>
    Dim OrgCount As Integer = 0
    Dim orgDbCon As SqlConnection
    Dim Orgstring As String = ""
    Dim OrgDs As DataSet = New DataSet
    Dim Da As SqlDataAdapter
    Dim I As Integer = 0
    ''' <summary>
    ''' Set by any failed script in UpdateQueries and reset at its end, so each database gets its
    ''' own success line.
    ''' </summary>
    Dim ErrorOccur As Boolean = False
    Private Sub RunQuery_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The log is written next to the executable and later copied to the Desktop by
            ' CopyTo_TargetFolder.
            AppPath = My.Application.Info.DirectoryPath
            Username = Configuration.ConfigurationManager.AppSettings("Username")
            Password = Configuration.ConfigurationManager.AppSettings("Password")
            ' Must run before the branch below, because it sets ServerIp, Database and OrgCount.
            GetDbInformation()
            ' With several organizations, each grid row gets the same server and a database name
            ' from sysorgdata; otherwise the grid holds one row built from the values just read.
            If OrgCount > 1 Then
                GetOrgDatabase(ServerIp, Username, Password)
            Else
                SprDbList.ActiveSheet.Rows.Count = 1
                SprDbList.ActiveSheet.Cells(0, 0).Text = ServerIp
                SprDbList.ActiveSheet.Cells(0, 1).Text = Database
            End If
            ' Log file names carry the current date as two-digit day, month and year, so runs on
            ' the same day append to one file.
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "=============================================================================================================================================================================================================================================================================")
            ' Each grid row is one server/database pair; the pair is logged, connected to, and
            ' sent through every script.
            For I = 0 To (SprDbList.ActiveSheet.Rows.Count - 1)
                WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "")
                WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "Server Name=" & SprDbList.ActiveSheet.Cells(I, 0).Text)
                WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "DataBase=" & SprDbList.ActiveSheet.Cells(I, 1).Text)
                OpenConnection(SprDbList.ActiveSheet.Cells(I, 0).Text, SprDbList.ActiveSheet.Cells(I, 1).Text)
                ' OpenConnection reports its own failures in a message box, so checking the state
                ' here skips scripts for a database that did not open.
                If Con.State = ConnectionState.Open Then UpdateQueries("Queries")
                If Con.State = ConnectionState.Open Then
                    Con.Close()
                End If
            Next
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "  ")
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "=============================================================================================================================================================================================================================================================================")
            ' DbInfo.Txt is appended to on every run, so it builds up one Serverip/Database pair
            ' per run.
            WriteToTextFile(AppDomain.CurrentDomain.BaseDirectory & "DbInfo.Txt", "Serverip=" & ServerIp)
            WriteToTextFile(AppDomain.CurrentDomain.BaseDirectory & "DbInfo.Txt", "Database=" & Database)
            ' The End statement after this call terminates the process, so the form never stays
            ' open for the user.
            CopyTo_TargetFolder()
            End
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Resolves the server, database and organization count. It tries registry keys under
    ''' CurrentUser and LocalMachine, LoginInfo and its Org1 subkey, in a fixed order of fallbacks,
    ''' and uses an XML settings file when neither LoginInfo key exists or registry access is
    ''' refused. Value names are stored encrypted, so each lookup passes Encrypt(name) and decrypts
    ''' the result.
    ''' </summary>
    Public Sub GetDbInformation()
        Try
            Reg1 = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
            Reg2 = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
            ' Enters the registry path when either hive has the key; otherwise the XML branch at
            ' the bottom is used.
            If Reg1 IsNot Nothing Or Reg2 IsNot Nothing Then
                ' CurrentUser takes precedence; the LocalMachine key is used only when the
                ' CurrentUser key is missing.
                RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                If RegKey Is Nothing Then
                    RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                    ' A missing NoofOrg value defaults to Encrypt("1"), which decrypts back to
                    ' "1", so the count defaults to one organization.
                    OrgCount = CShort(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))))
                    ' With one organization, Server and Database sit directly under LoginInfo;
                    ' with more, they are read from the Org1 subkey.
                    If Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))) = 1 Then  'Check wheather the one organization or more
                        Enc_ServerIp = RegKey.GetValue(Me.Encrypt("Server"))
                        Enc_Database = RegKey.GetValue(Me.Encrypt("Database"))
                        ' Both encrypted values must be non-empty; otherwise the user is told and
                        ' the method returns with ServerIp and Database unchanged.
                        If Not (Enc_ServerIp = "") And Not (Enc_Database = "") Then

                            ServerIp = Me.Decrypt(Enc_ServerIp)
                            Database = Me.Decrypt(Enc_Database)


                        Else
                            MessageBox.Show("Servername Or Databasename not a Empty", "DB Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If
                    Else
                        RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                        OrgCount = CShort(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))))
                        ' Only Org1 is read here; the other organizations' databases are listed
                        ' later from sysorgdata on this server.
                        RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo\" & "Org" & 1, True)
                        If RegKey IsNot Nothing Then
                            If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                            End If
                        Else
                            ' When LocalMachine has no Org1 subkey, the count and Org1 values are
                            ' taken from the CurrentUser hive instead.
                            RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                            If RegKey IsNot Nothing Then OrgCount = CShort(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))))
                            RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo\" & "Org" & 1, True)
                            If RegKey IsNot Nothing Then
                                If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                    ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                    Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                                End If
                            End If
                        End If

                    End If
                Else
                    ' This branch runs when the CurrentUser LoginInfo key exists; a CurrentUser
                    ' Org1 subkey decides which path follows.
                    RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo\" & "Org" & 1, True)

                    ' Without Org1, the server is read from CurrentUser LoginInfo, then from
                    ' LocalMachine LoginInfo, then from the XML file, each tried only when the one
                    ' before gave a blank server.
                    If RegKey Is Nothing Then
                        RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                        OrgCount = CShort(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))))
                        If RegKey IsNot Nothing Then
                            If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                            Else
                                RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                                If RegKey IsNot Nothing Then
                                    If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                        ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                        Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                                    Else
                                        ' The drive root is cut from SystemRoot up to and
                                        ' including its first backslash, e.g. "C:\Windows" gives
                                        ' InStr 3 and "C:\", so the file looked for is
                                        ' "C:\Ws_RegSettings.Xml".
                                        If File.Exists(Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml") Then
                                            Respath_Xml = Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml"
                                            Exe_GetLoginInfoFromXml(Respath_Xml)
                                        Else
                                            ' Fallback settings file in the Windows system
                                            ' directory.
                                            Respath_Xml = Environment.SystemDirectory & "\RegSettings.Xml"
                                            Exe_GetLoginInfoFromXml(Respath_Xml)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when the CurrentUser LoginInfo key cannot be reopened;
                            ' LocalMachine LoginInfo is used directly, with no XML fallback.
                            RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                            If RegKey IsNot Nothing Then
                                If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                    ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                    Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                                End If
                            End If
                        End If
                    Else
                        ' With a CurrentUser Org1 subkey, the count comes from LoginInfo and the
                        ' server and database from Org1.
                        RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo", True)
                        OrgCount = CShort(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("NoofOrg"), Encrypt("1")))))
                        RegKey = Registry.CurrentUser.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo\" & "Org" & 1, True)
                        If RegKey IsNot Nothing Then
                            If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                            End If
                        Else
                            ' Org1 is looked for under LocalMachine as a last registry choice.
                            RegKey = Registry.LocalMachine.OpenSubKey("Software\Fennoren\DShopaid\LoginInfo\" & "Org" & 1, True)
                            If RegKey IsNot Nothing Then
                                If Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), "")))) <> "" Then
                                    ServerIp = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Server"), ""))))
                                    Database = Trim(Decrypt(CStr(RegKey.GetValue(Me.Encrypt("Database"), ""))))
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' Neither hive has LoginInfo, so the settings come only from the XML file, using
                ' the same drive-root-then-system-directory order as above.
                If File.Exists(Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml") Then
                    Respath_Xml = Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml"
                    Exe_GetLoginInfoFromXml(Respath_Xml)
                Else
                    Respath_Xml = Environment.SystemDirectory & "\RegSettings.Xml"
                    Exe_GetLoginInfoFromXml(Respath_Xml)
                End If

            End If
        Catch ex As Exception
            ' An access-denied registry error is matched on its upper-cased message text and sends
            ' the lookup to the XML file; any other error is only shown.
            If UCase(ex.Message) = "REQUESTED REGISTRY ACCESS IS NOT ALLOWED." Then
                If File.Exists(Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml") Then
                    Respath_Xml = Mid(Environment.GetEnvironmentVariable("SystemRoot"), 1, InStr(Environment.GetEnvironmentVariable("SystemRoot"), "\")) & "Ws_RegSettings.Xml"
                    Exe_GetLoginInfoFromXml(Respath_Xml)
                Else
                    Respath_Xml = Environment.SystemDirectory & "\RegSettings.Xml"
                    Exe_GetLoginInfoFromXml(Respath_Xml)
                End If
            Else
                MessageBox.Show(ex.Message, "GetDbInforamtion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Loads the XML file into a DataSet and takes Server, Database and NoOforg from the first row
    ''' of every table that has them, decrypting each value. A later table overwrites values found
    ''' in an earlier one. Errors are only shown, leaving the fields as they were.
    ''' </summary>
    Private Sub Exe_GetLoginInfoFromXml(ByVal ExeRegSettingPath As String)
        Dim Ds As DataSet
        Dim I As Integer
        Try
            Ds = New DataSet
            Dim XmlSettings As New XmlReaderSettings
            ' DTD processing is ignored and no resolver is set, so the reader fetches no external
            ' entities or documents.
            XmlSettings.DtdProcessing = DtdProcessing.Ignore
            XmlSettings.XmlResolver = Nothing
            Using Reader As XmlReader = XmlReader.Create(ExeRegSettingPath, XmlSettings)
                Ds.ReadXml(Reader, XmlReadMode.Auto)
            End Using
            ' Only the first row of each table is read; extra rows are ignored.
            If Ds.Tables.Count > 0 Then
                For I = 0 To Ds.Tables.Count - 1

                    If Ds.Tables(I).Rows.Count > 0 Then
                        If Ds.Tables(I).Columns.Contains("Server") = True Then
                            If IsDBNull(Ds.Tables(I).Rows(0)("Server")) = False Then
                                ServerIp = Me.Decrypt(Ds.Tables(I).Rows(0)("Server"))
                            End If
                        End If
                        If Ds.Tables(I).Columns.Contains("Database") = True Then
                            If IsDBNull(Ds.Tables(I).Rows(0)("Database")) = False Then
                                Database = Me.Decrypt(Ds.Tables(I).Rows(0)("Database"))
                            End If
                        End If
                        If Ds.Tables(I).Columns.Contains("NoOforg") = True Then
                            If IsDBNull(Ds.Tables(I).Rows(0)("NoOforg")) = False Then
                                ' The decrypted text is converted implicitly to Integer when
                                ' assigned.
                                OrgCount = Me.Decrypt(Ds.Tables(I).Rows(0)("NoOforg"))
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Function Encrypt(ByVal S As String) As String
        Dim I As Integer
        Dim X As Integer = 1
        For I = 1 To Len(S)
            Encrypt = Encrypt & Chr(Asc(Mid(S, I, 1)) + ((I + 1) * X))
            X = X * -1
        Next
    End Function
    ''' <summary>
    ''' Exact inverse of Encrypt: the same alternating offsets are applied with opposite signs, so
    ''' "C?" becomes "AB" again.
    ''' </summary>
    Public Function Decrypt(ByVal S As String) As String
        Dim I As Integer
        Dim X As Integer = 1
        For I = 1 To Len(S)
            Decrypt = Decrypt & Chr(Asc(Mid(S, I, 1)) - ((I + 1) * X))
            X = X * -1
        Next
    End Function
    ''' <summary>
    ''' Runs each .txt file in the named folder under the base directory, then the .txt files in
    ''' each of its immediate subfolders, on the open connection Con. Each file's whole text is sent
    ''' as one command. Failures are retried once or logged with the file name, and the loop goes on
    ''' with the next file.
    ''' </summary>
    Public Sub UpdateQueries(ByVal Queries As String)
        Dim Str As String = ""
        Dim Str1 As String = ""
        Dim QueryPath As String = ""
        Dim qrypath As String = ""

        ' The folder is resolved from the base directory, not from AppPath, although the log uses
        ' AppPath.
        QueryPath = AppDomain.CurrentDomain.BaseDirectory
        QueryPath = QueryPath & Queries
        Try
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "  ")
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "Query Updation Strating Time : " & Now)
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "  ")
            ' Root files run before any subfolder, in the order GetFiles returns them; the code
            ' does not sort them.
            If IO.Directory.Exists(QueryPath) Then
                Dim NoOfFilesInRoot As Integer = Directory.GetFiles(QueryPath, "*.txt").Length
                If NoOfFilesInRoot > 0 Then
                    Dim DirFiles As DirectoryInfo = New DirectoryInfo(QueryPath)
                    Dim File() As FileInfo = DirFiles.GetFiles("*.txt")
                    For Each FileName As FileInfo In File
                        Try
                            ExecuteCmd = New SqlCommand
                            Str = IO.File.ReadAllText(QueryPath & "\" & FileName.Name)
                            ExecuteCmd.CommandText = Str
                            ExecuteCmd.Connection = Me.Con
                            ' A timeout of zero lets a long script run without limit.
                            ExecuteCmd.CommandTimeout = 0
                            ExecuteCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            ' Existing objects are retried as ALTER. Replace with count 1 changes
                            ' only the first CREATE, matched without regard to case, e.g. "create
                            ' procedure P" becomes "ALTER procedure P".
                            If ex.Message.Contains("There is already an object named") Then
                                Str1 = Replace(Str, "CREATE", "ALTER", , 1, CompareMethod.Text)
                                ExecuteCmd.CommandText = Str1
                                ExecuteCmd.Connection = Me.Con
                                ExecuteCmd.CommandTimeout = 0
                                Try
                                    ExecuteCmd.ExecuteNonQuery()
                                Catch exep As Exception
                                    ErrorOccur = True
                                    WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", FileName.Name & " :" & exep.Message)
                                    GoTo j
                                End Try

                            ElseIf ex.Message.Contains("Invalid object name") Then
                                ' A missing object is retried by turning the first ALTER into
                                ' CREATE.
                                Str1 = Replace(Str, "ALTER", "CREATE", , 1, CompareMethod.Text)
                                ExecuteCmd.CommandText = Str1
                                ExecuteCmd.Connection = Me.Con
                                ExecuteCmd.CommandTimeout = 0
                                Try
                                    ExecuteCmd.ExecuteNonQuery()
                                Catch exep As Exception
                                    ErrorOccur = True
                                    WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", FileName.Name & " :" & exep.Message)
                                    GoTo j
                                End Try

                            Else
                                ' Any other error is logged with the file name, and that file is
                                ' not retried.
                                ErrorOccur = True
                                WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", FileName.Name & " :" & ex.Message)
                                GoTo j
                            End If
                        End Try
' Jump target that moves on to the next root file after a logged failure.
j:

                    Next
                End If
            End If


            ' Only one level of subfolders is searched. If the Queries folder is missing, this
            ' call throws and the outer handler logs the message in place of the end-time lines.
            Dim Dir() As String = Directory.GetDirectories(QueryPath)
            For Each qrypath In Dir
                If IO.Directory.Exists(qrypath) Then
                    Dim NoOfFilesInRoot As Integer = Directory.GetFiles(qrypath, "*.txt").Length
                    If NoOfFilesInRoot > 0 Then
                        Dim DirFiles As DirectoryInfo = New DirectoryInfo(qrypath)
                        Dim File() As FileInfo = DirFiles.GetFiles("*.txt")
                        For Each FileName As FileInfo In File
                            Try
                                ExecuteCmd = New SqlCommand
                                Str = IO.File.ReadAllText(qrypath & "\" & FileName.Name)
                                ExecuteCmd.CommandText = Str
                                ExecuteCmd.Connection = Me.Con
                                ExecuteCmd.CommandTimeout = 0
                                ExecuteCmd.ExecuteNonQuery()
                            Catch ex As Exception
                                If ex.Message.Contains("There is already an object named") Then
                                    Str1 = Replace(Str, "CREATE", "ALTER", , 1, CompareMethod.Text)
                                    ExecuteCmd.CommandText = Str1
                                    ExecuteCmd.Connection = Me.Con
                                    ExecuteCmd.CommandTimeout = 0
                                    Try
                                        ExecuteCmd.ExecuteNonQuery()
                                    Catch exep As Exception
                                        ErrorOccur = True
                                        WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", qrypath & "\" & FileName.Name & " :" & exep.Message)
                                        GoTo k
                                    End Try

                                ElseIf ex.Message.Contains("Invalid object name") Then
                                    Str1 = Replace(Str, "ALTER", "CREATE", , 1, CompareMethod.Text)
                                    ExecuteCmd.CommandText = Str1
                                    ExecuteCmd.Connection = Me.Con
                                    ExecuteCmd.CommandTimeout = 0
                                    Try
                                        ExecuteCmd.ExecuteNonQuery()
                                    Catch exep As Exception
                                        ErrorOccur = True
                                        WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", qrypath & "\" & FileName.Name & " :" & exep.Message)
                                        GoTo k
                                    End Try
                                Else
                                    ErrorOccur = True
                                    WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", qrypath & "\" & FileName.Name & " :" & ex.Message)
                                    GoTo k
                                End If
                            End Try
k:
                        Next
                    End If
                End If
            Next
            ' The success line is written only when no file failed for this database.
            If Not ErrorOccur Then
                WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "All Queries Updated Successfully  ")
            End If

            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "  ")
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "Query Updation End Time : " & Now)
            ' Reset so the next database starts without the earlier failure flag.
            ErrorOccur = False
        Catch ex As Exception

            ' Errors outside the per-file handlers only go to the log, so Load carries on with the
            ' next database.
            WriteToTextFile(AppPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Builds a SQL login connection from the given server and database plus the shared
    ''' credentials, and stores it in Con for UpdateQueries. On failure a message box is shown and
    ''' Con is left unopened.
    ''' </summary>
    Public Sub OpenConnection(ByVal Serverip As String, ByVal Database As String)

        Try
            Dim ConBuilder As New SqlConnectionStringBuilder
            ConBuilder.DataSource = Serverip
            ConBuilder.InitialCatalog = Database
            ConBuilder.UserID = Username
            ConBuilder.Password = Password
            Con = New SqlConnection(ConBuilder.ConnectionString)
            Con.Open()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "OpenConnection", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one line to the file, creating it if absent. The file is opened and closed on each
    ''' call, so every line is written out at once. Failures are shown in a message box and not
    ''' rethrown.
    ''' </summary>
    Public Sub WriteToTextFile(ByVal path As String, ByVal strData As String)
        Try
            Dim sw As StreamWriter
            If Not File.Exists(path) Then
                Try
                    sw = File.CreateText(path)
                    sw.WriteLine(strData)
                    sw.Flush()
                    sw.Close()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "WriteToTextFile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Try
            Else
                sw = File.AppendText(path)
                sw.WriteLine(strData)
                sw.Flush()
                sw.Close()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "WriteToTextFile", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the Queries folder under the base directory along with everything in it, when it
    ''' exists.
    ''' </summary>
    Public Sub DeleteFolder()
        If IO.Directory.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Queries") Then
            IO.Directory.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "Queries", True)
        End If

    End Sub

    Public Sub CopyTo_TargetFolder()
        Dim DestiNationPath As String = ""
        Try
            DestiNationPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
            ' File.Copy without overwrite throws when the target exists, so an earlier copy from
            ' the same day is removed first.
            If File.Exists(DestiNationPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt") Then
                File.Delete(DestiNationPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt")
            End If
            File.Copy(My.Application.Info.DirectoryPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", DestiNationPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt")
            MessageBox.Show("Query Log Path -" & DestiNationPath & "\QueryLog" & Format(Today, "ddMMyy") & ".txt", "Save Error Log", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Save Error Log", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the Db column of sysorgdata from the master database on the given server and writes
    ''' one grid row per result, each with the same server. The parameters shadow the class
    ''' credentials of the same names. Errors are shown, leaving the grid as it was.
    ''' </summary>
    Public Sub GetOrgDatabase(ByVal Server As String, ByVal Username As String, ByVal Password As String)
        Dim I As Integer = 0
        Try
            Dim OrgConBuilder As New SqlConnectionStringBuilder
            OrgConBuilder.DataSource = Server
            OrgConBuilder.InitialCatalog = "master"
            OrgConBuilder.UserID = Username
            OrgConBuilder.Password = Password
            orgDbCon = New SqlConnection(OrgConBuilder.ConnectionString)
            orgDbCon.Open()
            Orgstring = "select Db from sysorgdata"
            Da = New SqlDataAdapter(Orgstring, orgDbCon)
            Da.Fill(OrgDs)
            orgDbCon.Close()
            ' The grid is sized to the row count first, so every index set in the loop exists.
            SprDbList.ActiveSheet.Rows.Count = OrgDs.Tables(0).Rows.Count
            For I = 0 To (OrgDs.Tables(0).Rows.Count - 1)
                SprDbList.ActiveSheet.Cells(I, 0).Text = Server
                SprDbList.ActiveSheet.Cells(I, 1).Text = OrgDs.Tables(0).Rows(I).Item(0)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GetOrgDatabase", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub


End Class
