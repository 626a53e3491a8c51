Namespace BelvoRo.VB
''' <summary>
''' Called once for each row that Read fetches.
''' </summary>
Public Delegate Sub DelegateReadFetchBlock(ByVal args As BaseDatabase.EventArgsRead)
''' <summary>
''' Called by Read when the query gave no row.
''' </summary>
Public Delegate Sub DelegateReadNoneRecordBlock()

''' <summary>
''' One database connection; SQLiteClass is the SQLite one.
''' </summary>
Public MustInherit Class BaseDatabase

    ''' <summary>
    ''' The row a Read callback is called with. Setting Cancel stops Read after this row.
    ''' </summary>
    Public Class EventArgsRead
        Inherits EventArgs

        Public ReadOnly Property Field As BaseDataReader
        ''' <summary>
        ''' 1-based number of the row.
        ''' </summary>
        Public ReadOnly Property LineCounter As Long
        Public Property Cancel As Boolean = False

        Public Sub New(ByVal aReader As BaseDataReader, ByVal aRowNumber As Long)
            Me.Field = aReader
            Me.LineCounter = aRowNumber
        End Sub
    End Class

    Public MustOverride Sub BeginTransaction()
    Public MustOverride Sub Commit()
    Public MustOverride Sub Rollback()
    Public MustOverride Sub ExecuteNonQuery(ByVal vSql As String)
    Public MustOverride Function GetReader(ByVal vSQL As String) As BaseDataReader
    Public MustOverride Sub Read(ByVal aSql As String, ByVal aReadFetch As DelegateReadFetchBlock, Optional ByVal aReadNoneRecord As DelegateReadNoneRecordBlock = Nothing)
    Public MustOverride Sub ReadOnce(ByVal aSql As String, ByVal aReadFetch As DelegateReadFetchBlock, Optional ByVal aReadNoneRecord As DelegateReadNoneRecordBlock = Nothing)
    Public MustOverride Function ExistsTable(ByVal vTableName As String) As Boolean
    Public MustOverride Function GetTableList() As Dictionary(Of String, String)
    Public MustOverride Function GetRecordCount(ByVal vSql As String) As Integer
    Public MustOverride Function GetTableItemList(ByVal vTableName As String) As DataClass
    Public MustOverride Function GetTableItemList(ByVal vTableName As String, ByVal vData As DataClass) As DataClass
    Public MustOverride Sub Disconnect()

End Class
End Namespace
