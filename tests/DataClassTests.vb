''' <summary>
''' Checks DataClass through its public surface: paths such as "\A\a\\b\", where a backslash inside
''' a key is written twice, key order with generated numeric keys, natural sorting of threads by a
''' child value, references, and saving and loading two named sections of one .ini file through
''' DataSaveLoadClass. Each test builds its own tree, so no state passes between tests.
''' </summary>
Public Class DataClassTests
    <Fact>
    Sub Paths_DefaultMemberAndTheTemplatePathForm_Agree()
        Dim aData As New DataClass
        aData.CreateThread("A").CreateThread("a\b").AddData("v", "Name")
        Dim aThread As DataClass = aData("A").Thread("a\b")
        ' The key "a\b" appears in the path as "a\\b", so it is not split at its own backslash,
        ' and the path both starts and ends with a backslash.
        Assert.Equal("\A\a\\b\", aThread.GetPathOfKey(""))
        Assert.Same(aThread, aData("\A\a\\b\"))
        ' ThreadOfPath and DataValueOfPath are given the path after FileSystemClass.DelYen, and
        ' the next assertion adds "\Name" straight after that result to reach the value.
        Assert.Same(aThread, aData.ThreadOfPath(FileSystemClass.DelYen(aThread.GetPathOfKey(""))))
        Assert.Equal("v", aData.DataValueOfPath(FileSystemClass.DelYen(aThread.GetPathOfKey("")) & "\Name"))
        Assert.True(aData.ExistsOfPath("\A\a\\b\"))
        Assert.False(aData.ExistsOfPath("\A\none\"))
        ' A path that ends at a value rather than a thread does not count as existing for
        ' ExistsOfPath.
        Assert.False(aData.ExistsOfPath("\A\a\\b\Name\"))
        ' A missing path or key gives an empty string from the value getters, while the thread
        ' getters throw ArgumentException, also when the key holds a string rather than a thread.
        Assert.Equal("", aData.DataValueOfPath("\A\none\Name"))
        Assert.Equal("", aThread.DataValue("none"))
        Assert.Throws(Of ArgumentException)(Function() aData("\A\none\"))
        Assert.Throws(Of ArgumentException)(Function() aThread.Thread("Name"))
    End Sub

    <Fact>
    Sub Keys_KeepOrder_GenerateNumbers_AndReplaceInPlace()
        Dim aData As New DataClass
        aData.AddData("x", "b")
        ' An empty key asks for a generated number: with only "b" present the thread gets "2", and
        ' later AddData calls with the integer key 3 and with no key give "3" and "4".
        Dim aFirst As DataClass = aData.CreateThread("")
        aData.AddData("y", 3)
        aData.AddData("z")
        ' Adding under an existing key replaces the value in place: "b" keeps its first position
        ' and now holds "x2".
        aData.AddData("x2", "b")
        Assert.Equal({"b", "2", "3", "4"}, aData.Key.ToArray())
        Assert.Equal("x2", aData.DataValue("b"))
        ' CreateThread on a key that already holds a thread returns that same thread.
        ' ThreadOfNumber(2) also gives it, and key "2" is the second entry here as well.
        Assert.Same(aFirst, aData.CreateThread("2"))
        Assert.Same(aFirst, aData.ThreadOfNumber(2))
        Assert.Equal("2", aFirst.Name)
        Assert.Equal(DataClass.eDataType.Thread, aData.DataType("2"))
        Assert.Equal(DataClass.eDataType.StringData, aData.DataType("3"))
        ' A missing key gives a DataType of zero, which is not compared with any named member.
        Assert.Equal(0, CInt(aData.DataType("none")))
        aData.Clear()
        Assert.Equal(0, aData.Count)
    End Sub

    <Fact>
    Sub SortExNatural_OrdersThreadsByAChildValue_AndReferencesFindThreads()
        Dim aData As New DataClass
        ' Each of the four threads holds one value under key "0". Sorting by that value with
        ' StringX is expected to compare runs of digits as numbers, so "a2" comes before "a10".
        For Each aValue As String In {"a10", "a2", "b1", "a1"}
            aData.CreateThread("").AddData(aValue, "0")
        Next
        aData.SortExNatural("0", DataClass.eSortOrder.Ascending, DataClass.eValueType.StringX)
        Assert.Equal({"a1", "a2", "a10", "b1"}, aData.Key.Select(Function(aKey) aData(aKey).DataValue("0")).ToArray())
        ' A zero-padded number equal to a shorter one: the letters after it decide, either way round.
        Assert.True(NaturalSortOrder.Compare("a001y", "a1x") > 0)
        ' With the arguments swapped the sign of the result flips as well.
        Assert.True(NaturalSortOrder.Compare("a1x", "a001y") < 0)
        Dim aReferences As New DataClass
        ' AddReference stores thread "1" under the key "C:\top". Its value "a10" shows that the
        ' sort changed the order of the threads without renaming their keys.
        aReferences.AddReference(aData.Thread("1"), "C:\top")
        Assert.Equal("a10", aReferences.DataReference("C:\top").DataValue("0"))
    End Sub

    <Fact>
    Sub SaveLoad_TwoSectionsInOneFile_ComeBackUnchanged()
        Dim aFile As String = Path.Combine(NewTempFolder(), "a.ini")
        Dim aFirst As New DataClass
        ' The text holds CRLF, a bare LF, "=" and backslashes, and the thread key is not ASCII.
        ' All of it must come back unchanged from the .ini file.
        aFirst.CreateThread("設定").AddData("line1" & vbCrLf & "a=b\c\n" & vbLf, "Text")
        aFirst.CreateThread("empty")
        Dim aSecond As New DataClass
        aSecond.CreateThread("k\ey").AddData("2", "Value")
        Dim aSaveLoad As New DataSaveLoadClass
        ' Two sections go into the same file. Saving "First" again after a change must replace
        ' that section and leave "Second" as it was.
        aSaveLoad.Save(aFirst, aFile, "First")
        aSaveLoad.Save(aSecond, aFile, "Second")
        aFirst.Thread("設定").AddData("new", "More")
        aSaveLoad.Save(aFirst, aFile, "First")

        Dim aLoaded As New DataClass
        aSaveLoad.Load(aLoaded, aFile, "First")
        ' Key order and the empty thread both come back. The thread is found by its key with or
        ' without the surrounding backslashes.
        Assert.Equal({"設定", "empty"}, aLoaded.Key.ToArray())
        Assert.Equal("line1" & vbCrLf & "a=b\c\n" & vbLf, aLoaded("\設定\").DataValue("Text"))
        Assert.Equal("new", aLoaded("設定").DataValue("More"))
        Assert.Equal(0, aLoaded.Thread("empty").Count)
        Dim aLoadedSecond As New DataClass
        aSaveLoad.Load(aLoadedSecond, aFile, "Second")
        ' The key that contains a backslash survives in its own section, and loading "Second"
        ' brings back only that section's thread.
        Assert.Equal("2", aLoadedSecond.Thread("k\ey").DataValue("Value"))
        Assert.Equal(1, aLoadedSecond.Count)
    End Sub
End Class
