Imports System.Text.RegularExpressions

Namespace BelvoRo.VB
Public Class CommonLibClass

    Public Shared Sub Sleep(ByVal aMilliseconds As Integer)
        System.Threading.Thread.Sleep(aMilliseconds)
    End Sub

    ''' <summary>
    ''' The first group of the first match, or "" when nothing matches.
    ''' </summary>
    Public Shared Function GetStringWithRegEx(ByVal aText As String, ByVal aPattern As String, ByVal aOptions As RegexOptions) As String
        Return Regex.Match(aText, aPattern, aOptions).Groups(1).Value
    End Function

    ''' <summary>
    ''' The program's folder (the application base), without a trailing separator; the templates lie
    ''' there.
    ''' </summary>
    Public Shared Function GetAppPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar)
    End Function

End Class
End Namespace
