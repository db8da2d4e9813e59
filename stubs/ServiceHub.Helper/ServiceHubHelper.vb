' Stand-in for ServiceHub.Helper.exe, the product's helper service, started beside the blocker. Only the
' switches the blocker and the 002 host send, one per run:
'   -first-run     the install's last step: writes the installer's key HKLM\Software\ZenriDex\Blocker\Settings
'                  (JustInstalled "false"), creates the data folder, applies schema\<db>.sql to the four
'                  databases and starts the blocker with -first-run (its window for the browser extensions).
'   -delete-stats  deletes the rows of every stats table in data-browser.db and data-helper.db.
'   -open-blocker  starts the blocker.
'   -pause         starts the blocker with "-pause CTMsgHostOrServiceHubHelper start" (the 002 host's pause message:
'                  the blocker then pauses all blocks for 10 minutes; without the third word it only prints usage).
' It listens on no pipe. Exit code 0 when done, 1 on an error (written to standard error), 2 for a bad switch.
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

Module ServiceHubHelper

    ' Built as the blocker and the 002 host build it, so all three open the same files. Under Mono, MONO_IOMAP maps
    ' the "\" for managed file calls only; SQLite takes it as it is (/usr/share\ZenriDex\data-app.db).
    ReadOnly dataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex"
    ReadOnly blocker As String = AppDomain.CurrentDomain.BaseDirectory & "ZenriDex Blocker.exe"

    Function Main(args As String()) As Integer
        Try
            Select Case If(args.Length > 0, args(0), "")
                Case "-first-run"
                    FirstRun()
                Case "-delete-stats"
                    DeleteStats()
                Case "-open-blocker"
                    Process.Start(blocker)
                Case "-pause"
                    Process.Start(blocker, "-pause CTMsgHostOrServiceHubHelper start")
                Case Else
                    Console.Error.WriteLine("Usage: ServiceHub.Helper.exe -first-run | -delete-stats | -open-blocker | -pause")
                    Return 2
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Return 1
        End Try
    End Function

    Private Sub FirstRun()
        ' The blocker reads this key in the same view (EnsureNotWaitingOnFirstLaunch); only "true" stops it.
        Dim view As RegistryView = If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)
        Using key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view).CreateSubKey("Software\ZenriDex\Blocker\Settings")
            key.SetValue("JustInstalled", "false")
        End Using

        Directory.CreateDirectory(dataFolder)
        For Each db As String In {"data-app", "data-browser", "data-helper", "data-service"}
            ' Each schema file is a list of CREATE TABLE IF NOT EXISTS and PRAGMA statements, run as one batch.
            Dim schema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", db & ".sql"))
            Using connection As SqliteConnection = OpenDatabase(db), command As New SqliteCommand(schema, connection)
                command.ExecuteNonQuery()
            End Using
        Next

        Process.Start(blocker, "-first-run")
    End Sub

    Private Sub DeleteStats()
        For Each db As String In {"data-browser", "data-helper"}
            Using connection As SqliteConnection = OpenDatabase(db)
                Dim tables As New List(Of String)
                Using command As New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table' AND name LIKE $prefix", connection)
                    command.Parameters.AddWithValue("$prefix", "stats%")
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        While reader.Read()
                            tables.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
                ' A table name cannot be a parameter; these come from the database's own list, quoted.
                For Each table As String In tables
                    Using command As New SqliteCommand("DELETE FROM """ & table.Replace("""", """""") & """", connection)
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        Next
    End Sub

    Private Function OpenDatabase(db As String) As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & dataFolder & "\" & db & ".db")
        connection.Open()
        Return connection
    End Function

End Module
