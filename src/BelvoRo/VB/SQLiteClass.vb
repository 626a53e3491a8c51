Imports System.Data.SQLite

Namespace BelvoRo.VB
Public Class SQLiteClass
	Inherits BaseDatabase
	Implements IDisposable

	''' <summary>
	''' Kept so _New can rebuild an identical connection after Disconnect or Dispose sets
	''' mConnection to Nothing.
	''' </summary>
	Private mConnectionStringBuilder As SQLiteConnectionStringBuilder
	Private mConnection As SQLiteConnection
	Private mTrans As SQLiteTransaction
	''' <summary>
	''' Holds the last SQL handed to ExecuteNonQuery or GetReader, so their error messages and the
	''' SQL property show it.
	''' </summary>
	Private mSQL As String
	Private mRunningCounter As Long			' 実行中数（Interlockedで使う）
	Public ReadOnly Property Connection() As SQLiteConnection
		Get
			Return mConnection
		End Get
	End Property
	Public Property SQL() As String
		Get
			Return mSQL
		End Get
		Set(ByVal Value As String)
			mSQL = Value
		End Set
	End Property
	Public Sub New(ByVal aFilePath As String, Optional ByVal aTimeOut As Integer = 3)
		MyBase.New()
		System.Threading.Interlocked.Exchange(mRunningCounter, 0)
		' VB string literals do not escape backslashes, so this turns each pair of backslashes
		' into four; for example, a leading \\ becomes \\\\.
		aFilePath = aFilePath.Replace("\\", "\\\\")
		mConnectionStringBuilder = New SQLiteConnectionStringBuilder With {
			.DataSource = aFilePath,
			.DefaultTimeout = aTimeOut
		}
		_New()
	End Sub
	Private Sub _New()
		' Open is tried up to five times. A failure on attempts 1 to 4 waits through
		' CommonLibClass.Sleep(100) and retries. A failure on attempt 5 waits and then throws with
		' the path, so i never reaches 7.
		mConnection = New SQLiteConnection(mConnectionStringBuilder.ToString)
		With mConnection
			Dim i As Integer
			For i = 1 To 7
				Try
					.Open()
				Catch err As Exception
					CommonLibClass.Sleep(100)
					If i > 4 Then
						Throw New Exception("SQLiteClass._New:" & err.Message & " Path=""" & mConnectionStringBuilder.DataSource & """")
					End If
					Continue For
				End Try
				Exit For
			Next i
		End With
	End Sub
	Protected disposed As Boolean = False
	''' <summary>
	''' Shared by Dispose and RunWhenNotProcessing, so disposal waits until a block run there has
	''' finished.
	''' </summary>
	Private meForLock As New Object
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		SyncLock meForLock
			If disposed Then Exit Sub
			Dispose(True)
			GC.SuppressFinalize(Me)
			disposed = True
		End SyncLock
	End Sub
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If mConnection IsNot Nothing Then
				mConnection.Dispose()		' 自動でクローズされているらしい
				mConnection = Nothing
			End If
		End If
	End Sub
	Public Overrides Sub BeginTransaction()
		If mConnection Is Nothing Then
			_New()
		End If
		' A second call while a transaction is open does nothing, so nested begin/commit pairs
		' share the outer transaction and the first Commit ends it.
		If mTrans Is Nothing Then
			mTrans = mConnection.BeginTransaction
		End If
	End Sub
	Public Overrides Sub Commit()
		If mTrans IsNot Nothing Then
			mTrans.Commit()
			mTrans.Dispose()
			mTrans = Nothing
		End If
	End Sub
	Public Overrides Sub Rollback()
		If mTrans IsNot Nothing Then
			' No explicit Rollback is called; disposing the uncommitted SQLiteTransaction is what
			' undoes its work. Clearing mTrans makes IsTransaction False.
			mTrans.Dispose()
			mTrans = Nothing
		End If
	End Sub

	Public Overrides Sub ExecuteNonQuery(ByVal vSql As String)
		If mConnection Is Nothing Then
			_New()
		End If
		Using lExecute As SQLiteCommand = mConnection.CreateCommand
			Try
				mSQL = vSql
				lExecute.CommandText = vSql
				lExecute.ExecuteNonQuery()
			Catch ex As Exception
				Throw New Exception("SQLiteClass.ExecuteNonQuery:" & ex.Message & " SQL=""" & mSQL & """")
			End Try
		End Using
	End Sub

	Public Overrides Function GetReader(ByVal vSQL As String) As BaseDataReader
		Dim lReader As BaseDataReader
		If mConnection Is Nothing Then
			_New()
		End If
		mSQL = vSQL
		Using lCommand As New SQLiteCommand(vSQL, mConnection)
			Try
				' The returned wrapper holds the open data reader, and the caller closes or
				' disposes it, as Read and GetTableList do with Using.
				lReader = New MySQLiteDataReader(lCommand.ExecuteReader)
			Catch ex As Exception
				Throw New Exception("SQLiteClass.GetReader:" & ex.Message & " SQL=""" & mSQL & """")
			End Try
		End Using
		Return lReader
	End Function

	Public Overrides Sub Read(ByVal aSql As String, ByVal aReadFetch As DelegateReadFetchBlock, _
 Optional ByVal aReadNoneRecord As DelegateReadNoneRecordBlock = Nothing)
		Dim rc As Integer
		If mConnection Is Nothing Then
			_New()
		End If
		Try
			rc = 0
			Using lReader As BaseDataReader = GetReader(aSql)
				With lReader
					' rc is the 1-based number of the current row passed in EventArgsRead. Setting
					' Cancel in the callback stops the loop after that row.
					Do While .Read
						rc += 1
						Dim args As New EventArgsRead(lReader, rc)
						aReadFetch.Invoke(args)
						If args.Cancel Then Exit Do
					Loop
				End With
			End Using
			' Runs only when no row was read. A cancelled row still counts, so cancelling on the
			' first row leaves rc at 1 and skips this.
			If rc = 0 AndAlso aReadNoneRecord IsNot Nothing Then
				aReadNoneRecord.Invoke()
			End If
		Catch ex As Exception
			' Failures from GetReader end up wrapped twice, as
			' SQLiteClass.Read:SQLiteClass.GetReader:..., and exceptions thrown by either callback
			' are wrapped here too.
			Throw New Exception("SQLiteClass.Read:" & ex.Message & " SQL=""" & aSql & """")
		End Try
	End Sub

	Public Overrides Sub ReadOnce(ByVal aSql As String, ByVal aReadFetch As DelegateReadFetchBlock, _
Optional ByVal aReadNoneRecord As DelegateReadNoneRecordBlock = Nothing)
		' Cancels after the first callback, so at most one row is handled, and aReadNoneRecord
		' still runs for an empty result.
		Read(aSql, Sub(args As EventArgsRead)
			aReadFetch(args)
			args.Cancel = True
		End Sub, aReadNoneRecord)
	End Sub

	Public Overrides Function ExistsTable(ByVal vTableName As String) As Boolean
		Return ExistsAny(vTableName, "table")
	End Function
	Public Function ExistsView(ByVal vViewName As String) As Boolean
		Return ExistsAny(vViewName, "view")
	End Function
	Public Function ExistsIndex(ByVal vIndexName As String) As Boolean
		Return ExistsAny(vIndexName, "index")
	End Function
	Private Function ExistsAny(ByVal vName As String, ByVal vTypeName As String) As Boolean
		Dim lExists As Boolean
		If mConnection Is Nothing Then
			_New()
		End If

		' Builds a count(*) over sqlite_master whose condition block requires both type and name
		' to match, with both values passed as string literals.
		Dim lSql As New SqlCreateClass(New SqlModuleSQLite, Me)
		lSql.AddTable("sqlite_master", False)
		lSql.PushItem("count(*)")
		With lSql
			With .Block("and", "条件", "")
				.AddOperator("type", "=", vTypeName, SqlCreateClass.enumDataType.T_STRING, "")
				.AddOperator("name", "=", vName, SqlCreateClass.enumDataType.T_STRING, "")
			End With
			.Where = .Block("条件", SqlBlockClass.NullString, "").CreateWhere()
		End With
		Dim lSelect As String = lSql.CreateSelect
		Try
			Using lCommand As New SQLiteCommand(lSelect, mConnection)
				Using lReader As SQLiteDataReader = lCommand.ExecuteReader
					With lReader
						Do While .Read
							lExists = 0 < .GetInt32(0)
						Loop
					End With
				End Using
			End Using
		Catch ex As Exception
			Throw New Exception("SQLiteClass.GetTableList:" & ex.Message & " SQL=""" & lSql.SQL & """")
		End Try
		Return lExists
	End Function

	Public Overrides Function GetTableList() As Dictionary(Of String, String)
		If mConnection Is Nothing Then
			_New()
		End If

		Dim lSql As New SqlCreateClass(New SqlModuleSQLite, Me)
		' Table and view names become the dictionary keys, and every value is an empty string.
		Dim lTableList As New Dictionary(Of String, String)
		lSql.AddTable("sqlite_master", False)
		lSql.PushItem("name")
		With lSql
			With .Block("or", "条件", "")
				.AddOperator("type", "=", "table", SqlCreateClass.enumDataType.T_STRING, "")
				.AddOperator("type", "=", "view", SqlCreateClass.enumDataType.T_STRING, "")
			End With
			.Where = .Block("条件", SqlBlockClass.NullString, "").CreateWhere()
		End With
		Dim lSelect As String = lSql.CreateSelect
		Try
			Using lReader As BaseDataReader = GetReader(lSelect)
				With lReader
					Do While .Read
						lTableList.Add(.GetString("name"), "")
					Loop
				End With
			End Using
		Catch ex As Exception
			Throw New Exception("SQLiteClass.GetTableList:" & ex.Message & " SQL=""" & lSql.SQL & """")
		End Try
		Return lTableList
	End Function

	Public Overrides Function GetRecordCount(ByVal vSql As String) As Integer
		If mConnection Is Nothing Then
			_New()
		End If

		Try
			Using lCommand As New SQLiteCommand(vSql, mConnection)
				Using lReader As SQLiteDataReader = lCommand.ExecuteReader
					With lReader
						Do While .Read()
							' Returns the first column of the first row as Int32, so vSql must
							' itself be a count query. If there are no rows, the method returns 0.
							Return .GetInt32(0)
						Loop
					End With
				End Using
			End Using
		Catch ex As Exception
			Throw New Exception("SQLiteClass.GetRecordCount:" & ex.Message & " SQL=""" & vSql & """")
		End Try
		Return 0
	End Function

	Public Overrides Function GetTableItemList(ByVal vTableName As String) As DataClass
		Return GetTableItemListSub(vTableName, Nothing)
	End Function
	Public Overrides Function GetTableItemList(ByVal vTableName As String, ByVal vData As DataClass) As DataClass
		Return GetTableItemListSub(vTableName, vData)
	End Function
	Private Function GetTableItemListSub(ByVal vTableName As String, ByVal vData As DataClass) As DataClass
		If mConnection Is Nothing Then
			_New()
		End If

		Dim lSql As New SqlCreateClass(New SqlModuleSQLite, Me)
		Dim lData As DataClass
		If vData Is Nothing Then
			lData = New DataClass
		Else
			lData = vData
		End If
		' The table name is quoted as an identifier with embedded double quotes doubled, so my"tab
		' becomes "my""tab".
		lSql.SQL = "PRAGMA table_info(""" & Replace(vTableName, """", """""") & """);"
		Try
			Using lReader As BaseDataReader = GetReader(lSql.SQL)
				With lReader
					Do While .Read
						' Creates one thread per column, keyed by the column name, holding that
						' name and the declared type in lower case. A given vData is filled and
						' returned.
						Dim lThread As DataClass = lData.CreateThread(lReader.GetString("name"))
						lThread.AddData(lReader.GetString("name"), "name")
						lThread.AddData(lReader.GetString("type").ToLower, "type")
					Loop
				End With
			End Using
		Catch ex As Exception
			Throw New Exception("SQLiteClass.GetTableItemList:" & ex.Message & " SQL=""" & lSql.SQL & """")
		End Try
		Return lData
	End Function

	Public Overrides Sub Disconnect()
		If mConnection IsNot Nothing Then
			mConnection.Dispose()
			mConnection = Nothing
		End If
	End Sub

	''' <summary>
	''' マルチスレッドからの同時実行を行わせないための処理
	''' </summary>
	Public Sub RunSeriesProcessing(ByVal runBlock As DelegateRunBlock)
		Try
			' The decrement in Finally keeps IsRunning true while runBlock runs, even if the block
			' throws. The block itself is not serialized here.
			System.Threading.Interlocked.Increment(mRunningCounter)
			runBlock()
		Finally
			System.Threading.Interlocked.Decrement(mRunningCounter)
		End Try
	End Sub

	''' <summary>
	''' Transaction中または実行中でない場合に実行し実行中フラグを立てる
	''' </summary>
	Public Function RunWhenNotProcessing(ByVal runBlock As DelegateRunBlock) As Boolean
		' 実行中は並列処理を行わない
		' 前に同時実行していて待っていることも多いので、その場合は実行されないようにする
		SyncLock meForLock
			' The block runs under meForLock, so concurrent callers of this method take turns. It
			' is skipped, returning False, while a transaction is open or a RunSeriesProcessing
			' block is active.
			If IsTransaction OrElse IsRunning Then
				Return False
			Else
				runBlock()
				Return True
			End If
		End SyncLock
	End Function
	''' <summary>
	''' 実行中か調べる
	''' </summary>
	Public ReadOnly Property IsRunning() As Boolean
		Get
			' 直接ロックせず参照のみする
			Return 0 < System.Threading.Interlocked.Read(mRunningCounter)
		End Get
	End Property

	''' <summary>
	''' Transaction中かどうか
	''' </summary>
	Public ReadOnly Property IsTransaction() As Boolean
		Get
			Return Not mTrans Is Nothing
		End Get
	End Property

	Public Delegate Sub DelegateRunBlock()

End Class
End Namespace
