Imports System.Reflection

''' <summary>
''' Runs this assembly's tests through the xunit console runner loaded into this process. The
''' blocker's constructor reads the process command line, which must hold no switches, so runner
''' options (e.g. "-class ZenriDexTests.StartTests") come from the variable TEST_OPTIONS.
''' </summary>
Module RunTests
    Function Main() As Integer
        Dim runner = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xunit.console.exe"))
        Dim options = If(Environment.GetEnvironmentVariable("TEST_OPTIONS"), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim runnerArgs = {Assembly.GetExecutingAssembly().Location, "-noappdomain", "-parallel", "none"}.Concat(options).ToArray()
        Return CInt(runner.EntryPoint.Invoke(Nothing, {runnerArgs}))
    End Function
End Module
