' Declares the four escaping functions of SqlModuleInterface as MustOverride, so each SQL dialect
' class supplies its own rules for numbers, strings, LIKE patterns and date-times.
Namespace BelvoRo.VB
Public MustInherit Class SqlModuleBaseClass
	Implements SqlModuleInterface

	Public MustOverride Function EscapeNumeric(ByVal aValue As String) As String Implements SqlModuleInterface.EscapeNumeric
	Public MustOverride Function EscapeString(ByVal aValue As String) As String Implements SqlModuleInterface.EscapeString
	Public MustOverride Function EscapeLike(ByVal aValue As String, Optional ByVal aLikeFormat As String = "") As String Implements SqlModuleInterface.EscapeLike
	Public MustOverride Function EscapeDateTime(ByVal aValue As String) As String Implements SqlModuleInterface.EscapeDateTime

End Class
End Namespace
