' Declares a contract of four string-to-string methods for numeric, string, LIKE and date-time
' values, where EscapeLike also takes an optional format.
Namespace BelvoRo.VB
    Public Interface SqlModuleInterface
        Function EscapeNumeric(aValue As String) As String
        Function EscapeString(aValue As String) As String
        Function EscapeLike(aValue As String, Optional aLikeFormat As String = "") As String
        Function EscapeDateTime(aValue As String) As String
    End Interface
End Namespace
