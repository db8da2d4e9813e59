Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Index values for the GDI GetDeviceCaps call: VERTRES and DESKTOPVERTRES are two vertical
    ''' pixel counts for the display, and LOGPIXELSY is the logical pixels per inch vertically.
    ''' </summary>
    Public Enum DeviceCap
        VERTRES = 10
        DESKTOPVERTRES = 117

        ' http://pinvoke.net/default.aspx/gdi32/GetDeviceCaps.html
        LOGPIXELSY = 90
    End Enum

    ''' <summary>
    ''' Managed view of the Windows Shell interface that starts packaged apps by their
    ''' AppUserModelID; because it is imported over IUnknown, the methods must stay in exactly this
    ''' order, since calls are matched to the native table by position.
    ''' </summary>
    <Runtime.InteropServices.ComImport(),
 Runtime.InteropServices.Guid("2e941141-7f97-4756-ba1d-9decde894a3d"),
 Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IApplicationActivationManager
        ''' <summary>
        ''' Starts the app named by appUserModelId and passes it the arguments string; processId
        ''' receives the id of the started process.
        ''' </summary>
        Function ActivateApplication(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal arguments As String, <Runtime.InteropServices.[In]()> ByVal options As ActivateOptions, <Runtime.InteropServices.Out()> ByRef processId As UInt32) As IntPtr
        ''' <summary>
        ''' Starts the app for a set of files passed as a native shell item array pointer, using the
        ''' given verb.
        ''' </summary>
        Function ActivateForFile(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal itemArray As IntPtr, <Runtime.InteropServices.[In]()> ByVal verb As String, <Runtime.InteropServices.Out()> ByRef processId As UInt32) As IntPtr
        ''' <summary>
        ''' Starts the app to handle protocol items given by the native item array pointer.
        ''' </summary>
        Function ActivateForProtocol(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal itemArray As IntPtr, <Runtime.InteropServices.Out()> ByRef processId As UInt32) As IntPtr
    End Interface

    ''' <summary>
    ''' Bit flags that may be combined with Or, so NoErrorUI Or NoSplashScreen gives &amp;H6.
    ''' </summary>
    Public Enum ActivateOptions
        None = &H0
        DesignMode = &H1
        NoErrorUI = &H2
        NoSplashScreen = &H4
    End Enum

    ''' <summary>
    ''' The CLSID lets New ApplicationActivationManager() create the Shell's COM object; calls are
    ''' then made through the interface.
    ''' </summary>
    <Runtime.InteropServices.ComImport, Runtime.InteropServices.Guid("45BA127D-10A8-46EA-8AB7-56EA9078943C")>
    Public Class ApplicationActivationManager
        Implements IApplicationActivationManager

        ''' <summary>
        ''' The empty InternalCall bodies never run as Visual Basic code; the runtime forwards each
        ''' call to the COM object.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateApplication(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal arguments As String, <Runtime.InteropServices.[In]()> ByVal options As ActivateOptions, <Runtime.InteropServices.Out()> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateApplication
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateForFile(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal itemArray As IntPtr, <Runtime.InteropServices.[In]()> ByVal verb As String, <Runtime.InteropServices.Out()> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForFile
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)>
        Public Overridable Function ActivateForProtocol(<Runtime.InteropServices.[In]()> ByVal appUserModelId As String, <Runtime.InteropServices.[In]()> ByVal itemArray As IntPtr, <Runtime.InteropServices.Out()> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForProtocol
        End Function

    End Class

End Class
