Namespace BelvoRo.VB
''' <summary>
''' The fields of the current row, read by column name.
''' </summary>
Public MustInherit Class BaseDataField
    ''' <summary>
    ''' Each member is left to a subclass. BaseDataReader inherits all of them, so every getter
    ''' reads the row that its last successful Read moved to.
    ''' </summary>
    Public MustOverride ReadOnly Property Count As Integer
    ''' <summary>
    ''' Every getter takes the column name rather than a position, so a row callback reads
    ''' args.Field by name. Test with this before a typed getter when the column may hold a database
    ''' null.
    ''' </summary>
    Public MustOverride Function IsDBNull(ByVal aName As String) As Boolean
    Public MustOverride Function GetString(ByVal aName As String) As String
    Public MustOverride Function GetInt16(ByVal aName As String) As Int16
    Public MustOverride Function GetInt32(ByVal aName As String) As Int32
    Public MustOverride Function GetInt64(ByVal aName As String) As Int64
    Public MustOverride Function GetBoolean(ByVal aName As String) As Boolean
    Public MustOverride Function GetByte(ByVal aName As String) As Byte
    Public MustOverride Function GetChar(ByVal aName As String) As Char
    Public MustOverride Function GetDataTypeName(ByVal aName As String) As String
    Public MustOverride Function GetDateTime(ByVal aName As String) As DateTime
    Public MustOverride Function GetDecimal(ByVal aName As String) As [Decimal]
    Public MustOverride Function GetDouble(ByVal aName As String) As [Double]
    Public MustOverride Function GetFieldType(ByVal aName As String) As Type
    Public MustOverride Function GetFloat(ByVal aName As String) As [Single]
    Public MustOverride Function GetGuid(ByVal aName As String) As Guid
    Public MustOverride Function GetName(ByVal aName As String) As String
    ''' <summary>
    ''' This is the untyped form, returned as Object, for callers that do not know the column's type
    ''' in advance.
    ''' </summary>
    Public MustOverride Function GetValue(ByVal aName As String) As Object
End Class
End Namespace
