Namespace BelvoRo.VB
''' <summary>
''' In-memory ordered tree of keyed values and threads, the twin of TreeDBClass: numbers are
''' 1-based, a missing value reads "", AddData on an existing key replaces the value in place,
''' CreateThread of an existing key returns it and an empty key gets a generated one. Paths look
''' like "\a\b\" and "\\" stands for a "\" inside a key, as TreeDBClass.Split reads them.
''' </summary>
Public Class DataClass
    Private mKeys As New List(Of String)
    Private mItems As New Dictionary(Of String, Object)
    Private mName As String = ""
    Private mParent As DataClass
    Private mReferences As New Dictionary(Of String, DataClass)

    Public Enum eDataType
        StringData = 1
        Thread = 2
    End Enum
    Public Enum eSortOrder
        Ascending
    End Enum
    Public Enum eValueType
        ''' <summary>
        ''' NaturalSortOrder.Compare: "a2" before "a10".
        ''' </summary>
        StringX
    End Enum

    ''' <summary>
    ''' A key starting with "\" is a path ("\a\b\"), anything else a key of this level.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal aKey As String) As DataClass
        Get
            If aKey.StartsWith("\") Then Return Me.ThreadOfPath(aKey)
            Return Me.Thread(aKey)
        End Get
    End Property

    ''' <summary>
    ''' The keys of this level in order, as a copy, so the level may change while it is walked.
    ''' </summary>
    Public ReadOnly Property Key() As List(Of String)
        Get
            Return New List(Of String)(mKeys)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mKeys.Count
        End Get
    End Property

    ''' <summary>
    ''' This thread's own key; "" for the root.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Returns "" for a missing key or a thread, the same as for an empty value.
    ''' </summary>
    Public ReadOnly Property DataValue(ByVal aKey As String) As String
        Get
            If Me.DataType(aKey) = eDataType.StringData Then Return mItems(aKey)
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The last key of aPath is read in the thread the keys before it name: "\a\1\Name" and
    ''' "\a\1\Name\" both read Name in "\a\1\".
    ''' </summary>
    Public ReadOnly Property DataValueOfPath(ByVal aPath As String) As String
        Get
            Dim pKeys As List(Of String) = TreeDBClass.Split(aPath).Where(Function(pKey) pKey <> "").ToList()
            If pKeys.Count = 0 Then Return ""
            Dim pData As DataClass = Me.FindThread(pKeys.Take(pKeys.Count - 1))
            If pData Is Nothing Then Return ""
            Return pData.DataValue(pKeys.Last())
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the key is absent.
    ''' </summary>
    Public ReadOnly Property DataType(ByVal aKey As String) As eDataType
        Get
            If Not mItems.ContainsKey(aKey) Then Return 0
            If TypeOf mItems(aKey) Is DataClass Then Return eDataType.Thread
            Return eDataType.StringData
        End Get
    End Property

    Public ReadOnly Property Thread(ByVal aKey As String) As DataClass
        Get
            If Me.DataType(aKey) <> eDataType.Thread Then Throw New ArgumentException("スレッドが存在しません。Key:" & aKey & " Path:" & Me.GetPathOfKey(""))
            Return mItems(aKey)
        End Get
    End Property

    Public ReadOnly Property ThreadOfPath(ByVal aPath As String) As DataClass
        Get
            Dim pData As DataClass = Me.FindThread(TreeDBClass.Split(aPath))
            If pData Is Nothing Then Throw New ArgumentException("スレッドが存在しません。Path:" & aPath)
            Return pData
        End Get
    End Property

    ''' <summary>
    ''' aNumber is 1-based.
    ''' </summary>
    Public ReadOnly Property ThreadOfNumber(ByVal aNumber As Integer) As DataClass
        Get
            Return Me.Thread(mKeys(aNumber - 1))
        End Get
    End Property

    Public Sub AddData(ByVal aData As String, Optional ByVal aKey As String = "")
        If aKey = "" Then aKey = Me.NewKey()
        If Not mItems.ContainsKey(aKey) Then mKeys.Add(aKey)
        mItems(aKey) = aData
    End Sub

    Public Function CreateThread(Optional ByVal aKey As String = "") As DataClass
        If aKey = "" Then aKey = Me.NewKey()
        If Me.DataType(aKey) = eDataType.Thread Then Return mItems(aKey)
        If Not mItems.ContainsKey(aKey) Then mKeys.Add(aKey)
        Dim pData As New DataClass With {.mName = aKey, .mParent = Me}
        mItems(aKey) = pData
        Return pData
    End Function

    Public Function Exists(ByVal aKey As String) As Boolean
        Return mItems.ContainsKey(aKey)
    End Function

    ''' <summary>
    ''' As in TreeDBClass, only the part of aPath up to its last "\" is looked at: True when that
    ''' names a thread.
    ''' </summary>
    Public Function ExistsOfPath(ByVal aPath As String) As Boolean
        Return Me.FindThread(TreeDBClass.Split(aPath.Substring(0, aPath.LastIndexOf("\") + 1))) IsNot Nothing
    End Function

    ''' <summary>
    ''' The path of this thread from the root, with aKey appended unless it is "": "\a\1\".
    ''' </summary>
    Public Function GetPathOfKey(ByVal aKey As String) As String
        Dim pPath As String = If(aKey = "", "", TreeDBClass.EscapeKey(aKey) & "\")
        Dim pData As DataClass = Me
        While pData.mParent IsNot Nothing
            pPath = TreeDBClass.EscapeKey(pData.mName) & "\" & pPath
            pData = pData.mParent
        End While
        Return "\" & pPath
    End Function

    Public Sub Clear()
        mKeys.Clear()
        mItems.Clear()
    End Sub

    Public Sub AddReference(ByVal aThread As DataClass, ByVal aName As String)
        mReferences(aName) = aThread
    End Sub

    Public Function DataReference(ByVal aName As String) As DataClass
        Return mReferences(aName)
    End Function

    ''' <summary>
    ''' Orders this level by the value of aKey inside each child thread, in natural order; the sort
    ''' is stable, and values that are not threads sort as "".
    ''' </summary>
    Public Sub SortExNatural(ByVal aKey As String, ByVal aSortOrder As eSortOrder, ByVal aValueType As eValueType)
        mKeys = mKeys.OrderBy(Function(pKey) If(Me.DataType(pKey) = eDataType.Thread, Me.Thread(pKey).DataValue(aKey), ""),
                              Comparer(Of String).Create(AddressOf NaturalSortOrder.Compare)).ToList()
    End Sub

    ''' <summary>
    ''' The first free number from Count + 1 up.
    ''' </summary>
    Private Function NewKey() As String
        Dim pNumber As Integer = mKeys.Count + 1
        While mItems.ContainsKey(CStr(pNumber))
            pNumber += 1
        End While
        Return CStr(pNumber)
    End Function

    ''' <summary>
    ''' Walks the thread keys from this level, skipping empty ones; Nothing when one is no thread.
    ''' </summary>
    Private Function FindThread(ByVal aKeys As IEnumerable(Of String)) As DataClass
        Dim pData As DataClass = Me
        For Each pKey As String In aKeys
            If pKey = "" Then Continue For
            If pData.DataType(pKey) <> eDataType.Thread Then Return Nothing
            pData = pData.mItems(pKey)
        Next
        Return pData
    End Function
End Class
End Namespace
