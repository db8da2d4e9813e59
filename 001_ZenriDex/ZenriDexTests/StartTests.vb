''' <summary>
''' A first start writes the default settings, with the Distractions block, to data-app, loads them
''' into the form, shows the tray icon and makes the form the page's script object.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FirstStartStoresTheDefaultSettingsAndShowsTheTrayIcon()
        Dim form = Blocker.Start()
        Dim stored = CStr(Blocker.Query("data-app", "SELECT value FROM settings WHERE key = 'settings'"))
        Assert.Contains("""Distractions""", stored)
        Assert.True(form.settings.Blocks.ContainsKey("Distractions"))
        Assert.Equal("blocks,stats,settings", form.settings.Options.PasswordStrict)
        Dim tray = CType(Blocker.Field(form, "tray"), NotifyIcon)
        Assert.True(tray.Visible)
        Assert.NotNull(tray.Icon)
        Assert.Same(form, form.web.ObjectForScripting)
    End Sub
End Class
