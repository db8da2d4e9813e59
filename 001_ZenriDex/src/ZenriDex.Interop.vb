' Declares Windows interop pieces: a COM binding for launching an app by its app user model ID,
' device-capability values that match GDI indices, and a helper that blanks a tray icon's tooltip.
' The tray helper reads private NotifyIcon fields through reflection to rebuild the identity the
' shell uses for the icon. It sends that identity to Shell_NotifyIcon as a modify request. It then
' sets the managed Text property, so the shell tip and the property both end up as a single space.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Partial Public Class ZenriDex
    Inherits Form

#Region " App Activation "

    ''' <summary>
    ''' Values are single bits, so options combine with Or; for example, DesignMode Or
    ''' NoSplashScreen gives &amp;H5.
    ''' </summary>
    Public Enum ActivateOptions
        None = &H0
        DesignMode = &H1
        NoErrorUI = &H2
        NoSplashScreen = &H4
    End Enum

    ''' <summary>
    ''' With an IUnknown-based interface, COM calls go to members by their declared position, so the
    ''' three methods must stay in this order.
    ''' </summary>
    <ComImport, Guid("2e941141-7f97-4756-ba1d-9decde894a3d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IApplicationActivationManager
        Function ActivateApplication(<[In]> appUserModelId As String, <[In]> arguments As String, <[In]> options As ActivateOptions, <Out> ByRef processId As UInteger) As IntPtr
        Function ActivateForFile(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <[In]> verb As String, <Out> ByRef processId As UInteger) As IntPtr
        Function ActivateForProtocol(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <Out> ByRef processId As UInteger) As IntPtr
    End Interface

    ''' <summary>
    ''' ComImport with this GUID makes New create the COM class object, and calls are routed to it.
    ''' </summary>
    <ComImport, Guid("45BA127D-10A8-46EA-8AB7-56EA9078943C")>
    Public Class ApplicationActivationManager
        Implements IApplicationActivationManager

        ''' <summary>
        ''' The empty body is expected; InternalCall leaves the real work to the runtime and the COM
        ''' object.
        ''' </summary>
        <MethodImpl(MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateApplication(<[In]> appUserModelId As String, <[In]> arguments As String, <[In]> options As ActivateOptions, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateApplication
        End Function

        <MethodImpl(MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateForFile(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <[In]> verb As String, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForFile
        End Function

        <MethodImpl(MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateForProtocol(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForProtocol
        End Function
    End Class

#End Region

    ''' <summary>
    ''' These numbers match the standard GDI device-capability indices for vertical resolution,
    ''' desktop vertical resolution and vertical logical pixels per inch.
    ''' </summary>
    Public Enum DeviceCap
        VERTRES = 10
        DESKTOPVERTRES = 117
        LOGPIXELSY = 90
    End Enum

End Class


Public Class TrayHelper

    ''' <summary>
    ''' Clears the tooltip of a NotifyIcon.
    ''' </summary>
    ''' <param name="ni">NotifyIcon to remove</param>
    Public Shared Sub RemoveTooltip(ni As NotifyIcon)
        ' Any failure is swallowed, including renamed private fields, a cast error or a missing
        ' window, so the sub then does nothing.
        Try
            ' making use of reflection (this may vary in other versions)
            Dim notifyIconType As Type = GetType(NotifyIcon)
            ' get the notify icon's "id" field
            Dim fieldId As System.Reflection.FieldInfo = notifyIconType.GetField("id", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            ' get the notify icon's "window" field
            Dim fieldWindow As System.Reflection.FieldInfo = notifyIconType.GetField("window", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            ' get the notify icon's "callbackMessage" field
            Dim fieldCallbackMessage As System.Reflection.FieldInfo = notifyIconType.GetField("callbackMessage", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            ' All three private fields must exist; if any is missing, neither the shell nor the
            ' Text property is changed.
            If fieldId IsNot Nothing AndAlso fieldWindow IsNot Nothing AndAlso fieldCallbackMessage IsNot Nothing Then
                ' extract values to use in the call to "Shell_NotifyIcon"
                Dim id As Integer = CInt(fieldId.GetValue(ni))
                ' The shell identifies the icon by this window's handle together with uID, so both
                ' must match the values used when the icon was added.
                Dim window As NativeWindow = DirectCast(fieldWindow.GetValue(ni), NativeWindow)
                Dim callbackMessage As Integer = CInt(fieldCallbackMessage.GetValue(ni))
                ' create new data for the NotifyIcon
                Dim nid As New NOTIFYICONDATA() With { _
                    .cbSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(NOTIFYICONDATA)), _
                    .hWnd = window.Handle, _
                    .uID = id, _
                    .uVersion = 4, _
                    .uCallbackMessage = callbackMessage, _
                    .uFlags = NIF_TIP, _
                    .szTip = " " _
                }

                ' Step 1 - remove tootip
                Shell_NotifyIcon(NIM_MODIFY, nid)

                ' Step 2 - clear tooltip from NotifyIcon's properties
                ni.Text = " "
            End If
        Catch ex As [Exception]

        End Try
    End Sub

    ''' <summary>
    ''' The field order and fixed string sizes must match the native layout, because cbSize,
    ''' computed from this layout, tells the shell which structure version it is getting.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure NOTIFYICONDATA
        Public cbSize As System.Int32
        Public hWnd As System.IntPtr
        Public uID As System.Int32
        Public uFlags As System.Int32
        Public uCallbackMessage As System.Int32
        Public hIcon As System.IntPtr
        ''' <summary>
        ''' ByValTStr with a SizeConst of 128 gives an inline buffer of 128 characters, so longer
        ''' tips would be cut off.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public szTip As String
        Public dwState As System.Int32
        Public dwStateMask As System.Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public szInfo As String
        Public uVersion As System.Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> _
        Public szInfoTitle As String
        Public dwInfoFlags As System.Int32
    End Structure

    Private Const NIM_MODIFY As Integer = &H1
    Private Const NIF_MESSAGE As Integer = &H1
    ''' <summary>
    ''' NIF_TIP is the only flag set, so a modify request uses only szTip and keeps the icon and
    ''' other settings unchanged.
    ''' </summary>
    Private Const NIF_TIP As Integer = &H4

    ''' <summary>
    ''' Declare Auto and the structure's CharSet.Auto choose the same character set, so the string
    ''' buffers match the entry point that is called.
    ''' </summary>
    Private Declare Auto Function Shell_NotifyIcon Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef lpData As NOTIFYICONDATA) As Boolean
End Class
