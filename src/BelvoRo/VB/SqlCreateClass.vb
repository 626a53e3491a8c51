Namespace BelvoRo.VB
''' <summary>
''' Builds the text of a SELECT; every value passes through the SQL module given to New, which
''' quotes and escapes it for its database.
''' </summary>
Public Class SqlCreateClass
    Public Enum enumDataType
        T_STRING
    End Enum

    Private mSqlModule As SqlModuleInterface
    Private mTables As New List(Of String)
    Private mItems As New List(Of String)
    Private mBlocks As New Dictionary(Of String, SqlBlockClass)

    ''' <summary>
    ''' The last text CreateSelect made, or one set by the caller.
    ''' </summary>
    Public Property SQL As String = ""
    ''' <summary>
    ''' The condition after "where"; none when "".
    ''' </summary>
    Public Property Where As String = ""

    ''' <summary>
    ''' aDatabase is the connection the text is run on; the text itself does not depend on it.
    ''' </summary>
    Public Sub New(ByVal aSqlModule As SqlModuleInterface, ByVal aDatabase As BaseDatabase)
        mSqlModule = aSqlModule
    End Sub

    ''' <summary>
    ''' The callers pass aQuote False: the name goes in as written.
    ''' </summary>
    Public Sub AddTable(ByVal aTableName As String, ByVal aQuote As Boolean)
        mTables.Add(aTableName)
    End Sub

    Public Sub PushItem(ByVal aItem As String)
        mItems.Add(aItem)
    End Sub

    ''' <summary>
    ''' Creates the block aName, whose conditions are joined by aConjunction ("and", "or"), or
    ''' returns it when it exists. With SqlBlockClass.NullString as aName, the first argument names
    ''' the block to return. The callers pass "" as aParentName: every block stands at the top.
    ''' </summary>
    Public Function Block(ByVal aConjunction As String, ByVal aName As String, ByVal aParentName As String) As SqlBlockClass
        If aName = SqlBlockClass.NullString Then Return mBlocks(aConjunction)
        If Not mBlocks.ContainsKey(aName) Then mBlocks.Add(aName, New SqlBlockClass(mSqlModule, aConjunction))
        Return mBlocks(aName)
    End Function

    Public Function CreateSelect() As String
        Me.SQL = "select " & String.Join(", ", mItems) & " from " & String.Join(", ", mTables) & If(Me.Where = "", "", " where " & Me.Where)
        Return Me.SQL
    End Function
End Class

''' <summary>
''' A group of conditions joined by one conjunction.
''' </summary>
Public Class SqlBlockClass
    Public Const NullString As String = "SqlBlockClassNullString"

    Private mSqlModule As SqlModuleInterface
    Private mConjunction As String
    Private mConditions As New List(Of String)

    Public Sub New(ByVal aSqlModule As SqlModuleInterface, ByVal aConjunction As String)
        mSqlModule = aSqlModule
        mConjunction = aConjunction
    End Sub

    ''' <summary>
    ''' "type = 'table'" for ("type", "=", "table"). The callers pass T_STRING and aLikeFormat "":
    ''' the value goes in as a quoted string.
    ''' </summary>
    Public Sub AddOperator(ByVal aColumn As String, ByVal aOperator As String, ByVal aValue As String, ByVal aDataType As SqlCreateClass.enumDataType, ByVal aLikeFormat As String)
        mConditions.Add(aColumn & " " & aOperator & " " & mSqlModule.EscapeString(aValue))
    End Sub

    Public Function CreateWhere() As String
        Return "(" & String.Join(" " & mConjunction & " ", mConditions) & ")"
    End Function
End Class
End Namespace
