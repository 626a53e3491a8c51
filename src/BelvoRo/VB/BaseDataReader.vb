Namespace BelvoRo.VB
''' <summary>
''' A forward-only reader over the rows of a query; the field getters read the current row.
''' </summary>
Public MustInherit Class BaseDataReader
    Inherits BaseDataField
    Implements IDisposable

    Public MustOverride Function Read() As Boolean
    Public MustOverride Sub Close()
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
End Class
End Namespace
