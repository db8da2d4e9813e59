Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The whole settings row as stored in JSON: the blocks by name, the options under "settings" and
''' the "additional" state. Keys that no property names are kept in ExtraData, so a save writes
''' back every key the page sent.
''' </summary>
Public Class Settings
    'blocks
    <JsonProperty("blocks")>
    Public Property Blocks As Dictionary(Of String, Block) = New Dictionary(Of String, Block)

    'settings
    <JsonProperty("settings")>
    Public Property Options As Options = New Options

    'additional
    <JsonProperty("additional")>
    Public Property Additional As Additional = New Additional

End Class

Public Class Options
    'password
    <JsonProperty("password")>
    Public Property Password As String = ""

    'password strict
    <JsonProperty("passwordStrict")>
    Public Property PasswordStrict As String = ""

    'theme
    <JsonProperty("theme")>
    Public Property Theme As String = ""

    'close to tray
    <JsonProperty("closeToTray")>
    Public Property CloseToTray As String = ""

    'frozen turkey mode
    <JsonProperty("frozenTurkeyMode")>
    Public Property FrozenTurkeyMode As String = ""

    'block charity
    <JsonProperty("blockCharity")>
    Public Property BlockCharity As String = ""

    'stats strict
    <JsonProperty("statsStrict")>
    Public Property StatsStrict As String = ""

    'stats enabled
    <JsonProperty("statsEnabled")>
    Public Property StatsEnabled As String = ""

    'stats enabled incognito
    <JsonProperty("statsEnabledIncognito")>
    Public Property StatsEnabledIncognito As String = ""

    'block embedded
    <JsonProperty("blockEmbedded")>
    Public Property BlockEmbedded As String = ""

    'block inactive
    <JsonProperty("blockInactive")>
    Public Property BlockInactive As String = ""

    'force allow file
    <JsonProperty("forceAllowFile")>
    Public Property ForceAllowFile As String = ""

    'every other key of the page
    <JsonExtensionData>
    Public Property ExtraData As IDictionary(Of String, JToken) = New Dictionary(Of String, JToken)

End Class

Public Class Additional
    'paused
    <JsonProperty("paused")>
    Public Property Paused As String = ""

    'pro status
    <JsonProperty("proStatus")>
    Public Property ProStatus As String = ""

    'trial end
    <JsonProperty("trialEnd")>
    Public Property TrialEnd As String = ""

    'update available
    <JsonProperty("updateAvailable")>
    Public Property UpdateAvailable As String = ""

    'win10
    <JsonProperty("win10")>
    Public Property Win10 As List(Of String) = New List(Of String)

    'users
    <JsonProperty("users")>
    Public Property Users As List(Of String) = New List(Of String)

    'every other key of the page
    <JsonExtensionData>
    Public Property ExtraData As IDictionary(Of String, JToken) = New Dictionary(Of String, JToken)

End Class
