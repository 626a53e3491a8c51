Namespace BelvoRo.VB
''' <summary>
''' SQLite用のクラス
''' </summary>
Public Class SqlModuleSQLite
	Inherits SqlModuleBaseClass

	''' <summary>
	''' 数値をSQLにセットする文字列を作る
	''' </summary>
	''' <param name="aValue">数値</param>
	''' <returns>数値:数字のみなら変換を行わない。また"null"（小文字、大文字は区別しない）の場合は、小文字のNullとする。数字でない場合は値をNullとする</returns>
	Public Overrides Function EscapeNumeric(ByVal aValue As String) As String
		' Anything IsNumeric rejects, including Nothing and "", becomes the literal null. What it
		' accepts, "1,000" or "&H1F" among them, is written as a plain number: 1000, 31.
		If IsNumeric(aValue) Then
			Return CDec(aValue).ToString(Globalization.CultureInfo.InvariantCulture)
		End If
		Return "null"
	End Function

	''' <summary>
	''' 文字列をSQLにセットする文字列を作る
	''' </summary>
	''' <param name="aValue">文字列</param>
	''' <returns>文字列をSQLでSetする文字列(シングルクォート付き)</returns>
	''' <remarks>シングルクォートは2個にする。バックスラッシュ等はエスケープを行わないので注意すること！</remarks>
	Public Overrides Function EscapeString(ByVal aValue As String) As String
		' Example: O'Brien becomes 'O''Brien'.
		Return "'" & Replace(aValue, "'", "''") & "'"
	End Function

	''' <summary>
	''' LIKE用の文字列を作る
	''' </summary>
	''' <param name="aValue">LIKEに指定する文字列</param>
	''' <param name="aLikeFormat">LIKEの比較文字列。'%',"_"の指定位置をString.Format形式で指定する。未設定時は置換しない</param>
	''' <returns>LIKEに設定できる文字列</returns>
	''' <remarks>_%をそのまま認識するようなSQL系は非常にあやしい物が多いのでSQLite形式のエスケープを使用する</remarks>
	Public Overrides Function EscapeLike(ByVal aValue As String, Optional ByVal aLikeFormat As String = "") As String
		Dim ec As String
		' The backslash is doubled first so the escapes added after it are not doubled again, e.g.
		' 50%_a gives '50\%\_a' escape '\'.
		ec = If(aValue, "").Replace("\", "\\").Replace("'", "''").Replace("%", "\%").Replace("_", "\_")
		If aLikeFormat <> "" Then
			' Formatting runs after escaping, so wildcards written in the format stay active:
			' "{0}%" gives a prefix match.
			ec = String.Format(aLikeFormat, ec)
		End If
		Return "'" & ec & "' escape '\'"
	End Function

	''' <summary>
	''' 日時をSQL用に変換する
	''' </summary>
	''' <param name="aValue">SQLに要求する日付文字列</param>
	''' <returns>シングルクォート付けた日付文字列</returns>
	''' <remarks>区切り文字のスラッシュはハイフンに変換する</remarks>
	Public Overrides Function EscapeDateTime(ByVal aValue As String) As String
		' Nothing also compares equal to "" here, so both give null. Slashes become hyphens, e.g.
		' a/b gives 'a-b'.
		If aValue <> "" Then
			Return "'" & Replace(Replace(aValue, "/", "-"), "'", "''") & "'"
		End If
		Return "null"
	End Function

End Class
End Namespace
