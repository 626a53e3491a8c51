' Reads columns of the current row of a SQLiteDataReader by column name instead of by position.
' Each getter resolves the name with the reader's GetOrdinal and then calls the matching
' ordinal-based getter. Every call therefore sees whatever row the reader is on, and nothing is
' cached or converted here. The reader must already have been positioned by Read.
Imports System.Data.SQLite

Namespace BelvoRo.VB
Public Class MySQLiteDataField
	Inherits BaseDataField
	''' <summary>
	''' Shared with whoever created it; this class never advances, closes or disposes it, so the row
	''' it exposes is controlled from outside.
	''' </summary>
	Private mSQLiteDataReader As SQLiteDataReader

	''' <summary>
	''' コンストラクタ
	''' </summary>
	Public Sub New(ByVal aReader As SQLiteDataReader)
		mSQLiteDataReader = aReader
	End Sub

	''' <summary>
	''' Uses VisibleFieldCount, so hidden columns the reader may carry are not counted.
	''' </summary>
	Public Overrides ReadOnly Property Count As Integer
		Get
			Return mSQLiteDataReader.VisibleFieldCount
		End Get
	End Property

	''' <summary>
	''' An unknown name makes GetOrdinal throw rather than return a default, and this holds for
	''' every getter below. Callers can use this to test a column for NULL before picking a typed
	''' getter.
	''' </summary>
	Public Overrides Function IsDBNull(ByVal aName As String) As Boolean
		With mSQLiteDataReader
			Return .IsDBNull(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetString(ByVal aName As String) As String
		With mSQLiteDataReader
			Return .GetString(.GetOrdinal(aName))
		End With
	End Function

	Public Overrides Function GetInt16(ByVal aName As String) As Int16
		With mSQLiteDataReader
			Return .GetInt16(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetInt32(ByVal aName As String) As Int32
		With mSQLiteDataReader
			Return .GetInt32(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetInt64(ByVal aName As String) As Int64
		With mSQLiteDataReader
			Return .GetInt64(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetBoolean(ByVal aName As String) As Boolean
		With mSQLiteDataReader
			Return .GetBoolean(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetByte(ByVal aName As String) As Byte
		With mSQLiteDataReader
			Return .GetByte(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetChar(ByVal aName As String) As Char
		With mSQLiteDataReader
			Return .GetChar(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetDataTypeName(ByVal aName As String) As String
		With mSQLiteDataReader
			Return .GetDataTypeName(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetDateTime(ByVal aName As String) As DateTime
		With mSQLiteDataReader
			Return .GetDateTime(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetDecimal(ByVal aName As String) As [Decimal]
		With mSQLiteDataReader
			Return .GetDecimal(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetDouble(ByVal aName As String) As [Double]
		With mSQLiteDataReader
			Return .GetDouble(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetFieldType(ByVal aName As String) As Type
		With mSQLiteDataReader
			Return .GetFieldType(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetFloat(ByVal aName As String) As [Single]
		With mSQLiteDataReader
			Return .GetFloat(.GetOrdinal(aName))
		End With
	End Function
	Public Overrides Function GetGuid(ByVal aName As String) As Guid
		With mSQLiteDataReader
			Return .GetGuid(.GetOrdinal(aName))
		End With
	End Function
	''' <summary>
	''' Returns the name the reader holds for the column that GetOrdinal matched for aName.
	''' </summary>
	Public Overrides Function GetName(ByVal aName As String) As String
		With mSQLiteDataReader
			Return .GetName(.GetOrdinal(aName))
		End With
	End Function
	''' <summary>
	''' Returns the value as the reader types it, with no conversion by this class.
	''' </summary>
	Public Overrides Function GetValue(ByVal aName As String) As Object
		With mSQLiteDataReader
			Return .GetValue(.GetOrdinal(aName))
		End With
	End Function
End Class
End Namespace
