' Stand-in for CTHostInstaller.exe, the product's installer of the browser native-messaging host (the 002
' project, CTMsgHostFirefox.exe, built beside it). Called as CTHostInstaller.exe "<browser>" true|false
' (InstallBrowserExt, RefreshBrowser, FirstRun): it writes the host's manifest beside itself, pointing at
' CTMsgHostFirefox.exe in its folder, and the default value of
' HKCU\Software\<browser vendor path>\NativeMessagingHosts\com.zenridex.ctmsghost pointing at the manifest.
' It restarts no browser. Exit code as the callers read it (RefreshBrowser restarts the browser only on 1):
' 1 when asked to refresh ("true") and the registration was written, 0 for "false", 2 for an unknown browser
' or missing arguments, 3 when the registration could not be written (written to standard error).
Imports Microsoft.Win32

Module CTHostInstaller

    Const HostName As String = "com.zenridex.ctmsghost"

    ' The blocker's browser names (StartBrowser) start with one of these families, e.g. chromebeta, operagx.
    ' The browser reads its hosts under this vendor path; Opera and the other Chromium browsers read Chrome's.
    ReadOnly vendorPaths As New Dictionary(Of String, String) From {
        {"msedge", "Microsoft\Edge"}, {"brave", "BraveSoftware\Brave-Browser"},
        {"chrome", "Google\Chrome"}, {"opera", "Google\Chrome"}, {"vivaldi", "Google\Chrome"}, {"sidekick", "Google\Chrome"},
        {"arc", "Google\Chrome"}, {"ecosia", "Google\Chrome"}, {"comet", "Google\Chrome"},
        {"firefox", "Mozilla"}, {"librewolf", "Mozilla"}, {"zen", "Mozilla"}, {"floorp", "Mozilla"}, {"mullvad", "Mozilla"}}

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: CTHostInstaller.exe ""<browser>"" true|false")
            Return 2
        End If
        Dim browser As String = args(0).ToLowerInvariant()
        Dim refresh As Boolean = args.Length > 1 AndAlso args(1).ToLowerInvariant() = "true"
        Dim family As String = vendorPaths.Keys.FirstOrDefault(Function(f) browser.StartsWith(f))
        If family Is Nothing Then
            Console.Error.WriteLine("Unknown browser: " & args(0))
            Return 2
        End If

        Try
            Dim isFirefox As Boolean = vendorPaths(family) = "Mozilla"
            Dim manifest As String = AppDomain.CurrentDomain.BaseDirectory & HostName & If(isFirefox, "-firefox.json", "-chromium.json")
            Dim allowed As String = If(isFirefox,
                """allowed_extensions"": [""zenridex@getzenridex.com""]",
                """allowed_origins"": [""chrome-extension://pganeibhckoanndahmnfggfoeofncnii/""]")
            File.WriteAllText(manifest, "{" & vbLf &
                "  ""name"": """ & HostName & """," & vbLf &
                "  ""description"": ""ZenriDex Blocker""," & vbLf &
                "  ""path"": """ & JsonText(AppDomain.CurrentDomain.BaseDirectory & "CTMsgHostFirefox.exe") & """," & vbLf &
                "  ""type"": ""stdio""," & vbLf &
                "  " & allowed & vbLf & "}" & vbLf)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\" & vendorPaths(family) & "\NativeMessagingHosts\" & HostName)
                key.SetValue("", manifest)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Return 3
        End Try
        Return If(refresh, 1, 0)
    End Function

    Private Function JsonText(text As String) As String
        Return text.Replace("\", "\\").Replace("""", "\""")
    End Function

End Module
