' Stand-in for Windows.Management.Deployment.PackageManager (Windows' store-app package list): no store apps
' exist here, so it finds no packages.
Namespace Windows.Management.Deployment

    Public Class PackageManager
        Public Function FindPackagesForUser(userSecurityId As String, packageFamilyName As String) As IEnumerable(Of Object)
            Return Enumerable.Empty(Of Object)()
        End Function
    End Class

End Namespace
