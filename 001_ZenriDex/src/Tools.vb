''' <summary>
''' Turns on buffered painting so the form draws off-screen and then copies the result to the screen
''' in one step, which cuts flicker when it repaints.
''' </summary>
Public Class DoubleBufferedForm
    Inherits System.Windows.Forms.Form
    Public Sub New()
        ' OptimizedDoubleBuffer draws into a buffer, AllPaintingInWmPaint skips the separate
        ' background erase, and UserPaint makes the control paint itself; UpdateStyles applies the
        ' changed flags at once.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        UpdateStyles()
    End Sub
End Class

Public Class DoubleBufferedLabel
    Inherits System.Windows.Forms.Label
    Public Sub New()
        ' The same flags as the form, so the label's text is drawn buffered rather than flickering
        ' when it changes often.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
        UpdateStyles()
    End Sub

End Class

Module Tools
    ''' <summary>
    ''' Splits on whole-string delimiters and keeps empty entries, so Split("a,,b", ",") gives {"a",
    ''' "", "b"}; several delimiters can be passed at once, and a Nothing input throws.
    ''' </summary>
    Public Function Split(ByVal input As String, ByVal ParamArray delimiter() As String) As String()
        Return input.Split(delimiter, StringSplitOptions.None)
    End Function

    Public Function DeobfuscateString(obfuscated As String, key As Integer) As String
        ' The input is read as pairs of hex digits. A trailing odd character is dropped, and a
        ' pair that is not hex makes Convert throw.
        Dim bytes As String() = Enumerable.Range(0, obfuscated.Length \ 2).Select(Function(x) obfuscated.Substring(x * 2, 2)).ToArray()
        Dim deobfuscatedBytes As System.Collections.Generic.List(Of Byte) = New List(Of Byte)()

        For Each b As String In bytes
            Dim deobfuscatedByte As Integer = (((Convert.ToInt32(b, 16) - key) + 256) Mod 256)
            deobfuscatedBytes.Add(CType(deobfuscatedByte, Byte))
        Next

        Return System.Text.Encoding.UTF8.GetString(deobfuscatedBytes.ToArray())
    End Function

End Module
