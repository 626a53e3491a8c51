' Keeps a tree of keyed string values in one SQLite table, TreeData, where a data item is a row of
' type 1 and a thread is a row of type 2. A thread's children carry the thread's own path plus its
' escaped key and a backslash as their itempath. Each TreeDBClass is a handle positioned at one
' such path, and Thread, CreateThread and the path walkers return new handles that share the same
' SQLiteClass and Cache. Reads try the shared Cache first, then query and store what they found.
' Writes change the table and then drop the affected cached values, positions and counts. Sibling
' order is kept in the real-valued sortorder column.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized

Namespace BelvoRo.VB
''' <summary>
''' Paths handled here start and end with a backslash, e.g. \root\a\b\. A backslash inside a key is
''' stored doubled by EscapeKey, so Split and SplitPathAndKey treat a doubled backslash as part of a
''' segment and not as a separator.
''' </summary>
Public Class TreeDBClass
    ''' <summary>
    ''' Set only by the file-path constructor; handles made by Thread or CreateThread go through the
    ''' other constructor and leave it Nothing.
    ''' </summary>
    Private mDatabaseFilePath As String
    Private mSqlite As SQLiteClass
    ''' <summary>
    ''' Shared by reference with every child handle, so a write through one handle clears cached
    ''' entries that the others read as well.
    ''' </summary>
    Private mCache As Cache

    Public ReadOnly Property DatabaseFilePath As String
        Get
            Return Me.mDatabaseFilePath
        End Get
    End Property

    Public ReadOnly Property DatabaseFile As String
        Get
            Return System.IO.Path.GetFileName(Me.mDatabaseFilePath)
        End Get
    End Property


    ''' <summary>
    ''' Always ends with a backslash. Child handles get the parent's path plus the escaped key and a
    ''' backslash, and the queries here compare itempath with it either exactly or as a LIKE prefix.
    ''' </summary>
    Private mCurrentPath As String
    ''' <summary>
    ''' 現在のパス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentPath() As String
        Get
            Return Me.mCurrentPath
        End Get
        Set(ByVal value As String)
            Me.mCurrentPath = value
        End Set
    End Property

    Public ReadOnly Property Sqlite As SQLiteClass
        Get
            Return Me.mSqlite
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Takes the last path segment and unescapes it: \root\a\ gives a, \root\ gives root,
            ' and a stored segment a\\b comes back as a\b.
            Return ( _
                    Me.UnEscapeKey( _
                    Me.SplitPathAndKey(Me.CurrentPath)(1) _
                    ) _
                    )
        End Get
    End Property

    ''' <summary>
    ''' Counts every row whose itempath is exactly the current path, threads and data items
    ''' together, without descending further.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Try
                Dim iResult As Integer = Me.mCache.Count(Me.mCurrentPath)
                ' Cache.Count returns -1 for a path it has no value for, so only a stored count,
                ' zero included, skips the query.
                If 0 <= iResult Then
                    Return iResult
                End If

                ' EscapeString only quotes the path for SQL, turning \root\ into '\root\'. The
                ' path is already in stored form, so EscapeKey is not applied to it.
                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pNodeCount As Integer = 0
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select count(itempath) as record_count from TreeData where itempath = " & pPath, _
                    Sub(args As BaseDatabase.EventArgsRead)
                        pNodeCount = args.Field.GetInt32("record_count")
                    End Sub, Nothing)
                End Sub)
                ' The count stays cached until Cache.RemoveData, ClearIndex, ClearCount or Clear
                ' resets this path to -1.
                Me.mCache.Count(Me.mCurrentPath) = pNodeCount
                Return pNodeCount
            Catch ex As Exception
                Throw New Exception("Count:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like Count but restricted to type 1, so threads are left out; two data items and one thread
    ''' give Count 3 and DataCount 2.
    ''' </summary>
    Public ReadOnly Property DataCount() As Integer
        Get
            Try
                Dim iResult As Integer = Me.mCache.DataCount(Me.mCurrentPath)
                If 0 <= iResult Then
                    Return iResult
                End If

                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pNodeCount As Integer = 0
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select count(itempath) as record_count from TreeData where itempath = " & pPath & " and type = 1", _
                    Sub(args As BaseDatabase.EventArgsRead)
                        pNodeCount = args.Field.GetInt32("record_count")
                    End Sub, Nothing)
                End Sub)
                Me.mCache.DataCount(Me.mCurrentPath) = pNodeCount
                Return pNodeCount
            Catch ex As Exception
                Throw New Exception("DataCount:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads idx from the TreeDataWithIndex view, which is one plus the number of siblings with a
    ''' smaller sortorder. For example, sortorders 1, 1.5 and 2 give idx 3 for the row at 2. The
    ''' result stays -1 when the key is absent, and it is never cached.
    ''' </summary>
    Default Public ReadOnly Property DataNo(ByVal aKey As String) As Double
        Get
            Try
                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                ' The key goes through EscapeKey before quoting because it is compared with the
                ' stored form, where backslashes are doubled.
                Dim pKey As String = Me.EscapeString(EscapeKey(aKey))
                Dim iDataIndex As Double = -1

                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select * from TreeDataWithIndex where itempath = " & pPath & " and itemkey = " & pKey, _
                    Sub(args As BaseDatabase.EventArgsRead)
                        iDataIndex = args.Field.GetInt32("idx")
                    End Sub, Nothing)
                End Sub)
                Return iDataIndex
            Catch ex As Exception
                Throw New Exception("DataNo:" & ex.Message & "No.:" & aKey & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Positions are 1-based: aIndex 3 becomes offset 2, the third sibling by sortorder. A position
    ''' with no row returns the empty string, and the returned key is unescaped.
    ''' </summary>
    Public ReadOnly Property DataKeyOfNumber(ByVal aIndex As Integer) As String
        Get
            Try
                Dim iDataKey As String = Me.mCache.Index(Me.mCurrentPath, aIndex)
                If iDataKey IsNot Nothing Then
                    Return iDataKey
                End If

                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pDataKey As String = ""
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select itemkey from TreeData where itempath = " & pPath & " order by sortorder limit 1 offset " & CStr(aIndex - 1), _
                    Sub(args As BaseDatabase.EventArgsRead)
                        pDataKey = UnEscapeKey(args.Field.GetString("itemkey"))
                    End Sub, Nothing)
                End Sub)
                ' The empty string for a missing position is cached as well. ThreadOfNumber
                ' compares the key with the empty string to tell a missing position from an item
                ' that is not a thread.
                Me.mCache.Index(Me.mCurrentPath, aIndex) = pDataKey
                Return pDataKey
            Catch ex As Exception
                Throw New Exception("DataKeyOfNumber:" & ex.Message & "No.:" & aIndex & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the empty string when the key is absent, the same as for a thread row, whose stored
    ''' value is empty.
    ''' </summary>
    Public ReadOnly Property DataValue(ByVal aKey As String) As String
        Get
            Try
                Dim pCache As Cache.Element = Me.mCache.Data(Me.mCurrentPath, aKey)
                ' Read as (pCache?.Value Is Nothing) = False. Both a missing entry and a miss
                ' cached by Exists (Value Nothing) fall through to the query. A thread placeholder
                ' cached by Thread has an empty, non-Nothing value and is returned as it is.
                If pCache?.Value Is Nothing = False Then
                    Return pCache.Value
                End If

                Dim pKey As String = EscapeKey(aKey)
                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pName As String = Me.EscapeString(pKey)
                Dim pValue As String = ""
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " and itemkey = " & pName, _
                    Sub(args As BaseDatabase.EventArgsRead)
                        Dim pType As Integer = args.Field.GetInt32("type")
                        Dim pKey2 As String = Me.UnEscapeKey(args.Field.GetString("itemkey"))
                        Dim pValue2 As String = args.Field.GetString("itemvalue")
                        pValue = pValue2
                        ' The row is cached under the unescaped key read back, which equals aKey.
                        ' Later DataValue, DataType, Exists and Thread calls for the same key are
                        ' then answered from memory.
                        Me.mCache.Data(Me.mCurrentPath, pKey2) = New Cache.Element() With {
                            .Type = pType,
                            .Value = pValue2
                        }
                    End Sub _
                    , Nothing)
                End Sub)
                Return pValue
            Catch ex As Exception
                Throw New Exception("DataValue:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' aPath is relative to this handle and names a thread path plus a final key, both in stored
    ''' form. With current path \root\, the path \a\b\ reads key b of thread \root\a\.
    ''' </summary>
    Public ReadOnly Property DataValueOfPath(ByVal aPath As String) As String
        Get
            Try
                Dim pKeys() As String = Me.SplitPathAndKey(aPath)
                ' Dropping the trailing backslash lets aPath's leading backslash join on: \root
                ' plus \a\ gives \root\a\.
                Dim pBeforePath As String = Left(Me.mCurrentPath, Len(Me.mCurrentPath) - 1)
                Dim pCache As Cache.Element = Me.mCache.Data(pBeforePath & pKeys(0), Me.UnEscapeKey(pKeys(1)))
                If pCache?.Value Is Nothing = False Then
                    Return pCache.Value
                End If

                Dim pPath As String = Me.EscapeString(pBeforePath & pKeys(0))
                ' pKeys(1) comes from a path and is already in stored form, so it is quoted
                ' without EscapeKey. The cache lookup above unescapes it instead, to match the
                ' keys the other readers cache.
                Dim pName As String = Me.EscapeString(pKeys(1))
                Dim pValue As String = ""
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " and itemkey = " & pName, _
                    Sub(args As BaseDatabase.EventArgsRead)
                        Dim pType As Integer = args.Field.GetInt32("type")
                        Dim pKey As String = Me.UnEscapeKey(args.Field.GetString("itemkey"))
                        Dim pValue2 As String = args.Field.GetString("itemvalue")
                        pValue = pValue2
                        Me.mCache.Data(pBeforePath & pKeys(0), pKey) = New Cache.Element() With {
                            .Type = pType,
                            .Value = pValue2
                        }
                    End Sub _
                    , Nothing)
                End Sub)
                Return pValue
            Catch ex As Exception
                Throw New Exception("DataValueOfPath:" & ex.Message & "Path:" & aPath & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the value at a 1-based position. On a miss it stores both the position's key and the
    ''' key's value, so the next DataKeyOfNumber or DataValue for that row needs no query.
    ''' </summary>
    Public ReadOnly Property DataValueOfNumber(ByVal aIndex As Integer) As String
        Get
            Try
                Dim iDataKey As String = Me.mCache.Index(Me.mCurrentPath, aIndex)
                ' The query is skipped only when both the position and the key's value are cached.
                If iDataKey IsNot Nothing Then
                    Dim pCache As Cache.Element = Me.mCache.Data(Me.mCurrentPath, iDataKey)
                    If pCache?.Value Is Nothing = False Then
                        Return pCache.Value
                    End If
                End If

                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pValue As String = ""
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " order by sortorder limit 1 offset " & CStr(aIndex - 1), _
                    Sub(args As BaseDatabase.EventArgsRead)
                        Dim pType As Integer = args.Field.GetInt32("type")
                        Dim pKey As String = Me.UnEscapeKey(args.Field.GetString("itemkey"))
                        Dim pValue2 As String = args.Field.GetString("itemvalue")
                        pValue = pValue2
                        Me.mCache.Index(Me.mCurrentPath, aIndex) = pKey
                        Me.mCache.Data(Me.mCurrentPath, pKey) = New Cache.Element() With {
                            .Type = pType,
                            .Value = pValue2
                        }
                    End Sub _
                    , Nothing)
                End Sub)
                Return pValue
            Catch ex As Exception
                Throw New Exception("DataValueOfNumber:" & ex.Message & "No.:" & aIndex & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for an absent key, which is neither eDataType member, and callers compare the
    ''' result with eDataType values. A miss cached by Exists falls through to the query, as in
    ''' DataValue.
    ''' </summary>
    Public ReadOnly Property DataType(ByVal aKey As String) As eDataType
        Get
            Try
                Dim pCache As Cache.Element = Me.mCache.Data(Me.mCurrentPath, aKey)
                If pCache?.Value Is Nothing = False Then
                    ' An entry cached by Thread carries eDataType.Thread; the other entries carry
                    ' the row's own type.
                    Return pCache.Type
                End If

                Dim pKey As String = EscapeKey(aKey)
                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pName As String = Me.EscapeString(pKey)
                Dim iType As Integer = 0
                Me.mSqlite.RunSeriesProcessing( _
                Sub()
                    Me.mSqlite.ReadOnce( _
                    "select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " and itemkey = " & pName, _
                    Sub(args As BaseDatabase.EventArgsRead)
                        Dim pType As Integer = args.Field.GetInt32("type")
                        Dim pKey2 As String = Me.UnEscapeKey(args.Field.GetString("itemkey"))
                        Dim pValue As String = args.Field.GetString("itemvalue")
                        iType = pType
                        Me.mCache.Data(Me.mCurrentPath, pKey2) = New Cache.Element() With {
                            .Type = pType,
                            .Value = pValue
                        }
                    End Sub _
                    , Nothing)
                End Sub)
                Return iType
            Catch ex As Exception
                Throw New Exception("DataType:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' スレッドの位置を返します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Thread(ByVal aKey As String) As TreeDBClass
        Get
            ' Confirms that a child of type Thread exists under the key and returns a handle one
            ' level down. The handle shares this connection and cache and has Parent set to this
            ' handle; a missing key or one naming a data item raises ArgumentException.
            Try
                Dim pKey As String = EscapeKey(aKey)
                Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
                Dim pName As String = Me.EscapeString(pKey)

                ' The cache is keyed by the unescaped key, as every reader stores it, while the
                ' SQL below uses the escaped form.
                Dim pCache As Cache.Element = Me.mCache.Data(Me.mCurrentPath, aKey)
                If pCache Is Nothing Then
                    Me.mSqlite.RunSeriesProcessing( _
                    Sub()
                        ' Only a row of type Thread counts, so a data row with that key yields
                        ' zero and the same exception.
                        If Me.mSqlite.GetRecordCount( _
                        "select count(*) from TreeData where itempath = " & pPath & " and itemkey = " & pName & " and type = " & CStr(eDataType.Thread) _
                        ) = 0 Then
                            Throw New ArgumentException("スレッドが存在しません。Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
                        End If
                    End Sub)
                    ' The placeholder records a confirmed thread with an empty Value. Later Thread
                    ' and Exists calls skip the database, and DataValue returns the empty string,
                    ' as stored for a thread row.
                    Me.mCache.Data(Me.mCurrentPath, aKey) = New Cache.Element() With {
                        .Type = eDataType.Thread,
                        .Value = ""
                    }
                ElseIf pCache.Value Is Nothing OrElse pCache.Type <> eDataType.Thread Then
                    ' A cached miss (Value Nothing) or a data item is not a thread.
                    Throw New ArgumentException("スレッドが存在しません。Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
                End If
                ' The child path appends the escaped key and a backslash: key a\b under \root\
                ' gives \root\a\\b\, the itempath its children carry.
                Return New TreeDBClass(Me.mSqlite, Me.mCache) With {
                    .CurrentPath = Me.mCurrentPath & pKey & "\",
                    .Parent = Me
                }
            Catch ex As ArgumentException
                ' ArgumentException passes through without being wrapped, so ThreadOfNumber and
                ' other callers can catch it by type.
                Throw ex
            Catch ex As Exception
                Throw New Exception("Thread:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' パスを指定して位置を返します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ThreadOfPath(ByVal aPath As String) As TreeDBClass
        Get
            ' Split turns \a\b\ into "", a, b and "". The empty segments are skipped, so the
            ' result is Thread(a).Thread(b), and a path with no segments returns this handle. A
            ' doubled backslash becomes a single one in the segment, and Thread escapes it again.
            Dim pKeys() As String = Me.Split(aPath)
            Try
                Dim pDB As TreeDBClass = Me
                For Each pKey In pKeys
                    If pKey = "" Then Continue For
                    pDB = pDB.Thread(pKey)
                Next pKey
                Return pDB
            Catch ex As Exception
                Throw New Exception("ThreadOfPath:" & ex.Message & "Path:" & aPath & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' 現在のパスからNo.番目のスレッドの位置を返します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ThreadOfNumber(ByVal aIndex As Integer) As TreeDBClass
        Get
            Try
                ' The key at the 1-based position is looked up first; Thread then refuses it if it
                ' names a data item or nothing.
                Return Me.Thread(Me.DataKeyOfNumber(aIndex))
            Catch ex As ArgumentException
                ' DataKeyOfNumber gives the empty string for a position with no row, so that case
                ' gets its own message. Otherwise the position holds a data item and the original
                ' exception is rethrown.
                If Me.DataKeyOfNumber(aIndex) = "" Then
                    Throw New Exception("ThreadOfNumber:スレッドが存在しません。Key:" & aIndex & " CurrentPath:" & Me.mCurrentPath)
                End If
                Throw ex
            Catch ex As Exception
                Throw New Exception("ThreadOfNumber:" & ex.Message & "Key:" & aIndex & " CurrentPath:" & Me.mCurrentPath)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Set by Thread and CreateThread to the handle that produced the child; handles built directly
    ''' by a constructor keep Nothing.
    ''' </summary>
    Private mParent As TreeDBClass = Nothing
    Public Property Parent As TreeDBClass
        Get
            Return Me.mParent
        End Get
        Set(value As TreeDBClass)
            Me.mParent = value
        End Set
    End Property
    Public ReadOnly Property LevelNo As Integer
        Get
            ' Split of \root\ yields "", root and "", so LevelNo is 1. \root\a\ yields four
            ' segments, giving 2.
            Return Me.Split(Me.mCurrentPath).Length - 2
        End Get
    End Property

    ''' <summary>
    ''' Key names an item inside each sibling thread, not the sibling itself. With Key name, each
    ''' child thread is ranked by the value of its own name item, which CreateVirtualTableView
    ''' fetches with a subquery.
    ''' </summary>
    Public Class SortExArgument
        Public Key As String
        Public SortOrder As eSortOrder
        Public CompareType As eValueType

        Public Sub New(aKey As String, Optional aSortOrder As eSortOrder = eSortOrder.Ascending, Optional aCompareType As eValueType = eValueType._String)
            Me.Key = aKey
            Me.SortOrder = aSortOrder
            Me.CompareType = aCompareType
        End Sub
    End Class

    ''' <summary>
    ''' Opens the database, creates the table, indexes and view when TreeData is missing, and
    ''' positions the handle at \root\. A cacheMaxCount of zero or less turns off value caching, but
    ''' positions and counts are still kept.
    ''' </summary>
    Public Sub New(ByVal aDatabaseFilePath As String, Optional cacheMaxCount As Integer = 10000)
        Me.mDatabaseFilePath = aDatabaseFilePath
        Me.mCurrentPath = "\root\"
        Me.mSqlite = New SQLiteClass(aDatabaseFilePath, 3)
        Me.mSqlite.RunSeriesProcessing( _
        Sub()
            If Me.mSqlite.ExistsTable("TreeData") = False Then
                ' The primary key allows one row per key within an itempath; AddData and
                ' CreateThread count existing rows before inserting for that reason.
                Me.mSqlite.ExecuteNonQuery("create table TreeData ( itempath text,itemkey text,itemvalue text,sortorder real,type integer,primary key (itempath,itemkey))")
                Me.mSqlite.ExecuteNonQuery("create index idx1 on TreeData(sortorder)")
                Me.mSqlite.ExecuteNonQuery("create index idx2 on TreeData(itempath,sortorder)")
                Me.mSqlite.ExecuteNonQuery("create index idx3 on TreeData(itempath,itemkey,itemvalue)")
                ' idx is a 1-based rank among rows that share an itempath, recomputed per row on
                ' every read of the view; DataNo is its only reader here.
                Me.mSqlite.ExecuteNonQuery("create view TreeDataWithIndex as select *,(select count(*)+1 from TreeData as wkTreeData where wkTreeData.sortorder < TreeData.sortorder and wkTreeData.itempath = TreeData.itempath) as idx from TreeData")
            End If
        End Sub)
        Me.mCache = New Cache(cacheMaxCount)
    End Sub
    ''' <summary>
    ''' CurrentPath is left unset, so callers set it in an object initializer, as Thread and
    ''' CreateThread do. Passing a cache shares it; otherwise a new default-sized one is made.
    ''' </summary>
    Public Sub New(aSQLite As SQLiteClass, Optional aCache As Cache = Nothing)
        Me.mSqlite = aSQLite
        Me.mCache = If(aCache, New Cache())
    End Sub

    ''' <summary>
    ''' Loads every child of the current path in sortorder with one read whenever fewer positions
    ''' are cached than Count. This lets Keys, Values and KeysAndValues run without one query per
    ''' position.
    ''' </summary>
    Private Sub CreateAllIndexCache()
        If 0 < Me.Count AndAlso Me.mCache.IndexCount(Me.mCurrentPath) < Me.Count Then
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Me.mSqlite.RunSeriesProcessing(
            Sub()
                Me.mSqlite.Read("select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " order by sortorder", AddressOf BindCache, Nothing)
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Upserts a data item. An existing row gets only the new value and keeps its sortorder and
    ''' type, while a new row is appended with type 1. An empty key gets a generated name, described
    ''' below.
    ''' </summary>
    Public Sub AddData(ByVal aData As String, Optional ByVal aKey As String = "")
        Try
            Dim pKey As String = EscapeKey(aKey)
            Dim pPath As String = EscapeString(Me.mCurrentPath)
            Dim pName As String = EscapeString(pKey)
            Dim pValue As String = EscapeString(aData)
            Dim pSortOrder As String = "1"

            ' GetMaxSortOrder returns one more than the highest sortorder at this path, or 1 when
            ' the path has no rows, so a new row lands last.
            pSortOrder = GetMaxSortOrder(pPath)

            ' The generated name is the new sortorder written unquoted, e.g. 4 when the siblings'
            ' highest sortorder is 3.
            If pKey = "" Then pName = pSortOrder

            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                If 0 < Me.mSqlite.GetRecordCount("select count(*) from TreeData where itempath = " & pPath & " and itemkey = " & pName) Then
                    Me.mSqlite.ExecuteNonQuery("update TreeData set itemvalue = " & pValue & " where itempath = " & pPath & " and itemkey = " & pName & ";")
                Else
                    Me.mSqlite.ExecuteNonQuery("insert into TreeData values (" & pPath & "," & pName & "," & pValue & "," & pSortOrder & ",1);")
                End If
            End Sub)
            ' Drops the cached value for the key plus this path's positions and counts, so Count,
            ' DataValue and the iterators do not return pre-write results.
            Me.mCache.RemoveData(Me.mCurrentPath, aKey)
        Catch ex As Exception
            Throw New Exception("AddData:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a handle for the key whether or not a row had to be inserted. An existing row of
    ''' either type is left as it is.
    ''' </summary>
    Public Function CreateThread(Optional ByVal aKey As String = "") As TreeDBClass
        Dim pResult As TreeDBClass

        Try
            Dim pKey As String = EscapeKey(aKey)
            Dim pPath As String = EscapeString(Me.mCurrentPath)
            Dim pName As String = EscapeString(pKey)
            Dim pSortNo As String = "1"

            pSortNo = GetMaxSortOrder(pPath)

            ' An empty key gets the new sortorder as its name, as in AddData, and the same number
            ' is used for the child path below.
            If aKey = "" Then pName = pSortNo
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                If Me.mSqlite.GetRecordCount("select count(*) from TreeData where itempath = " & pPath & " and itemkey = " & pName) = 0 Then
                    Me.mSqlite.ExecuteNonQuery("insert into TreeData values (" & pPath & "," & pName & ",''," & pSortNo & ",2);")
                End If
            End Sub)

            ' The child path uses the escaped key, or the generated number, plus a backslash,
            ' matching the itempath the thread's children will get.
            Dim pDB As New TreeDBClass(Me.mSqlite, Me.mCache) With
            {
                .CurrentPath = Me.mCurrentPath & If(aKey = "", pSortNo, pKey) & "\",
                .Parent = Me
            }
            ' A miss cached for the key by Exists is dropped, and with it the positions and counts.
            Me.mCache.RemoveData(Me.mCurrentPath, If(aKey = "", pSortNo, aKey))
            pResult = pDB
        Catch ex As Exception
            Throw New Exception("CreateThread:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
        End Try
        Return pResult
    End Function

    ''' <summary>
    ''' パスを指定してスレッドを作成します。
    ''' </summary>
    ''' <param name="vPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateThreadOfPath(ByVal vPath As String) As TreeDBClass
        ' Walks the segments as ThreadOfPath does but creates each missing thread. Exists caches
        ' the row it finds, so the following DataType and Thread calls are answered from the
        ' cache. A segment naming a data item sets the result to Nothing.
        Dim pKeys() As String = Me.Split(vPath)
        Dim pDB As TreeDBClass = Me

        For Each pKey In pKeys
            If pKey.Length > 0 Then
                If pDB.Exists(pKey) = False Then
                    pDB = pDB.CreateThread(pKey)
                ElseIf pDB.DataType(pKey) = eDataType.Thread Then
                    pDB = pDB.Thread(pKey)
                Else
                    pDB = Nothing
                End If
            End If
        Next pKey

        Return pDB
    End Function

    Public Sub InsertData(ByVal aIndex As Integer, ByVal aData As String, Optional ByVal aKey As String = "")
        ' Adds or updates the item, then moves it to the 1-based position aIndex through Move.
        Try
            ' An empty key is given the name AddData would generate, so that the move finds it.
            If aKey = "" Then aKey = Me.GetMaxSortOrder(Me.EscapeString(Me.mCurrentPath))
            Me.AddData(aData, aKey)
            Me.MoveData(aKey, aIndex)
        Catch ex As Exception
            Throw New Exception("InsertData:" & ex.Message & "Key:" & aKey & "Index:" & CStr(aIndex) & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    Public Function InsertThread(ByVal aIndex As Integer, Optional ByVal aKey As String = "") As TreeDBClass
        Try
            ' Name returns the unescaped last segment and Move escapes it again, so a key
            ' containing a backslash finds the same row. The handle returned by MoveThread is not
            ' used; pDB is returned instead.
            Dim pDB = Me.CreateThread(aKey)
            Me.MoveThread(pDB.Name, aIndex)
            Return pDB
        Catch ex As Exception
            Throw New Exception("InsertThread:" & ex.Message & "Key:" & aKey & "Index:" & CStr(aIndex) & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' データが存在するか参照します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Exists(ByVal aKey As String) As Boolean
        ' A cached entry answers directly. A miss cached earlier gives False, and a value or a
        ' thread placeholder gives True.
        Try
            Dim pCache As Cache.Element = Me.mCache.Data(Me.mCurrentPath, aKey)
            If pCache Is Nothing = False Then
                Return pCache.Value Is Nothing = False
            End If

            Dim pKey As String = EscapeKey(aKey)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Dim pName As String = Me.EscapeString(pKey)
            Dim bExist As Boolean = False
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                ' The first callback caches the row found. The second caches a miss, with Value
                ' Nothing, under the unescaped key. DataValue and DataType read such a miss as not
                ' cached, and Thread reads it as no thread.
                Me.mSqlite.ReadOnce( _
                "select type, itemkey, itemvalue from TreeData where itempath = " & pPath & " and itemkey = " & pName, _
                Sub(args As BaseDatabase.EventArgsRead)
                    Dim pType As Integer = args.Field.GetInt32("type")
                    Dim pKey2 As String = Me.UnEscapeKey(args.Field.GetString("itemkey"))
                    Dim pValue As String = args.Field.GetString("itemvalue")
                    bExist = True
                    Me.mCache.Data(Me.mCurrentPath, pKey2) = New Cache.Element() With
                    {
                        .Type = pType,
                        .Value = pValue
                    }
                End Sub _
                , Sub()
                    Me.mCache.Data(Me.mCurrentPath, aKey) = New Cache.Element() With
                    {
                        .Type = 0,
                        .Value = Nothing
                    }
                End Sub)
            End Sub)
            Return bExist

        Catch ex As Exception
            Throw New Exception("Exists:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' パスを指定してキーを持つか参照します。
    ''' </summary>
    ''' <param name="aPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExistsOfPath(ByVal aPath As String) As Boolean
        ' Checks whether any row has the itempath formed from this handle's path and aPath up to
        ' its last backslash, i.e. whether that thread has at least one child. With current path
        ' \root\ and aPath \a\b, the itempath is \root\a\, and the text after the last backslash
        ' is not used.
        Try
            Dim pChilePath As String = Left(Me.mCurrentPath, Len(Me.mCurrentPath) - 1)
            Dim pPath As String = Me.EscapeString(pChilePath & aPath.Substring(0, aPath.LastIndexOf("\") + 1))
            Dim bExist As Boolean = False
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.ReadOnce( _
                "select itemvalue from TreeData where itempath = " & pPath, _
                Sub(args As BaseDatabase.EventArgsRead)
                    bExist = True
                End Sub, Nothing)
            End Sub)
            Return bExist
        Catch ex As Exception
            Throw New Exception("ExistsOfPath:" & ex.Message & "Path:" & aPath & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row for the key and, when it is a thread, every row below it.
    ''' </summary>
    Public Sub RemoveData(ByVal aKey As String)
        Try
            Dim pKey As String = EscapeKey(aKey)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Dim pName As String = Me.EscapeString(pKey)

            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath = " & pPath & " and itemkey = " & pName)

                ' EscapeLike makes backslash, percent and underscore literal before the trailing %
                ' is added. Key a therefore removes rows under \root\a\ but not under \root\ab\.
                pPath = EscapeLike(Me.mCurrentPath & pKey & "\", "{0}%")
                Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath like " & pPath)
            End Sub)
            ' The cache entry for the key is dropped, along with this path's positions and counts.
            Me.mCache.RemoveData(Me.mCurrentPath, aKey)
        Catch ex As Exception
            Throw New Exception("RemoveData:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' パスを指定してキー、値を削除します。
    ''' </summary>
    ''' <param name="vPath"></param>
    ''' <remarks></remarks>
    Public Sub RemoveDataOfPath(ByVal vPath As String)
        ' Works like RemoveData but takes a relative path as DataValueOfPath does. \a\b\ under
        ' \root\ removes key b of \root\a\ and every row under \root\a\b\.
        Try
            Dim pKeys() As String = Me.SplitPathAndKey(vPath)
            Dim pBeforePath As String = Left(Me.mCurrentPath, Len(Me.mCurrentPath) - 1)

            Dim pPath As String = Me.EscapeString(pBeforePath & pKeys(0))
            Dim pName As String = Me.EscapeString(pKeys(1))
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath = " & pPath & " and itemkey = " & pName)

                pPath = EscapeLike(pBeforePath & pKeys(0) & pKeys(1) & "\", "{0}%")
                Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath like " & pPath)
            End Sub)
            Me.mCache.RemoveData(pBeforePath & pKeys(0), Me.UnEscapeKey(pKeys(1)))
        Catch ex As Exception
            Throw New Exception("RemoveDataOfPath:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' No番目のキーを削除します。
    ''' </summary>
    ''' <param name="aIndex"></param>
    ''' <remarks></remarks>
    Public Sub RemoveDataOfNumber(ByVal aIndex As Integer)
        ' Finds the key at the 1-based position; UnBindCache then passes it to RemoveData, so a
        ' thread there is removed with its subtree. A position with no row removes nothing.
        Try
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.ReadOnce( _
                "select itemkey from TreeData where itempath = " & pPath & " order by sortorder limit 1 offset " & CStr(aIndex - 1), _
                AddressOf UnBindCache, Nothing)
            End Sub)
        Catch ex As Exception
            Throw New Exception("RemoveDataOfNumber:" & ex.Message & "No.:" & aIndex & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' 2つのデータのキーを入れ替えします。
    ''' </summary>
    ''' <param name="aKey1"></param>
    ''' <param name="aKey2"></param>
    Public Sub SwapData(ByVal aKey1 As String, ByVal aKey2 As String)
        ' Exchanges the sortorder values of two siblings, so their positions trade places while
        ' the other siblings keep theirs. Both keys must exist, or ArgumentException is raised
        ' before anything is written.
        Try
            Dim pKey1 As String = EscapeKey(aKey1)
            Dim pKey2 As String = EscapeKey(aKey2)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Dim pName1 As String = Me.EscapeString(pKey1)
            Dim pName2 As String = Me.EscapeString(pKey2)
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                '---- Key1 変換 ----
                Dim pSortOrder1 As Double
                ' The second callback, whose message reports Key1 as not found, throws before
                ' either update runs. Key2 below is checked the same way.
                Me.mSqlite.ReadOnce(
                "select sortorder from TreeData where itempath = " & pPath & " and itemkey = " & pName1,
                Sub(args As BaseDatabase.EventArgsRead)
                    pSortOrder1 = args.Field.GetDouble("sortorder")
                End Sub _
                ,
                Sub()
                    Throw New ArgumentException("SwapData:Key1:" & Chr(34) & aKey1 & Chr(34) & "が見つかりません。 CurrentPath:" & Me.mCurrentPath)
                End Sub)

                '---- Key2 変換 ----
                Dim pSortOrder2 As Double
                Me.mSqlite.ReadOnce( _
                "select sortorder from TreeData where itempath = " & pPath & " and itemkey = " & pName2, _
                Sub(args As BaseDatabase.EventArgsRead)
                    pSortOrder2 = args.Field.GetDouble("sortorder")
                End Sub _
                ,
                Sub()
                    Throw New ArgumentException("SwapData:Key2:" & Chr(34) & aKey2 & Chr(34) & "が見つかりません。 CurrentPath:" & Me.mCurrentPath)
                End Sub)

                Me.mSqlite.ExecuteNonQuery("update TreeData set sortorder = " & CStr(pSortOrder1) & " where itempath = " & pPath & " and itemkey = " & pName2)
                Me.mSqlite.ExecuteNonQuery("update TreeData set sortorder = " & CStr(pSortOrder2) & " where itempath = " & pPath & " and itemkey = " & pName1)
            End Sub)
            ' The whole cache is cleared because the positions of this path change and any handle
            ' sharing the cache may hold them.
            Me.mCache.Clear()
        Catch ex As ArgumentException
            Throw ex
        Catch ex As Exception
            Throw New Exception("SwapData:" & ex.Message & "Key1:" & aKey1 & " Key2:" & aKey2 & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' スレッド内のデータをクリアします。
    ''' </summary>
    Public Sub Clear()
        ' Deletes every row whose itempath starts with the current path, i.e. all children and
        ' descendants. The thread's own row, stored at the parent's path, stays. On the root
        ' handle this empties everything under \root\.
        Try
            Dim pPath As String = EscapeLike(mCurrentPath, "{0}%")
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath like " & pPath)
            End Sub)
            Me.mCache.Clear()
        Catch ex As Exception
            Throw New Exception("Clear:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses whether Sort orders siblings by their stored value or by their key.
    ''' </summary>
    Public Enum eItemType
        Value
        Key
    End Enum
    Public Enum eSortOrder
        Ascending
        Descending
    End Enum
    ''' <summary>
    ''' Numeric makes comparisons use cast (... as real), so 10 sorts after 9 instead of before it
    ''' as text would.
    ''' </summary>
    Public Enum eValueType
        _String
        Numeric
    End Enum

    ''' <summary>
    ''' スレッドのデータをソートします。
    ''' </summary>
    ''' <param name="aSortOrder">昇順、降順</param>
    ''' <param name="aType">ソート対象がキー、値</param>
    ''' <param name="aCompareType">ソート対象種別が文字列、数値</param>
    Public Sub Sort(Optional ByVal aSortOrder As eSortOrder = eSortOrder.Ascending, Optional ByVal aType As eItemType = eItemType.Value, Optional ByVal aCompareType As eValueType = eValueType._String)
        ' Rewrites the sortorder of every sibling to 1, 2, 3 and so on in the chosen order, making
        ' the order permanent. Fewer than two siblings leave nothing to reorder.
        Try
            If Me.Count <= 1 Then Exit Sub

            Dim pSortField As String
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Dim pSortOrder As Integer = 1
            If aCompareType = eValueType._String Then
                If aType = eItemType.Value Then
                    pSortField = "itemvalue"
                Else
                    pSortField = "itemkey"
                End If
            Else
                If aType = eItemType.Value Then
                    ' SQLite casts text that does not start with a number to 0, so such values
                    ' sort together with zero.
                    pSortField = "cast (itemvalue as real)"
                Else
                    pSortField = "cast (itemkey as real)"
                End If
            End If
            If aSortOrder = eSortOrder.Ascending Then
                pSortField = pSortField & " asc"
            Else
                pSortField = pSortField & " desc"
            End If
            Me.mSqlite.RunSeriesProcessing(
            Sub()
                Me.mSqlite.Read( _
                "select itemkey from TreeData where itempath = " & pPath & " order by " & pSortField, _
                Sub(args As BaseDatabase.EventArgsRead)
                    With args.Field
                        ' Updates run inside the read callback and number the rows 1, 2, 3 in read
                        ' order. The stored itemkey is quoted directly because it is already in
                        ' escaped form.
                        Me.mSqlite.ExecuteNonQuery( _
                        "update TreeData set sortorder = " & CStr(pSortOrder) & " where itempath = " & pPath & " and itemkey = " & EscapeString(.GetString("itemkey")) & ";")
                        pSortOrder = pSortOrder + 1
                    End With
                End Sub, Nothing)
            End Sub _
            )
            ' Only this path's positions and counts are reset, since sorting changes no value or
            ' type.
            Me.mCache.ClearIndex(Me.mCurrentPath)
        Catch ex As Exception
            Throw New Exception("Sort:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' スレッドのデータをソートした結果をListで返します。
    ''' </summary>
    ''' <param name="aSortExArguments"></param>
    ''' <returns></returns>
    Public Function GetSortExList(ByVal aSortExArguments As List(Of SortExArgument)) As List(Of String)
        ' Returns the keys in the sorted order without writing. The keys come as stored, with
        ' backslashes doubled, unlike Keys, which unescapes them.
        Return Me.SortExSub(aSortExArguments, False)
    End Function

    ''' <summary>
    ''' スレッドのデータをソートします。
    ''' </summary>
    ''' <param name="aSortExArguments">ソート条件</param>
    ''' <param name="aDestructive">破壊的操作を行う</param>
    Public Sub SortEx(ByVal aSortExArguments As List(Of SortExArgument), Optional ByVal aDestructive As Boolean = True)

        ' With aDestructive True, the default, the sorted order is written into sortorder; with
        ' False the keys are collected and discarded.
        Call Me.SortExSub(aSortExArguments, aDestructive)

    End Sub
    ''' <summary>
    ''' Builds one query that ranks the siblings by values found inside each sibling. It then either
    ''' renumbers sortorder 1, 2, 3 in that order or collects the keys into a list. An empty path
    ''' returns the empty list.
    ''' </summary>
    Private Function SortExSub(ByVal aSortExArguments As List(Of SortExArgument), Optional ByVal aDestructive As Boolean = True) As List(Of String)
        Dim vSql As String = ""
        Dim vResultList As New List(Of String)(New String() {})

        Try
            If Me.Count = 0 Then
                Return vResultList
            End If

            Dim pVirctualTableCreateElement As New List(Of String)
            Dim pOrderByElements As New List(Of String)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)

            Dim pSortOrder As Integer = 1

            ' Fills the subquery columns and order terms for each argument; the order terms end
            ' with sortorder asc, so ties keep the stored order.
            Me.CreateVirtualTableView(aSortExArguments, pVirctualTableCreateElement, pOrderByElements)

            Me.mSqlite.RunSeriesProcessing(
            Sub()
                ' With one argument, Key name and descending, the text becomes select
                ' td1.*,(select itemvalue as name from TreeData where itempath = td1.itempath ||
                ' td1.itemkey || '\' and itemkey = 'name') as name from TreeData td1 where
                ' td1.itempath = '\root\' order by name desc,sortorder asc.
                vSql = String.Format(
                      "select td1.*" _
                      & If(pVirctualTableCreateElement.Count = 0, "", ",{0}") _
                      & " from TreeData td1 where td1.itempath = " & pPath _
                      & " order by {1}", _
                      String.Join(",", pVirctualTableCreateElement.ToArray()), _
                      String.Join(",", pOrderByElements.ToArray()))

                Me.mSqlite.Read(
                vSql, _
                Sub(args As BaseDatabase.EventArgsRead)
                    With args.Field
                        If aDestructive = True Then
                            Me.mSqlite.ExecuteNonQuery( _
                            "update TreeData set sortorder = " & CStr(pSortOrder) _
                            & " where itempath = " & Me.EscapeString(.GetString("itempath")) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";")
                        Else
                            vResultList.Add(.GetString("itemkey"))
                        End If
                        pSortOrder = pSortOrder + 1
                    End With
                End Sub, Nothing)
            End Sub _
            )
            If aDestructive = True Then
                ' Renumbering changes positions for this path, so the whole shared cache is
                ' dropped.
                Me.mCache.Clear()
            End If

            Return vResultList

        Catch ex As Exception
            Throw New Exception("SortEx:" & ex.Message & "SQL:" & vSql & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first child thread, in stored order, whose aTargetKey item equals aSearchString,
    ''' or Nothing. Data items are skipped. A thread lacking the item compares as the empty string,
    ''' so searching for "" also matches it.
    ''' </summary>
    Public Function SearchEx(ByVal aSearchString As String, ByVal aTargetKey As String) As TreeDBClass
        For Each pKey As String In Me.Keys
            If Me.DataType(pKey) = eDataType.Thread AndAlso Me.Thread(pKey).DataValue(aTargetKey) = aSearchString Then
                Return Me.Thread(pKey)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' aItemList names inner items that become columns usable by name in aWhere. aWhere is an SQL
    ''' condition added as is, and aLimit is appended after order by, e.g. limit 10 offset 20. The
    ''' matching keys are returned as stored.
    ''' </summary>
    Public Function SearchEx(ByVal aItemList As List(Of String), ByVal aWhere As String, Optional ByVal aSortExArguments As List(Of SortExArgument) = Nothing, Optional ByVal aLimit As String = "") As List(Of String)
        Dim vResultList As New List(Of String)(New String() {})
        Dim sql As String = ""
        Try
            If Me.Count = 0 Then
                Return vResultList
            End If

            Dim pVirctualTableCreateElement As New List(Of String)
            Dim pTableItems As New OrderedDictionary
            Dim pOrderByElements As New List(Of String)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)

            ' Without sort arguments the result follows the stored sortorder.
            If aSortExArguments IsNot Nothing Then
                Me.CreateVirtualTableView(aSortExArguments, pVirctualTableCreateElement, pOrderByElements, pTableItems)
            Else
                pOrderByElements.Add("sortorder asc")
            End If

            ' Names already added as sort columns are skipped through pTableItems, so an item used
            ' both to sort and to filter appears once in the select list.
            Me.CreateVirtualTableViewWhere(aItemList, pVirctualTableCreateElement, pTableItems)

            Me.mSqlite.RunSeriesProcessing(
            Sub()
                sql = String.Format(
                      "select td1.*" _
                      & If(pVirctualTableCreateElement.Count = 0, "", ",{0}") _
                      & " from TreeData td1 where td1.itempath = " & pPath _
                      & If(aWhere <> "", " and " & aWhere & " ", "") _
                      & "order by {1} {2}", _
                      String.Join(",", pVirctualTableCreateElement.ToArray()), _
                      String.Join(",", pOrderByElements.ToArray()), _
                      aLimit)

                Me.mSqlite.Read(
                sql, _
                Sub(args As BaseDatabase.EventArgsRead)
                    With args.Field
                        vResultList.Add(.GetString("itemkey"))
                    End With
                End Sub, Nothing)
            End Sub _
            )

            Return vResultList

        Catch ex As Exception
            Throw New Exception("SearchEx:" & ex.Message & "SQL:" & sql & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Counts the rows that SearchEx would match with the same aItemList and aWhere. aLimit goes
    ''' right after the condition, since no ordering is involved.
    ''' </summary>
    Public Function SearchExCount(ByVal aItemList As List(Of String), ByVal aWhere As String, Optional ByVal aLimit As String = "") As Integer
        Dim sql As String = ""
        Try
            If Me.Count = 0 Then
                Return 0
            End If

            Dim pVirctualTableCreateElement As New List(Of String)
            Dim pTableItems As New OrderedDictionary
            Dim pOrderByElements As New List(Of String)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)

            Me.CreateVirtualTableViewWhere(aItemList, pVirctualTableCreateElement, pTableItems)

            Dim iCount As Integer = 0
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                sql = String.Format(
                      "select count(*) as 件数" _
                      & If(pVirctualTableCreateElement.Count = 0, "", ",{0}") _
                      & " from TreeData td1 where td1.itempath = " & pPath _
                      & If(aWhere <> "", " and " & aWhere & " ", "") _
                      & " {1}", _
                      String.Join(",", pVirctualTableCreateElement.ToArray()), _
                      aLimit)

                Me.mSqlite.Read( _
                sql, _
                Sub(args As BaseDatabase.EventArgsRead)
                    With args.Field
                        iCount = .GetInt32("件数")
                    End With
                End Sub _
                , Nothing)
            End Sub _
            )

            Return iCount

        Catch ex As Exception
            Throw New Exception("SearchExCount:" & ex.Message & "SQL:" & sql & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Returns the 1-based place of aSearchItemKey among the rows matched by aWhere, in the order
    ''' SearchEx gives with the same arguments. It returns 0 when the path is empty or the key is
    ''' not among the matched rows.
    ''' </summary>
    Public Function GetLineNumber(
        ByVal aSearchItemKey As String,
        ByVal aItemList As List(Of String),
        ByVal aWhere As String,
        ByVal aSortExArguments As List(Of SortExArgument)
    ) As Integer
        Dim strOrderBySql As New StringBuilder()
        Try
            If Me.Count = 0 Then
                Return 0
            End If

            Dim pVirctualTableCreateElement As New List(Of String)
            Dim pTableItems As New OrderedDictionary
            Dim pOrderByElements As New List(Of String)
            Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
            Dim iOrderByCount As Integer = 1

            If aSortExArguments IsNot Nothing Then
                Me.CreateVirtualTableView(aSortExArguments, pVirctualTableCreateElement, pOrderByElements, pTableItems)
            Else
                pOrderByElements.Add("sortorder asc")
                ' Without arguments only the sortorder tie clause below is built.
                aSortExArguments = New List(Of SortExArgument)
            End If

            Me.CreateVirtualTableViewWhere(aItemList, pVirctualTableCreateElement, pTableItems)

            ' The filtered row set is built once as text and used twice, as T1 for the rows
            ' counted and as T2 for the searched row.
            Dim strFromSql As String = String.Format(
                "(select td1.*" _
                & If(pVirctualTableCreateElement.Count = 0, "", ",{0}") _
                & " from TreeData td1 where td1.itempath = " & pPath _
                & If(aWhere <> "", " and " & aWhere & ") ", ") "),
                  String.Join(",", pVirctualTableCreateElement.ToArray()))

            Dim sqlEscapes As New StringBuilder()
            ' The place is one plus the number of T1 rows ordered before T2.
            strOrderBySql.Append("select (select count(*)+1 from ").Append(strFromSql).Append(" as T1 where (")

            ' Group ic compares the first ic-1 sort keys for equality and the ic-th with < or >.
            ' With A ascending and B descending, the groups are (T1.A < T2.A) or (T1.A = T2.A and
            ' T1.B > T2.B), followed by the tie group built below.
            For ic As Integer = 1 To aSortExArguments.Count
                If sqlEscapes.Length > 0 Then
                    sqlEscapes.Append(" or (")
                End If

                iOrderByCount = 1
                For Each elm As SortExArgument In aSortExArguments
                    If iOrderByCount <> 1 Then
                        sqlEscapes.Append(" and ")
                    End If
                    sqlEscapes.Append(Me.CastReal("T1." & elm.Key, elm.CompareType))
                    ' Only the ic-th key gets the ordering comparison: < for ascending, since
                    ' smaller values come first, and > for descending.
                    If iOrderByCount = ic Then
                        '項目数より外に出たとき
                        If aSortExArguments.Item(iOrderByCount - 1).SortOrder = eSortOrder.Ascending Then
                            '昇順の時
                            sqlEscapes.Append(" < ")
                        Else
                            '降順の時
                            sqlEscapes.Append(" > ")
                        End If
                    Else
                        'それ以外
                        sqlEscapes.Append(" = ")
                    End If
                    sqlEscapes.Append(Me.CastReal("T2." & elm.Key, elm.CompareType))

                    If ic = iOrderByCount Then
                        '項目数を越えたとき
                        Exit For
                    End If
                    iOrderByCount = iOrderByCount + 1
                Next
                sqlEscapes.Append(")")
            Next ic
            '同じ優先順位の場合にソート順で検索
            sqlEscapes.Append(If(sqlEscapes.Length > 0, " or (", ""))
            ' The tie group needs every sort key equal and a lower sortorder, matching the
            ' trailing sortorder asc that CreateVirtualTableView adds.
            iOrderByCount = 1
            For Each elm As SortExArgument In aSortExArguments
                If iOrderByCount <> 1 Then
                    sqlEscapes.Append(" and ")
                End If
                sqlEscapes.Append(Me.CastReal("T1." & elm.Key, elm.CompareType))
                sqlEscapes.Append(" = ")
                sqlEscapes.Append(Me.CastReal("T2." & elm.Key, elm.CompareType))

                iOrderByCount = iOrderByCount + 1
            Next
            ' With no arguments the whole condition is T1.sortorder < T2.sortorder, which yields
            ' the stored position.
            sqlEscapes.Append(If(aSortExArguments.Count > 0, " and ", "") & "T1.sortorder < T2.sortorder")
            sqlEscapes.Append(")")
            sqlEscapes.Append(") as 順位 from ").Append(strFromSql).Append(" as T2 ")
            ' T2 is narrowed to the searched row, and its key is compared with the stored form, so
            ' backslashes must be doubled as in SearchEx results.
            sqlEscapes.Append(" where T2.itemkey = ").Append(EscapeString(aSearchItemKey))

            strOrderBySql.Append(sqlEscapes.ToString())

            Dim iRowNumber As Integer = 0
            Me.mSqlite.RunSeriesProcessing( _
            Sub()
                Me.mSqlite.Read( _
                strOrderBySql.ToString(), _
                Sub(args As BaseDatabase.EventArgsRead)
                    With args.Field
                        iRowNumber = .GetInt32("順位")
                        iOrderByCount = iOrderByCount + 1
                    End With
                End Sub _
                , Nothing)
            End Sub _
            )

            ' Remains 0 if the read returns no row, i.e. the key is not among the filtered rows.
            Return iRowNumber

        Catch ex As Exception
            Throw New Exception("GetLineNumber:" & ex.Message & "SQL:" & strOrderBySql.ToString() & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Quotes each key as an SQL string literal and joins them with spaces: a and b'c give 'a'
    ''' 'b''c'.
    ''' </summary>
    Public Shared Function CreateKeyForVirtualTable(aKeyList As List(Of String))
        Dim pResult As New List(Of String)
        For Each pElm In aKeyList
            pResult.Add("'" & pElm.Replace("'", "''") & "'")
        Next
        Return String.Join(" ", pResult.ToArray)
    End Function

    ''' <summary>
    ''' Runs aSql as given. For each row it reads the columns named in aItemNames as strings, in
    ''' that order, and collects one list per row. The cache is not read or updated.
    ''' </summary>
    Public Function CustomSelect(ByVal aSql As String, aItemNames As List(Of String)) As List(Of List(Of String))
        Try
            Dim pResult As New List(Of List(Of String))
            Me.mSqlite.RunSeriesProcessing(
            Sub()
                Me.mSqlite.Read(
                aSql,
                Sub(args As BaseDatabase.EventArgsRead)
                    Dim pRow As New List(Of String)
                    With args.Field
                        For Each pName In aItemNames
                            pRow.Add(.GetString(pName))
                        Next
                    End With
                    pResult.Add(pRow)
                End Sub _
                , Nothing)
            End Sub _
            )
            Return pResult
        Catch ex As Exception
            Throw New Exception("CustomQuery:" & ex.Message & "SQL:" & aSql & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' キャストSQLを返す
    ''' </summary>
    ''' <param name="aItemName"></param>
    ''' <param name="aType"></param>
    ''' <returns></returns>
    Private Function CastReal(ByVal aItemName As String, aType As eValueType) As String
        ' Numeric wraps the expression in cast ... as real; string comparison uses the expression
        ' unchanged.
        If aType = eValueType.Numeric Then
            Return String.Format("cast ({0} as real)", aItemName)
        End If
        Return aItemName
    End Function

    ''' <summary>
    ''' 独自クエリーのSELECT句とORDER BY句を生成
    ''' </summary>
    ''' <param name="aSortExArguments"></param>
    ''' <param name="aItems"></param>
    ''' <param name="aOrder"></param>
    Private Sub CreateVirtualTableView(
        ByVal aSortExArguments As List(Of SortExArgument),
        ByRef aItems As List(Of String),
        ByRef aOrder As List(Of String),
        Optional ByRef aItemNames As OrderedDictionary = Nothing
    )
        ' For each argument this adds a subquery column named after the key and the matching order
        ' term. OrderedDictionary.Add throws on a name already present, so a key repeated in the
        ' arguments fails when aItemNames is passed, as SearchEx and GetLineNumber do.
        For Each pSortExArgument As SortExArgument In aSortExArguments
            If aItemNames IsNot Nothing Then
                aItemNames.Add(pSortExArgument.Key, pSortExArgument.Key)
            End If
            ' The subquery reads the item stored under that key one level below each sibling. A
            ' data sibling has no children, so its column is NULL.
            aItems.Add(
                String.Format(
                    "(select itemvalue as {0} from TreeData where itempath = td1.itempath || td1.itemkey || '\' and itemkey = '{0}') as {0}",
                    pSortExArgument.Key
                )
            )
            Dim strOrder As String
            If pSortExArgument.SortOrder = eSortOrder.Ascending Then
                strOrder = "asc"
            Else
                strOrder = "desc"
            End If
            If pSortExArgument.CompareType = eValueType._String Then
                aOrder.Add(String.Format("{0} {1}", pSortExArgument.Key, strOrder))
            Else
                aOrder.Add(String.Format("cast ({0} as real) {1}", pSortExArgument.Key, strOrder))
            End If
        Next

        'itemのソート順を最後に入れる
        aOrder.Add("sortorder asc")
    End Sub

    ''' <summary>
    ''' Adds subquery columns for filter items not yet present. aItemNames must be given, because
    ''' Contains is called on it; each caller here passes one.
    ''' </summary>
    Private Sub CreateVirtualTableViewWhere(
        ByVal aItemList As List(Of String),
        ByRef aItems As List(Of String),
        Optional ByRef aItemNames As OrderedDictionary = Nothing
    )
        For Each pItemName As String In aItemList
            If aItemNames.Contains(pItemName) = False Then
                aItemNames.Add(pItemName, pItemName)
                aItems.Add(
                        String.Format(
                            "(select itemvalue as {0} from TreeData where itempath = td1.itempath || td1.itemkey || '\' and itemkey = '{0}') as {0}",
                            pItemName
                    )
                )
            End If
        Next
    End Sub

    ''' <summary>
    ''' スレッドを別のスレッドに移動します。
    ''' </summary>
    ''' <param name="aFromPath"></param>
    ''' <param name="aToPath"></param>
    ''' <remarks></remarks>
    Public Sub MoveThread(ByVal aFromPath As String, ByVal aToPath As String)
        ' Moves a thread given as a relative path, such as \a\b\, to another relative path, both
        ' taken from this handle's path. A target that is an existing thread receives the source's
        ' children. Otherwise the source row itself is renamed into the target place.
        Dim pFromPath As String = aFromPath
        Dim pToPath As String = aToPath
        Dim pFromKeys() As String = Me.SplitPathAndKey(pFromPath)
        Dim pToKeys() As String = Me.SplitPathAndKey(pToPath)
        Dim bExist As Boolean = False
        Dim iType As Integer = 0

        Try
            If pFromPath = pToPath Then
                Throw New Exception("移動元と移動先のパスが同じです。")
            End If
            ' A target that starts with the source lies inside the moved subtree, so \a\ to \a\b\
            ' is refused. Both paths need their trailing backslash for this test, since \a\ is not
            ' a prefix of \ab\.
            If pToPath.IndexOf(pFromPath) = 0 Then
                '移動元から見た移動先の場所が、移動先の文字列が移動元と一致する一番左の場合
                Throw New Exception("子階層には移動できません。")
            End If

            ' The current path without its trailing backslash, so \root plus \a\b\ gives
            ' \root\a\b\.
            Dim pPath As String = Left(Me.mCurrentPath, Len(Me.mCurrentPath) - 1)

            Dim bFromPath As String = Me.EscapeString(pPath & pFromKeys(0))
            Dim bFromKey As String = Me.EscapeString(pFromKeys(1))
            Dim bToPath As String = Me.EscapeString(pPath & pToKeys(0))
            Dim bToKey As String = Me.EscapeString(pToKeys(1))
            Me.mSqlite.RunSeriesProcessing(
            Sub()
                Me.mSqlite.ReadOnce( _
                "select type from TreeData where itempath = " & bToPath & " and itemkey = " & bToKey, _
                Sub(args As BaseDatabase.EventArgsRead)
                    iType = args.Field.GetInt32("type")
                    bExist = True
                End Sub, Nothing)

                If bExist Then
                    '移動先のパスにキーが存在する場合、空のスレッドの時、削除します。
                    If iType <> eDataType.Thread Then
                        Throw New Exception("移動先に同名のキーを持つデータがあり、移動できません。")
                    End If

                    ' When the target thread already exists, the source's own row is deleted, and
                    ' its children are merged under the target by the read below.
                    Me.mSqlite.ExecuteNonQuery("delete from TreeData where itempath = " & bFromPath & " and itemkey = " & bFromKey & ";")
                Else
                    '移動先のスレッドがない場合、作成します。
                    Me.CreateThreadOfPath(pToKeys(0))
                    Dim pSortOrder As String = "1"
                    ' CreateThreadOfPath has just made the target's parent chain below this
                    ' handle, e.g. \c\ becomes thread c. The source row then gets the target path,
                    ' the target key and the next sortorder there.
                    pSortOrder = GetMaxSortOrder(bToPath)

                    Me.mSqlite.ExecuteNonQuery("update TreeData set itempath = " & bToPath & ",itemkey = " & bToKey & ",sortorder = " & pSortOrder & " where itempath = " & bFromPath & " and itemkey = " & bFromKey & ";")
                End If

                ' Each descendant row is rewritten by replacing the leading aFromPath in its itempath
                ' with aToPath. A row that collides with an existing target row copies its value over
                ' and is deleted; the others go to the end of their new level.
                pFromPath = EscapeLike(pPath & aFromPath, "{0}%")
                Me.mSqlite.Read( _
                "select * from TreeData where itempath like " & pFromPath, _
                Sub(args As BaseDatabase.EventArgsRead)
                    Dim bRecordExist As Boolean

                    With args.Field
                        ' Regex.Escape keeps the backslashes in the prefix literal, and ^ anchors
                        ' the replacement at the start. Moving \a\b\ to \c\d\ under \root\ turns
                        ' \root\a\b\x\ into \root\c\d\x\.
                        Dim pBundlePath As String = Regex.Replace(.GetString("itempath"), "^" & Regex.Escape(pPath & aFromPath), pPath & aToPath)
                        bRecordExist = False

                        Me.mSqlite.ReadOnce( _
                        "select count(itempath) as record_count from TreeData " _
                        & " where itempath = " & Me.EscapeString(pBundlePath) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";", _
                        Sub(args2 As BaseDatabase.EventArgsRead)
                            If args2.Field.GetInt32("record_count") > 0 Then
                                bRecordExist = True
                            End If
                        End Sub, Nothing)

                        If bRecordExist Then
                            '同じパスに同一のキーがある場合
                            Me.mSqlite.ExecuteNonQuery( _
                            "update TreeData set itemvalue = " & Me.EscapeString(.GetString("itemvalue")) & " where itempath = " & Me.EscapeString(pBundlePath) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";")
                            Me.mSqlite.ExecuteNonQuery( _
                            "delete from TreeData " _
                            & " where itempath = " & Me.EscapeString(.GetString("itempath")) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";")
                        Else
                            Dim pSortOrder As String = "1"
                            pSortOrder = GetMaxSortOrder(Me.EscapeString(pBundlePath))

                            Me.mSqlite.ExecuteNonQuery( _
                            "update TreeData set itempath = " & Me.EscapeString(pBundlePath) & ",sortorder = " & pSortOrder _
                            & " where itempath = " & Me.EscapeString(.GetString("itempath")) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";")
                        End If

                    End With
                End Sub _
                , Nothing)
            End Sub)
            ' Paths of many rows change, so the whole shared cache is dropped.
            Me.mCache.Clear()
        Catch ex As Exception
            Throw New Exception("MoveThread:" & ex.Message & " FromPath:" & aFromPath & " ToPath:" & aToPath)
        End Try
    End Sub

    ''' <summary>
    ''' スレッドを移動します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <param name="aIndex"></param>
    Public Function MoveThread(ByVal aKey As String, ByVal aIndex As Integer) As TreeDBClass
        ' Moves the sibling to the 1-based position first and then returns its handle through
        ' Thread. Thread throws if the key does not name a thread, but only after the move has
        ' run.
        Try
            Me.Move(aKey, aIndex)

            Return Me.Thread(aKey)
        Catch ex As Exception
            Throw New Exception("MoveThread:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' データを移動します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <param name="aIndex"></param>
    Public Sub MoveData(ByVal aKey As String, ByVal aIndex As Integer)
        ' Moves a sibling of either type to a 1-based position; failures are wrapped with the key
        ' and the current path.
        Try
            Me.Move(aKey, aIndex)
        Catch ex As Exception
            Throw New Exception("MoveData:" & ex.Message & "Key:" & aKey & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Sub

    ''' <summary>
    ''' スレッドを移動します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <param name="aIndex"></param>
    ''' <remarks></remarks>
    Private Sub Move(ByVal aKey As String, ByVal aIndex As Integer)
        ' Gives the key a sortorder that places it at position aIndex. A value above Count sends
        ' the row to the end. Otherwise the new value lies between the current holders of
        ' positions aIndex-1 and aIndex, or below the first row.
        Dim pKey As String = EscapeKey(aKey)
        Dim pPath As String = Me.EscapeString(Me.mCurrentPath)
        Dim pName As String = Me.EscapeString(pKey)
        Dim pSortNo As String = "1"

        Me.mSqlite.RunSeriesProcessing( _
        Sub()
            ' A key with no row at this path is ignored: no error is raised and the cache is left
            ' as it is.
            If Me.mSqlite.GetRecordCount("select count(*) from TreeData where itempath = " & pPath & " and itemkey = " & pName) > 0 Then
                ' Any index past the last position appends the row with the highest sortorder plus
                ' one.
                If Me.Count < aIndex Then
                    pSortNo = Me.GetMaxSortOrder(pPath)
                    Me.mSqlite.ExecuteNonQuery("update TreeData set sortorder = " & pSortNo & " where itempath = " & pPath & " and itemkey = " & pName & ";")
                Else
                    Dim pNewSortOrder As Double
                    If aIndex <= 1 Then
                        ' Half of the first row's sortorder puts the key before it, e.g. 1 becomes
                        ' 0.5, and repeated moves to the front give 0.25 and then 0.125.
                        pNewSortOrder = Me.GetSortOrder(pPath, Me.EscapeString(EscapeKey(Me.DataKeyOfNumber(1)))) / 2
                    Else
                        Dim pSortOrder1 As Double = Me.GetSortOrder(pPath, Me.EscapeString(EscapeKey(Me.DataKeyOfNumber(aIndex))))
                        Dim pSortOrder2 As Double = Me.GetSortOrder(pPath, Me.EscapeString(EscapeKey(Me.DataKeyOfNumber(aIndex - 1))))
                        ' With A at 1, B at 2 and C at 3, moving C to position 2 takes B's 2 and
                        ' A's 1, giving 1.5, so the order becomes A, C, B.
                        pNewSortOrder = (pSortOrder1 - pSortOrder2) / 2 + pSortOrder2
                    End If

                    Me.mSqlite.ExecuteNonQuery("update TreeData set sortorder = " & CStr(pNewSortOrder) & " where itempath = " & pPath & " and itemkey = " & pName & ";")
                End If

                ' Positions at this path change, so the shared cache is cleared, but only when a
                ' row was moved.
                Me.mCache.Clear()
            End If
        End Sub)
    End Sub

    ''' <summary>
    ''' スレッドを別のスレッドにコピーします。
    ''' </summary>
    ''' <param name="aFromPath"></param>
    ''' <param name="aToPath"></param>
    ''' <remarks></remarks>
    Public Sub CopyThread(ByVal aFromPath As String, ByVal aToPath As String)
        ' Copies within this database, with the same handle as source and target, so the same-path
        ' and into-subtree checks apply.
        Call Me.CopyThread(aFromPath, aToPath, Me)
    End Sub

    ''' <summary>
    ''' スレッドを別のスレッドにコピーします。
    ''' </summary>
    ''' <param name="aFromPath"></param>
    ''' <param name="aToPath"></param>
    ''' <param name="aToTreeDB">コピー先データベース</param>
    Public Sub CopyThread(ByVal aFromPath As String, ByVal aToPath As String, ByVal aToTreeDB As TreeDBClass)
        Dim pFromPath As String = aFromPath
        Dim pToPath As String = aToPath
        Dim pFromKeys() As String = Me.SplitPathAndKey(pFromPath)
        Dim pToKeys() As String = Me.SplitPathAndKey(aToPath)
        Dim bExist As Boolean = False
        Dim iType As Integer = 0

        Try
            '同じDB内の処理か？
            If Me Is aToTreeDB Then
                ' These checks run only when the target is this very handle; a separate handle,
                ' even on the same file, skips them.
                If pFromPath = pToPath Then
                    Throw New Exception("コピー元とコピー先のパスが同じです。")
                End If
                If pToPath.IndexOf(pFromPath) = 0 Then
                    '移動元から見た移動先の場所が、移動先の文字列が移動元と一致する一番左の場合
                    Throw New Exception("子階層にはコピーできません。")
                End If
            End If

            ' Source and target paths are each taken relative to their own handle's path, with the
            ' trailing backslash dropped so the relative path's leading one joins on.
            Dim pFromBasePath As String = Left(Me.mCurrentPath, Len(Me.mCurrentPath) - 1)
            Dim pToBasePath As String = Left(aToTreeDB.CurrentPath, Len(aToTreeDB.CurrentPath) - 1)

            Dim bFromPath As String = Me.EscapeString(pFromBasePath & pFromKeys(0))
            Dim bFromKey As String = Me.EscapeString(pFromKeys(1))

            Dim bToPath As String = Me.EscapeString(pToBasePath & pToKeys(0))
            Dim bToKey As String = Me.EscapeString(pToKeys(1))

            Me.mSqlite.RunSeriesProcessing(
            Sub()
                ' Whether the target key exists is checked in the target database, since that is
                ' where the rows are written.
                aToTreeDB.Sqlite.ReadOnce( _
                "select type from TreeData where itempath = " & bToPath & " and itemkey = " & bToKey, _
                Sub(args As BaseDatabase.EventArgsRead)
                    iType = args.Field.GetInt32("type")
                    bExist = True
                End Sub, Nothing)

                If bExist Then
                    If iType <> eDataType.Thread Then
                        Throw New Exception("コピー先に同名のキーを持つデータがあり、コピーできません。")
                    End If
                Else
                    '移動先のスレッドがない場合、作成します。
                    aToTreeDB.CreateThreadOfPath(pToKeys(0))
                    Dim pSortOrder As String = "1"
                    pSortOrder = aToTreeDB.GetMaxSortOrder(bToPath)

                    ' A missing target thread is created as an empty type 2 row at the end of its
                    ' level, after its parent chain has been made.
                    aToTreeDB.Sqlite.ExecuteNonQuery("insert into TreeData values (" & bToPath & "," & bToKey & ",''," & pSortOrder & ",2);")
                End If

                pFromPath = EscapeLike(pFromBasePath & aFromPath, "{0}%")
                ' Rows are read in sortorder and each new row is appended at its level, so
                ' siblings keep their relative order in the target.
                Me.mSqlite.Read( _
                "select * from TreeData where itempath like " & pFromPath & " order by sortorder", _
                Sub(args As BaseDatabase.EventArgsRead)
                    Dim bRecordExist As Boolean

                    With args.Field
                        Dim pBundlePath As String = .GetString("itempath")
                        Dim pFromPrefixPattern = Regex.Escape(pFromBasePath & pFromKeys(0) & pFromKeys(1) & "\")

                        ' The source thread's child prefix is replaced with the target's: copying
                        ' \a\b\ to \c\d\ under \root\ turns \root\a\b\x\ into \root\c\d\x\.
                        pBundlePath = Regex.Replace(pBundlePath, "^" & pFromPrefixPattern, pToBasePath & pToKeys(0) & pToKeys(1) & "\")

                        bRecordExist = False
                        aToTreeDB.Sqlite.ReadOnce( _
                            "select count(itempath) as record_count from TreeData " _
                            & " where itempath = " & Me.EscapeString(pBundlePath) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";", _
                            Sub(args2 As BaseDatabase.EventArgsRead)
                                If args2.Field.GetInt32("record_count") > 0 Then
                                    bRecordExist = True
                                End If
                            End Sub, Nothing)

                        ' A key already present at the new path only gets the source value; its
                        ' sortorder and type stay. The source row is kept because this is a copy.
                        If bRecordExist Then
                            '同じパスに同一のキーがある場合
                            aToTreeDB.Sqlite.ExecuteNonQuery( _
                                "update TreeData set itemvalue = " & Me.EscapeString(.GetString("itemvalue")) & " where itempath = " & Me.EscapeString(pBundlePath) & " and itemkey = " & Me.EscapeString(.GetString("itemkey")) & ";")
                        Else
                            Dim pSortOrder As String = "1"
                            pSortOrder = aToTreeDB.GetMaxSortOrder(Me.EscapeString(pBundlePath))

                            ' A new row keeps the source row's type, so nested threads are copied
                            ' as threads.
                            aToTreeDB.Sqlite.ExecuteNonQuery( _
                            "insert into TreeData values (" & Me.EscapeString(pBundlePath) & "," & Me.EscapeString(.GetString("itemkey")) & "," & Me.EscapeString(.GetString("itemvalue")) & "," & pSortOrder & "," & CStr(.GetInt32("type")) & ");")
                        End If

                    End With
                End Sub _
                , Nothing)
            End Sub)
            Me.mCache.Clear()
            ' The target handle keeps its own cache when it is another database.
            aToTreeDB.ClearCache()
        Catch ex As Exception
            Throw New Exception("CopyThread:" & ex.Message & " FromPath:" & aFromPath & " ToPath:" & aToPath)
        End Try
    End Sub

    ''' <summary>
    ''' キーのパスを返します。
    ''' </summary>
    Public Function GetPathOfKey() As String
        ' Drops the leading \root\ so the path can be passed to the relative-path methods of the
        ' root handle: \root\a\b\ becomes \a\b\.
        Return Regex.Replace(Me.mCurrentPath, "^\\root\\", "\")
    End Function
    Public Delegate Sub DelegateVisit(ByVal aTreeDb As TreeDBClass)
    Public Sub Accept(ByVal pDelegateVisit As DelegateVisit)
        ' Hands this handle to the delegate; any traversal is left to the delegate.
        Call pDelegateVisit(Me)
    End Sub

    ''' <summary>
    ''' rootとkeyに分解します
    ''' </summary>
    ''' <param name="aPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SplitPathAndKey(ByVal aPath As String) As String()
        ' Splits a path ending with a backslash into the part up to its last separator and the
        ' final key, scanning backwards. Doubled backslashes count as key characters and are
        ' stepped over.
        Try
            Dim pIndex As Integer = aPath.Length - 1
            Dim pName As String = ""
            Dim pResult(1) As String
            Dim iWork As Integer = 0

            While pIndex > 0
                If aPath.Substring(pIndex, 1) = "\" Then
                    '\記号があった時
                    If aPath.Substring(pIndex - 1, 1) <> "\" Then
                        ' A single backslash is a separator; a backslash preceded by another one
                        ' is an escaped character, and the scan jumps past both.
                        iWork = iWork + 1
                        pIndex = pIndex - 1
                    Else
                        pIndex = pIndex - 2
                    End If
                Else
                    '\記号以外の記号があった場合、前に進む
                    pIndex = pIndex - 1
                End If
                ' At the second separator the index is moved back onto that separator, so the
                ' parent part ends with it.
                If iWork = 2 Then
                    pIndex = pIndex + 1
                    Exit While
                End If
            End While

            If pIndex < 0 Then
                Return pResult
            End If

            ' \root\a\ gives \root\ and a, \root\ gives \ and root, and \a\ gives \ and a. The key
            ' drops the trailing backslash.
            pResult(0) = aPath.Substring(0, pIndex + 1)
            pResult(1) = aPath.Substring(pIndex + 1, aPath.Length - pIndex - 2)

            Return pResult
        Catch ex As Exception
            Throw New Exception("SplitPathAndKey:" & ex.Message & "Path:" & aPath)
        End Try
    End Function

    ''' <summary>
    ''' データを読込みます。クラス関数
    ''' </summary>
    ''' <param name="aTreeDb"></param>
    ''' <param name="aDataClass"></param>
    Public Sub ImportData(ByVal aTreeDb As TreeDBClass, ByVal aDataClass As DataClass)
        Dim pTreeDb As TreeDBClass = aTreeDb

        ' Recreates the items of aDataClass under aTreeDb, creating threads and recursing into
        ' them, and adding string data with AddData. Items of any other type are skipped, and
        ' everything is appended in the key order of aDataClass.
        For Each pItem As String In aDataClass.Key
            If aDataClass.DataType(pItem) = DataClass.eDataType.Thread Then
                Me.ImportData(aTreeDb.CreateThread(pItem), aDataClass.Thread(pItem))
            Else
                If aDataClass.DataType(pItem) = DataClass.eDataType.StringData Then
                    pTreeDb.AddData(aDataClass.DataValue(pItem), pItem)
                End If
            End If
        Next
        pTreeDb = Nothing
    End Sub

    ''' <summary>
    ''' 自身の下にある情報をDataにコピーします。
    ''' </summary>
    ''' <param name="aData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThreadOfDataClass(ByVal aData As DataClass) As DataClass
        ' The reverse of ImportData. It copies each thread recursively through aData.CreateThread
        ' and each string item through aData.AddData, in stored order, and returns aData.
        For Each pKey In Me.Keys
            If Me.DataType(pKey) = eDataType.Thread Then
                Me.Thread(pKey).ThreadOfDataClass(aData.CreateThread(pKey))
            Else
                If Me.DataType(pKey) = eDataType.StringData Then
                    aData.AddData(Me.DataValue(pKey), pKey)
                End If
            End If
        Next
        Return aData
    End Function

    ''' <summary>
    ''' 現在のパスのソート順の最大値を返します。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMaxSortOrder(ByVal aPath As String) As String
        ' aPath must already be quoted by EscapeString. A path with no rows gives 1; a highest
        ' sortorder of 3 gives 4, and of 2.5 gives 3.5.
        Dim pSortOrder As String = "1"

        Me.mSqlite.RunSeriesProcessing( _
        Sub()
            Me.mSqlite.ReadOnce( _
            "select sortorder from TreeData where itempath = " & aPath & " order by sortorder desc limit 1", _
            Sub(args As BaseDatabase.EventArgsRead)
                If Not args.Field.IsDBNull("sortorder") Then
                    pSortOrder = CStr(args.Field.GetDouble("sortorder") + 1)
                End If
            End Sub, Nothing)
        End Sub)
        Return pSortOrder
    End Function

    ''' <summary>
    ''' 指定したキーのソート順を返します。
    ''' </summary>
    ''' <param name="aPath"></param>
    ''' <param name="aKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSortOrder(ByVal aPath As String, ByVal aKey As String) As Double
        ' Both arguments must already be quoted, and the result is 1 when the key has no row. Move
        ' passes keys through EscapeKey before quoting.
        Dim pSortOrder As Double = 1

        Me.mSqlite.RunSeriesProcessing( _
        Sub()
            Me.mSqlite.ReadOnce( _
            "select sortorder from TreeData where itempath = " & aPath & " and itemkey = " & aKey, _
            Sub(args As BaseDatabase.EventArgsRead)
                If Not args.Field.IsDBNull("sortorder") Then
                    pSortOrder = args.Field.GetDouble("sortorder")
                End If
            End Sub, Nothing)
        End Sub)
        Return pSortOrder
    End Function

    ''' <summary>
    ''' クォートのエスケープ処理をした文字列を返します。(' で前後を区切ります。)
    ''' </summary>
    ''' <param name="aValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EscapeString(ByVal aValue As String) As String
        ' Wraps the text in single quotes and doubles the quotes inside: it's becomes 'it''s'.
        Return "'" & Replace(aValue, "'", "''", , , CompareMethod.Binary) & "'"
    End Function

    ''' <summary>
    ''' パスの文字列をエスケープする
    ''' </summary>
    ''' <param name="aValue"></param>
    ''' <returns></returns>
    Public Shared Function EscapeLike(ByVal aValue As String, Optional aLikeFormat As String = "") As String
        ' Backslashes are doubled first, so the escapes added afterwards for % and _ are not
        ' doubled again. The format is applied afterwards, so its % stays a wildcard: \root\a_b\
        ' with {0}% gives '\\root\\a\_b\\%' escape '\'.
        Dim vResult As String = aValue.Replace("\", "\\").Replace("'", "''").Replace("%", "\%").Replace("_", "\_")

        If aLikeFormat <> "" Then
            vResult = String.Format(aLikeFormat, vResult)
        End If

        Return "'" & vResult & "' escape '\'"
    End Function

    ''' <summary>
    ''' 行キーのエスケープ処理をした文字列を返します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EscapeKey(ByVal aKey As String) As String
        ' Doubles backslashes so that a key such as a\b, stored as a\\b, is not taken for two path
        ' segments.
        Return aKey.Replace("\", "\\")
    End Function
    ''' <summary>
    ''' 行キーのエスケープ処理をしている文字列を元に戻して返します。
    ''' </summary>
    ''' <param name="aKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnEscapeKey(ByVal aKey As String) As String
        ' Reverses EscapeKey: a\\b becomes a\b.
        Return aKey.Replace("\\", "\")
    End Function

    ''' <summary>
    ''' pathを分解して返します。\\はエスケープになります。
    ''' </summary>
    ''' <param name="aString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Split(ByVal aString As String) As String()
        ' Splits on single backslashes and turns each doubled backslash into one character of the
        ' segment: a\\b\c gives a\b and c.
        With New ArrayList
            Dim pString As String = ""
            Dim pNextString As String
            Dim iIndex As Integer = 0
            While iIndex <> aString.Length
                If iIndex < aString.Length - 1 Then
                    pNextString = aString.Substring(iIndex + 1, 1)
                Else
                    pNextString = ""
                End If
                If aString.Substring(iIndex, 1) = "\" Then
                    If pNextString = "\" Then
                        pString = pString & aString.Substring(iIndex, 1)
                        iIndex = iIndex + 2
                    Else
                        .Add(pString)
                        pString = ""
                        iIndex = iIndex + 1
                    End If
                Else
                    pString = pString & aString.Substring(iIndex, 1)
                    iIndex = iIndex + 1
                End If
            End While
            ' The text after the last separator is always added, so a trailing backslash yields a
            ' final empty segment.
            .Add(pString)
            Return CType(.ToArray(GetType(String)), String())
        End With
    End Function

    Public Sub BeginTransaction()
        ' Only the connection is involved; cached entries made inside the transaction stay until
        ' written over or cleared.
        Me.mSqlite.BeginTransaction()
    End Sub

    Public Sub Commit()
        Me.mSqlite.Commit()
    End Sub

    Public Sub Rollback()
        ' The cache may hold values written inside the transaction, so it is dropped after the
        ' rollback.
        Me.mSqlite.Rollback()
        Me.ClearCache()
    End Sub

    Public Sub Disconnect()
        ' The cache is cleared along with the connection.
        Me.mSqlite.Disconnect()
        Me.ClearCache()
    End Sub

    Public Function CloseTemporarily() As Boolean
        ' Disconnect runs only when RunWhenNotProcessing calls it, and its Boolean is returned.
        ' The cache is not cleared here.
        Return Me.mSqlite.RunWhenNotProcessing( _
        Sub()
            Me.mSqlite.Disconnect()
        End Sub _
        )
    End Function

    Public Sub ClearCache()
        Me.mCache.Clear()
    End Sub

    Public Sub RemoveCache(key As String)
        ' Drops the cached entry for the key along with this path's positions and counts.
        Me.mCache.RemoveData(Me.mCurrentPath, key)
    End Sub

    Private Sub BindCache(args As BaseDatabase.EventArgsRead)
        With args.Field
            Dim type As Integer = .GetInt32("type")
            Dim key As String = Me.UnEscapeKey(.GetString("itemkey"))
            Dim value As String = .GetString("itemvalue")
            ' The reader's LineCounter is stored as the position, which DataKeyOfNumber and
            ' DataValueOfNumber read as 1-based.
            Me.mCache.Index(Me.mCurrentPath, CInt(args.LineCounter)) = key
            Me.mCache.Data(Me.mCurrentPath, key) = New Cache.Element() With {.Type = type, .Value = value}
        End With
    End Sub

    Private Sub UnBindCache(args As BaseDatabase.EventArgsRead)
        ' Removes the row found at a position, with its subtree, through RemoveData.
        Me.RemoveData(Me.UnEscapeKey(args.Field.GetString("itemkey")))
    End Sub

    Public Class Cache
        ''' <summary>
        ''' Values keyed by path and key joined without a separator: \root\ and a give \root\a.
        ''' </summary>
        Private mCacheData As Dictionary(Of String, Element)
        ''' <summary>
        ''' Keys in the order they were last set; the first entry is evicted when the limit is
        ''' reached.
        ''' </summary>
        Private mCacheDataOrder As List(Of String)
        Private mCacheDataMaxCount As Integer
        ''' <summary>
        ''' Per path, a map from 1-based position to unescaped key.
        ''' </summary>
        Private mCacheIndex As Dictionary(Of String, Dictionary(Of Integer, String))
        ''' <summary>
        ''' Per path, the child count, where -1 means not known; mCacheDataCount does the same for
        ''' data items only.
        ''' </summary>
        Private mCacheCount As Dictionary(Of String, Integer)
        Private mCacheDataCount As Dictionary(Of String, Integer)

        Public Sub New(Optional cacheDataMaxCount As Integer = 10000)
            Me.mCacheDataMaxCount = cacheDataMaxCount
            Me.mCacheData = New Dictionary(Of String, Element)
            Me.mCacheDataOrder = New List(Of String)
            Me.mCacheIndex = New Dictionary(Of String, Dictionary(Of Integer, String))
            Me.mCacheCount = New Dictionary(Of String, Integer)
            Me.mCacheDataCount = New Dictionary(Of String, Integer)
        End Sub


        ''' <summary>
        ''' 登録された数を取得します
        ''' </summary>
        ''' <param name="path"></param>
        ''' <returns></returns>
        Public Function IndexCount(ByVal path As String) As Integer
            ' Creates an empty position map for an unknown path, so the result is 0 rather than an
            ' error.
            If Me.mCacheIndex.ContainsKey(path) = False Then
                Me.mCacheIndex(path) = New Dictionary(Of Integer, String)
            End If
            Return Me.mCacheIndex(path).Count
        End Function


        ''' <summary>
        ''' インデックス番号に対応するkey
        ''' </summary>
        ''' <param name="path"></param>
        ''' <param name="index_"></param>
        ''' <returns></returns>
        Default Public Property Index(ByVal path As String, ByVal index_ As Integer) As String
            Get
                If Me.mCacheIndex.ContainsKey(path) AndAlso Me.mCacheIndex(path).ContainsKey(index_) Then
                    Return Me.mCacheIndex(path)(index_)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                If Me.mCacheIndex.ContainsKey(path) = False Then
                    Me.mCacheIndex(path) = New Dictionary(Of Integer, String)
                End If
                Me.mCacheIndex(path)(index_) = value
            End Set
        End Property

        ''' <summary>
        ''' Empties the position map for the path and resets both of its counts to -1.
        ''' </summary>
        Public Sub ClearIndex(ByVal path As String)
            If Me.mCacheIndex.ContainsKey(path) Then
                Me.mCacheIndex(path).Clear()
            Else
                Me.mCacheIndex(path) = New Dictionary(Of Integer, String)
            End If
            Me.ClearCount(path)
        End Sub


        ''' <summary>
        ''' A path never stored reads as -1, and the getter records that value.
        ''' </summary>
        Public Property Count(ByVal path As String) As Integer
            Get
                If Me.mCacheCount.ContainsKey(path) = False Then
                    Me.mCacheCount(path) = -1
                End If
                Return Me.mCacheCount(path)
            End Get
            Set(value As Integer)
                Me.mCacheCount(path) = value
            End Set
        End Property
        Public Sub ClearCount(ByVal path As String)
            Me.ClearDataCount(path)
            Me.mCacheCount(path) = -1
        End Sub


        Public Property DataCount(ByVal path As String) As Integer
            Get
                If Me.mCacheDataCount.ContainsKey(path) = False Then
                    Me.mCacheDataCount(path) = -1
                End If
                Return Me.mCacheDataCount(path)
            End Get
            Set(value As Integer)
                Me.mCacheDataCount(path) = value
            End Set
        End Property


        Public Sub ClearDataCount(ByVal path As String)
            Me.mCacheDataCount(path) = -1
        End Sub


        Public Property Data(ByVal path As String, ByVal key As String) As Element
            Get
                Dim pPath = path & key
                ' With a limit of zero or less nothing is ever stored, so the getter always
                ' returns Nothing.
                If 0 < Me.mCacheDataMaxCount AndAlso Me.mCacheData.ContainsKey(pPath) Then
                    Return Me.mCacheData(pPath)
                End If
                Return Nothing
            End Get
            Set(value As Element)
                If Me.mCacheDataMaxCount > 0 Then
                    Dim pPath = path & key
                    ' With a limit of 2 and entries x and y, setting z evicts x, leaving y and z.
                    ' Setting y again moves it to the end, leaving z and y.
                    If Me.mCacheDataMaxCount <= Me.mCacheDataOrder.Count Then
                        If Me.mCacheData.ContainsKey(pPath) Then
                            Me.mCacheDataOrder.Remove(pPath)
                        Else
                            Me.mCacheData.Remove(Me.mCacheDataOrder(0))
                            Me.mCacheDataOrder.RemoveAt(0)
                        End If
                    ElseIf Me.mCacheData.ContainsKey(pPath) Then
                        Me.mCacheDataOrder.Remove(pPath)
                    End If
                    Me.mCacheDataOrder.Add(pPath)
                    Me.mCacheData(pPath) = value
                End If
            End Set
        End Property

        Public Sub RemoveData(ByVal path As String, ByVal key As String)
            Dim pPath = path & key
            ' Positions and counts for the path are reset even when no value was cached for the
            ' key.
            If 0 < Me.mCacheDataMaxCount AndAlso Me.mCacheData.ContainsKey(pPath) Then
                Me.mCacheDataOrder.Remove(pPath)
                Me.mCacheData.Remove(pPath)
            End If
            Me.ClearIndex(path)
        End Sub

        Public Sub Clear()
            If 0 < Me.mCacheDataMaxCount Then
                Me.mCacheDataOrder.Clear()
                Me.mCacheData.Clear()
            End If
            ' Positions and counts are kept whatever the data limit, so they are always cleared.
            Me.mCacheIndex.Clear()
            Me.mCacheCount.Clear()
            Me.mCacheDataCount.Clear()
        End Sub

        ''' <summary>
        ''' Value Nothing marks a cached miss from Exists; an empty Value with Type Thread is the
        ''' placeholder Thread stores.
        ''' </summary>
        Public Class Element
            Public Type As Integer
            Public Value As String
        End Class
    End Class

    ''' <summary>
    ''' Yields the unescaped keys in stored order. The end value Count is read once when the loop
    ''' starts, and CreateAllIndexCache usually leaves each position cached.
    ''' </summary>
    Public Iterator Function Keys() As IEnumerable(Of String)
        Try
            Me.CreateAllIndexCache()
            For i As Integer = 1 To Me.Count
                Yield Me.DataKeyOfNumber(i)
            Next i
        Catch ex As Exception
            Throw New Exception("Keys:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Yields the values in stored order, with the empty string for threads, using the positions
    ''' and values cached by CreateAllIndexCache.
    ''' </summary>
    Public Iterator Function Values() As IEnumerable(Of String)
        Try
            Me.CreateAllIndexCache()
            For i As Integer = 1 To Me.Count
                Yield Me.DataValueOfNumber(i)
            Next i
        Catch ex As Exception
            Throw New Exception("Values:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' Each pair comes from the same position, so key and value belong to the same row.
    ''' </summary>
    Public Iterator Function KeysAndValues() As IEnumerable(Of KeyValuePair(Of String, String))
        Try
            Me.CreateAllIndexCache()
            For i As Integer = 1 To Me.Count
                Yield New KeyValuePair(Of String, String)(Me.DataKeyOfNumber(i), Me.DataValueOfNumber(i))
            Next i
        Catch ex As Exception
            Throw New Exception("KeysAndValues:" & ex.Message & " CurrentPath:" & Me.mCurrentPath)
        End Try
    End Function

    ''' <summary>
    ''' The values match the type column written by AddData (1) and CreateThread (2); DataType
    ''' returns 0 for an absent key.
    ''' </summary>
    Public Enum eDataType
        StringData = 1
        Thread = 2
    End Enum
End Class
End Namespace
