' Stand-in for the Windows toast notifications the blocker shows: the Microsoft.Toolkit.Uwp.Notifications
' builder and Windows.UI.Notifications (whose net48 package needs the Windows SDK contracts, not to be had here).
' Only the members the blocker calls; a shown toast is written to standard output as
' "[toast <app id>] <header>: <texts>", where a run can read it.
Imports System.Xml

Namespace Microsoft.Toolkit.Uwp.Notifications

    Public Class ToastContentBuilder
        Private ReadOnly headerTitle As New List(Of String)
        Private ReadOnly texts As New List(Of String)

        ''' <summary>
        ''' This stub drops the id and arguments, so the header in the XML has only a title, unlike
        ''' the toolkit, which keeps both on the header.
        ''' </summary>
        Public Function AddHeader(id As String, title As String, arguments As String) As ToastContentBuilder
            headerTitle.Clear()
            headerTitle.Add(title)
            Return Me
        End Function

        Public Function AddText(text As String) As ToastContentBuilder
            texts.Add(text)
            Return Me
        End Function

        Public Function GetToastContent() As ToastContent
            Return New ToastContent(headerTitle.FirstOrDefault(), texts)
        End Function
    End Class

    Public Class ToastContent
        Private ReadOnly header As String
        Private ReadOnly texts As List(Of String)

        Friend Sub New(header As String, texts As List(Of String))
            Me.header = header
            Me.texts = texts
        End Sub

        Public Function GetXml() As XmlDocument
            Dim doc As New XmlDocument()
            Dim toast = doc.AppendChild(doc.CreateElement("toast"))
            If header IsNot Nothing Then
                Dim headerElement = doc.CreateElement("header")
                headerElement.SetAttribute("title", header)
                toast.AppendChild(headerElement)
            End If
            Dim binding = toast.AppendChild(doc.CreateElement("visual")).AppendChild(doc.CreateElement("binding"))
            For Each line In texts
                binding.AppendChild(doc.CreateElement("text")).InnerText = line
            Next
            Return doc
        End Function
    End Class

End Namespace

Namespace Windows.UI.Notifications

    Public Class ToastNotification
        Public ReadOnly Property Content As XmlDocument

        ''' <summary>
        ''' This takes a System.Xml document, while the Windows class takes a Windows.Data.Xml.Dom
        ''' one.
        ''' </summary>
        Public Sub New(content As XmlDocument)
            Me.Content = content
        End Sub
    End Class

    Public NotInheritable Class ToastNotificationManager
        Public Shared Function CreateToastNotifier(applicationId As String) As ToastNotifier
            Return New ToastNotifier(applicationId)
        End Function
    End Class

    Public Class ToastNotifier
        Private ReadOnly applicationId As String

        Friend Sub New(applicationId As String)
            Me.applicationId = applicationId
        End Sub

        Public Sub Show(notification As ToastNotification)
            Dim header = notification.Content.SelectSingleNode("/toast/header/@title")
            Dim texts = notification.Content.SelectNodes("/toast/visual/binding/text").Cast(Of XmlNode).Select(Function(n) n.InnerText)
            Console.WriteLine("[toast " & applicationId & "] " & If(header Is Nothing, "", header.Value) & ": " & String.Join(" | ", texts))
        End Sub
    End Class

End Namespace
