' Wraps a SQLiteDataReader as a BaseDataReader. Read, Close and Dispose act on the wrapped reader
' directly. Every by-name getter is passed on to one MySQLiteDataField built over the same reader.
' Because both objects share that reader, the field object always reflects the row the latest Read
' moved to.
Imports System.Data.SQLite

Namespace BelvoRo.VB
Public Class MySQLiteDataReader
	Inherits BaseDataReader
	Implements IDisposable

	Private mSQLiteDataReader As SQLiteDataReader
	''' <summary>
	''' Created once in the constructor and reused for every row, so a caller holding it sees each
	''' new row after Read.
	''' </summary>
	Private mMySQLiteDataField As MySQLiteDataField		' としておくのは、ReadIf等で関数の戻り値として利用するため

	''' <summary>
	''' コンストラクタ
	''' </summary>
	Public Sub New(ByVal aReader As SQLiteDataReader)
		mSQLiteDataReader = aReader
		mMySQLiteDataField = New MySQLiteDataField(mSQLiteDataReader)
	End Sub
	''' <summary>
	''' Exposes the wrapped reader itself, so closing or advancing it through this property also
	''' changes what this wrapper and its field object return.
	''' </summary>
	Public ReadOnly Property BaseSQLiteDataReader() As SQLiteDataReader
		Get
			Return mSQLiteDataReader
		End Get
	End Property

	' Readは上位クラスで定義していないとコンパイルエラーになるので注意!
	Public Overrides Function Read() As Boolean
		' Returns False once the rows are exhausted, and getters called after that have no current
		' row.
		Return mSQLiteDataReader.Read
	End Function

	Public Overrides Sub Close()
		mSQLiteDataReader.Close()
	End Sub

	Public Overrides Sub Dispose()
		' Only the wrapped reader is disposed. The field object keeps its reference, so any later
		' getter works on a disposed reader.
		mSQLiteDataReader.Dispose()
	End Sub

	Public Overrides ReadOnly Property Count As Integer
		Get
			' Forwarded to the field object, so it counts visible columns only.
			Return mMySQLiteDataField.Count
		End Get
	End Property

	Public Overrides Function IsDBNull(ByVal aName As String) As Boolean
		Return mMySQLiteDataField.IsDBNull(aName)
	End Function
	Public Overrides Function GetString(ByVal aName As String) As String
		' Each getter from here down only forwards aName to the field object, where name lookup
		' and typed reading happen.
		Return mMySQLiteDataField.GetString(aName)
	End Function

	Public Overrides Function GetInt16(ByVal aName As String) As Int16
		Return mMySQLiteDataField.GetInt16(aName)
	End Function
	Public Overrides Function GetInt32(ByVal aName As String) As Int32
		Return mMySQLiteDataField.GetInt32(aName)
	End Function
	Public Overrides Function GetInt64(ByVal aName As String) As Int64
		Return mMySQLiteDataField.GetInt64(aName)
	End Function
	''' <summary>
	''' Booleanの取得。1かTrueならTrueを返す。エラーは例外が発生
	''' </summary>
	Public Overrides Function GetBoolean(ByVal aName As String) As Boolean
		Return mMySQLiteDataField.GetBoolean(aName)
	End Function
	Public Overrides Function GetByte(ByVal aName As String) As Byte
		Return mMySQLiteDataField.GetByte(aName)
	End Function
	Public Overrides Function GetChar(ByVal aName As String) As Char
		Return mMySQLiteDataField.GetChar(aName)
	End Function
	Public Overrides Function GetDataTypeName(ByVal aName As String) As String
		Return mMySQLiteDataField.GetDataTypeName(aName)
	End Function
	Public Overrides Function GetDateTime(ByVal aName As String) As DateTime
		Return mMySQLiteDataField.GetDateTime(aName)
	End Function
	Public Overrides Function GetDecimal(ByVal aName As String) As [Decimal]
		Return mMySQLiteDataField.GetDecimal(aName)
	End Function
	Public Overrides Function GetDouble(ByVal aName As String) As [Double]
		Return mMySQLiteDataField.GetDouble(aName)
	End Function
	Public Overrides Function GetFieldType(ByVal aName As String) As Type
		Return mMySQLiteDataField.GetFieldType(aName)
	End Function
	Public Overrides Function GetFloat(ByVal aName As String) As [Single]
		Return mMySQLiteDataField.GetFloat(aName)
	End Function
	Public Overrides Function GetGuid(ByVal aName As String) As Guid
		Return mMySQLiteDataField.GetGuid(aName)
	End Function
	Public Overrides Function GetName(ByVal aName As String) As String
		Return mMySQLiteDataField.GetName(aName)
	End Function
	Public Overrides Function GetValue(ByVal aName As String) As Object
		Return mMySQLiteDataField.GetValue(aName)
	End Function

End Class
End Namespace
