''' <summary>
''' Checks TreeDBClass on database files. A tree written through one handle is read back through a
''' second, lookups answer the same after values are added at other depths or after a miss, and
''' entries are moved, sorted and copied, including into another file. It also checks that the
''' command line exits with 1 when a ver.2 file has no Home\HomeType, and that
''' SqlModuleSQLite.EscapeNumeric turns a hexadecimal literal into a decimal one.
''' </summary>
Public Class TreeDBClassTests
    <Fact>
    Sub Tree_WrittenThroughOneConnection_IsReadBackThroughASecond()
        Dim aFile As String = Path.Combine(NewTempFolder(), "eDocArrangement2.db")
        Dim aWriter As New TreeDBClass(aFile)
        With aWriter.CreateThread("Home")
            .AddData("2.0", "Version")
            .CreateThread("HomeType").CreateThread("chkCommonWriteLog").AddData("True", "Checked")
            .AddData("z", "Zeta")
            .AddData("a", "Alpha")
        End With
        aWriter.Disconnect()

        ' The second handle finds TreeData and must not create it again.
        Dim aReader As New TreeDBClass(aFile)
        Dim aHome As TreeDBClass = aReader.Thread("Home")
        ' Keys come back in the order they were added, not sorted, with the thread HomeType in its
        ' place among the values.
        Assert.Equal({"Version", "HomeType", "Zeta", "Alpha"}, aHome.Keys.ToArray())
        Assert.Equal(4, aHome.Count)
        Assert.Equal("2.0", aHome.DataValue("Version"))
        Assert.Equal(TreeDBClass.eDataType.Thread, aHome.DataType("HomeType"))
        Assert.Equal(TreeDBClass.eDataType.StringData, aHome.DataType("Alpha"))
        ' ThreadOfPath walks three levels down from the root handle.
        Assert.Equal("True", aReader.ThreadOfPath("\Home\HomeType\chkCommonWriteLog\").DataValue("Checked"))
        aReader.Disconnect()
    End Sub

    <Fact>
    Sub CommandLine_DbWithoutHomeType_Exits1WithItsError()
        Dim aFolder As String = NewTempFolder()
        Dim aDb As New TreeDBClass(Path.Combine(aFolder, "eDocArrangement2.db"))
        ' The database has Home but no HomeType under it, so reading it fails in ThreadOfPath.
        aDb.CreateThread("Home").CreateThread("BatchList")
        aDb.Disconnect()
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Dim aResult = RunCli(Path.Combine(aFolder, "eDocArrangement2.db"), aOutput, "/nofolder")
        Assert.Equal(1, aResult.Item1)
        ' The command line writes the caught exception after an "エラー: " prefix, then the failure
        ' message, and leaves no output file.
        Assert.Contains("エラー: ThreadOfPath:", aResult.Item2)
        Assert.Contains("出力に失敗しました。", aResult.Item2)
        Assert.False(File.Exists(aOutput))
    End Sub

    <Fact>
    Sub Cache_KeepsNoMissOrDeeperValueForAKey_AndClearsWithNoDataLimit()
        Dim aFile As String = Path.Combine(NewTempFolder(), "eDocArrangement2.db")
        Dim aA As TreeDBClass = New TreeDBClass(aFile).CreateThread("A")
        ' The same key K is used at two depths, so a lookup kept only by name would give the
        ' deeper value at the shallower level.
        aA.CreateThread("B").AddData("deep", "K")
        aA.AddData("top", "K")
        Assert.Equal("deep", aA.DataValueOfPath("\B\K\"))
        Assert.Equal("top", aA.DataValue("K"))
        ' A miss must not be remembered: once C is created, Exists has to see it.
        Assert.False(aA.Exists("C"))
        Assert.Throws(Of ArgumentException)(Function() aA.Thread("C"))
        aA.CreateThread("C")
        Assert.True(aA.Exists("C"))
        ' The key x\y is written as x\\y in a path, and RemoveDataOfPath must match it in that
        ' form.
        aA.AddData("v", "x\y")
        Assert.True(aA.Exists("x\y"))
        aA.RemoveDataOfPath("\x\\y\")
        Assert.False(aA.Exists("x\y"))

        ' A second handle, opened on the same file with 0 as its second argument, must still see
        ' the three entries B, K and C. Clear must then empty them.
        Dim aNoData As TreeDBClass = New TreeDBClass(aFile, 0).Thread("A")
        Assert.Equal(3, aNoData.Count)
        aNoData.Clear()
        Assert.Equal(0, aNoData.Count)
    End Sub

    <Fact>
    Sub MovesSortsAndCopies_PutEachEntryWhereAsked()
        Dim aFolder As String = NewTempFolder()
        Dim aDb As New TreeDBClass(Path.Combine(aFolder, "a.db"))
        Dim aList As TreeDBClass = aDb.CreateThread("List")
        For Each aKey As String In {"x", "y", "a\b", "c"}
            aList.AddData("v", aKey)
        Next
        ' MoveData("c", 3) puts c third. InsertData(1, "first") then puts a new value at the front
        ' under the generated key "4".
        aList.MoveData("c", 3)
        aList.InsertData(1, "first")
        Assert.Equal({"4", "x", "y", "c", "a\b"}, aList.Keys.ToArray())

        Dim aSorted As TreeDBClass = aDb.CreateThread("Sorted")
        aSorted.CreateThread("p").AddData("2", "n")
        aSorted.CreateThread("q").AddData("1", "n")
        ' The expected order, p then q, is the order of creation and puts the higher value of n
        ' first.
        aSorted.SortEx(New List(Of TreeDBClass.SortExArgument) From {New TreeDBClass.SortExArgument("n")}, False)
        Assert.Equal({"p", "q"}, aSorted.Keys.ToArray())
        ' GetLineNumber gives 2 for q, the second key.
        Assert.Equal(2, aSorted.GetLineNumber("q", New List(Of String), "", Nothing))

        aDb.CreateThread("A").CreateThread("x").CreateThread("A").AddData("v", "k")
        ' MoveThread renames \A\ to \B\ together with everything below it. The inner thread also
        ' named A keeps its name, and GetPathOfKey shows the new parent.
        aDb.MoveThread("\A\", "\B\")
        Assert.Equal("v", aDb.ThreadOfPath("\B\x\A\").DataValue("k"))
        Assert.Equal("\B\x\", aDb.ThreadOfPath("\B\x\").GetPathOfKey())
        Dim aOther As New TreeDBClass(Path.Combine(aFolder, "b.db"))
        Assert.Equal(0, aOther.Count)
        ' CopyThread copies \B\ with its whole subtree into another database file under \C\.
        aDb.CopyThread("\B\", "\C\", aOther)
        Assert.Equal(1, aOther.Count)
        Assert.Equal("v", aOther.ThreadOfPath("\C\x\A\").DataValue("k"))
    End Sub

    <Fact>
    Sub SqlModule_NumberInAnotherAcceptedForm_BecomesAPlainLiteral()
        ' &H1F, a hexadecimal literal worth 31, comes out as plain decimal text.
        Assert.Equal("31", New SqlModuleSQLite().EscapeNumeric("&H1F"))
    End Sub
End Class
