Imports System.Reflection

''' <summary>
''' Runs this assembly's tests through the xunit console runner loaded into this process. The
''' blocker's constructor reads the process command line, which here holds no switches.
''' </summary>
Module RunTests
    Function Main(args As String()) As Integer
        Dim runner = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xunit.console.exe"))
        Dim runnerArgs = {Assembly.GetExecutingAssembly().Location, "-noappdomain", "-parallel", "none"}.Concat(args).ToArray()
        Return CInt(runner.EntryPoint.Invoke(Nothing, {runnerArgs}))
    End Function
End Module
