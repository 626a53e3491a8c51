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
        Assert.Equal({"Version", "HomeType", "Zeta", "Alpha"}, aHome.Keys.ToArray())
        Assert.Equal(4, aHome.Count)
        Assert.Equal("2.0", aHome.DataValue("Version"))
        Assert.Equal(TreeDBClass.eDataType.Thread, aHome.DataType("HomeType"))
        Assert.Equal(TreeDBClass.eDataType.StringData, aHome.DataType("Alpha"))
        Assert.Equal("True", aReader.ThreadOfPath("\Home\HomeType\chkCommonWriteLog\").DataValue("Checked"))
        aReader.Disconnect()
    End Sub

    <Fact>
    Sub CommandLine_DbWithoutHomeType_Exits1WithItsError()
        Dim aFolder As String = NewTempFolder()
        Dim aDb As New TreeDBClass(Path.Combine(aFolder, "eDocArrangement2.db"))
        aDb.CreateThread("Home").CreateThread("BatchList")
        aDb.Disconnect()
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Dim aResult = RunCli(Path.Combine(aFolder, "eDocArrangement2.db"), aOutput, "/nofolder")
        Assert.Equal(1, aResult.Item1)
        Assert.Contains("エラー: ThreadOfPath:", aResult.Item2)
        Assert.Contains("出力に失敗しました。", aResult.Item2)
        Assert.False(File.Exists(aOutput))
    End Sub
End Class
