Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports Microsoft.Win32

''' <summary>
''' Lays out a freshly installed blocker, as the installer's last step leaves it: the installer's
''' registry key and the four databases made from the shipped schema. The blocker's own SQLite
''' names are used for the files.
''' </summary>
Public Module Blocker
    Public ReadOnly DataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZenriDex"

    Public Function Database(name As String) As SqliteConnection
        Dim connection As New SqliteConnection("Data Source=" & DataFolder & "\" & name & ".db")
        connection.Open()
        Return connection
    End Function

    Public Function Query(name As String, sql As String) As Object
        Using connection = Database(name), command As New SqliteCommand(sql, connection)
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Empties the databases and the stored settings, so the next form starts from the defaults.</summary>
    Public Sub Install()
        Registry.LocalMachine.CreateSubKey("Software\ZenriDex\Blocker\Settings").SetValue("JustInstalled", "false")
        Directory.CreateDirectory(DataFolder)
        For Each name In {"data-app", "data-browser", "data-helper", "data-service"}
            Using connection = Database(name)
                For Each table In New SqliteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", connection).ExecuteReader().Cast(Of Common.DbDataRecord).Select(Function(r) r.GetString(0)).ToList()
                    Call New SqliteCommand("DROP TABLE " & table, connection).ExecuteNonQuery()
                Next
                Call New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", name & ".sql")), connection).ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>A new blocker window on a fresh install, made by the form's own constructor.</summary>
    Public Function Start() As Global.ZenriDex.ZenriDex
        Install()
        Return New Global.ZenriDex.ZenriDex()
    End Function

    ''' <summary>Calls a member of the form that the page or the tray reaches but a test can't name.</summary>
    Public Function CallPrivate(form As Object, name As String, ParamArray args As Object()) As Object
        Return form.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(form, args)
    End Function

    Public Function Field(form As Object, name As String) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static
        ' A WithEvents field is a property over a hidden field.
        Dim member = form.GetType().GetField(name, flags)
        Return If(member IsNot Nothing, member.GetValue(form), form.GetType().GetProperty(name, flags).GetValue(form))
    End Function
End Module
