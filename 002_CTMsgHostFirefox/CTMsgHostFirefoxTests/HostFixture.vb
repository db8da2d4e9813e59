Imports System.Data.SQLite
Imports System.Reflection
Imports CTMsgHostFirefox
Imports Newtonsoft.Json.Linq

' The module keeps its state in shared fields, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the host module's own private fields and routines by name (nothing in the module was
''' opened for the tests), and points its three connections at fresh databases, made from the
''' project's schema files, in a temporary folder.
''' </summary>
Public MustInherit Class HostFixture
    Implements IDisposable

    Private Shared ReadOnly M As Type = GetType(CTMsgHostChromeModule)
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ctmsghost-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Db As New Dictionary(Of String, SQLiteConnection)

    Protected Sub New()
        Directory.CreateDirectory(folder)
        For Each name As String In {"app", "browser", "helper"}
            Dim c As New SQLiteConnection("Data Source=" & Path.Combine(folder, "data-" & name & ".db") & ";Version=3;")
            c.Open()
            Exec(c, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema", "data-" & name & ".sql")))
            Db(name) = c
            SetField("db" & StrConv(name, VbStrConv.ProperCase), c)
        Next
        SetField("currentSettings", New Settings)
    End Sub

    Protected Shared Function GetField(name As String) As Object
        Return M.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Protected Shared Sub SetField(name As String, value As Object)
        M.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    Protected Shared Sub CallHost(name As String)
        M.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    Protected Shared Function Exec(c As SQLiteConnection, sql As String, ParamArray values() As Object) As Object
        Using cmd As New SQLiteCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Local seconds since 1970, the host's date keys.</summary>
    Protected Shared Function Key(d As Date) As Long
        Return CLng(d.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
    End Function

    ''' <summary>The browser string the module builds for these blocks, parsed.</summary>
    Protected Shared Function Frame(blocks As Dictionary(Of String, Block), Optional settings As Settings = Nothing) As JObject
        settings = If(settings, New Settings)
        settings.Blocks = blocks
        SetField("currentSettings", settings)
        CallHost("SetBrowserString")
        Return JObject.Parse(CStr(GetField("browserString")))
    End Function

    Protected Shared Function Info(frame As JObject, block As String) As JObject
        Return CType(frame("blockListInfo")("blocks")(block), JObject)
    End Function

    Protected Shared Function Continuous(breakValue As String, ParamArray web() As String) As Block
        Return New Block With {.Enabled = "true", .Type = "continuous", .StartTime = "2024,1,1,0,0", .Break = breakValue, .Users = "all", .Lock = "none", .Web = web.ToList()}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c As SQLiteConnection In Db.Values
            c.Dispose()
        Next
        SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
