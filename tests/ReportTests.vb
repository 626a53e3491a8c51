''' <summary>
''' Checks the HTML report end to end. The inputs are a ver.1 .ini built section by section with
''' DataSaveLoadClass, a ver.2 database built with TreeDBClass with and without its schedule
''' database, and a folder tree under a top folder. The tests also cover the error cases, both
''' through the command line and through the form's button. Command-line cases read the exit code
''' and standard error. Form cases pump the window's messages until lblStatus or
''' MessageBoxEx.LastMessage shows the expected text. The last test drives the template parser
''' directly to check the path that nested loops keep.
''' </summary>
Public Class ReportTests
    Public Sub New()
        MessageBoxEx.Suppress = True
    End Sub

    ''' <summary>
    ''' A ver.1 .ini of two settings, made with DataSaveLoadClass: S1 watched at set times with a
    ''' Macro and a COMMAND step, S2 not watched with a Macro step.
    ''' </summary>
    Private Function NewIni(aFolder As String) As String
        ' The file is always named setting.ini in the given folder, and each section below is
        ' saved into it in turn.
        Dim aFile As String = Path.Combine(aFolder, "setting.ini")
        ' Each entry is one section: its key names the section, and its lines use the
        ' "\a\b\key=value" form that Fill reads.
        Dim aSections As New Dictionary(Of String, String()) From {
            {"BasicSet", {"\グローバルデータ\Company=ACME"}},
            {"ProcSet", {"\S1\M1\", "\S1\C1\", "\S2\M2\"}},
            {"ProcPropertySet", {"\S1\Text=SettingOne", "\S2\Text=SettingTwo"}},
            {"DetailSet", {"\S1\chkProcScheduleSw\Value=1", "\S1\optScheduleSetting\0\Value=False", "\S1\lstScheduleTime\List\1=09:15",
                           "\S1\lstScheduleFolder\List\1=/in/box", "\S1\chkScheduleSubFolder\Value=0",
                           "\S1\M1\ProcType=Macro", "\S1\M1\txtMacroSource\Text=SetName()", "\S1\M1\chkMacroCondition\Value=0", "\S1\M1\txtMacroCondition\Text=",
                           "\S1\C1\ProcType=COMMAND", "\S1\C1\txtCommandName\Text=run.sh", "\S1\C1\chkCommandCondition\Value=1", "\S1\C1\txtCommandCondition\Text=a=1",
                           "\S2\chkProcScheduleSw\Value=0",
                           "\S2\M2\ProcType=Macro", "\S2\M2\txtMacroSource\Text=Other()", "\S2\M2\chkMacroCondition\Value=0", "\S2\M2\txtMacroCondition\Text="}}}
        ' Both settings also need the same eight sort, check, mail and log controls. They are
        ' added to DetailSet with the setting's name in front of each line.
        For Each aSetting As String In {"S1", "S2"}
            aSections("DetailSet") = aSections("DetailSet").Concat(
                {"chkProcBeforeSort\Value=0", "optProcBeforeSortTarget\0\Value=True", "optProcBeforeSortOrder\0\Value=True", "chkScheduleOpenCheck\Value=0",
                 "chkScheduleSizeCheck\Value=0", "chkProcMailSw\Value=0", "chkScheduleCondition\Value=0", "chkProcLogSw\Value=0"}.Select(Function(aLine) "\" & aSetting & "\" & aLine)).ToArray()
        Next
        ' Each section is saved from its own DataClass into the one file, so the sections written
        ' earlier must stay in place.
        For Each aSection In aSections
            Dim aData As New DataClass
            Fill(aData, aSection.Value)
            Call New DataSaveLoadClass().Save(aData, aFile, aSection.Key)
        Next
        Return aFile
    End Function

    <Fact>
    Sub Ver1Ini_OnTheCommandLine_WritesEverySettingAndStep()
        Dim aFolder As String = NewTempFolder()
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Dim aIni As String = NewIni(aFolder)
        ' With /nofolder no top folder is needed. Exit code 0 is asserted with standard error as
        ' the failure message.
        Dim aResult = RunCli(aIni, aOutput, "/nofolder")
        Assert.True(aResult.Item1 = 0, aResult.Item2)
        Dim aHtml As String = File.ReadAllText(aOutput)
        ' Without /nofolder nothing is written, and the file of the run above is no success.
        Assert.Equal(1, RunCli(aIni, aOutput).Item1)
        ' A bare output file name is expected to be resolved against the current directory.
        Environment.CurrentDirectory = aFolder
        Assert.Equal(0, RunCli(aIni, "bare.html", "/nofolder").Item1)
        Assert.True(File.Exists(Path.Combine(aFolder, "bare.html")))
        ' The texts cover the company from BasicSet, both setting titles, S1's schedule time and
        ' folder, each step's source, command and condition, and S2's mark for not being watched.
        For Each aText As String In {"ACME", "SettingOne", "指定時刻", "09:15", "/in/box", "SetName()", "run.sh", "a=1", "SettingTwo", "監視しない", "Other()"}
            Assert.Contains(aText, aHtml)
        Next
        ' Steps appear in ProcSet order, and all of S1's steps come before the second setting.
        Assert.True(aHtml.IndexOf("SetName()") < aHtml.IndexOf("run.sh") AndAlso aHtml.IndexOf("run.sh") < aHtml.IndexOf("SettingTwo"))
    End Sub

    <Fact>
    Sub Window_WithTopFolder_WritesItsFoldersAndFilesNestedInNaturalOrder()
        Dim aFolder As String = NewTempFolder()
        Dim aTop As String = Path.Combine(aFolder, "top")
        ' The names make natural order differ from plain string order: Dir2 comes before Dir10,
        ' and file9 before file10. Because doc.txt is expected before SubDir, files and folders
        ' share one order that does not follow character codes, in which 'S' would come first.
        Directory.CreateDirectory(Path.Combine(aTop, "Dir10"))
        Directory.CreateDirectory(Path.Combine(aTop, "Dir2", "SubDir"))
        For Each aFile As String In {"Dir2/SubDir/deep.pdf", "Dir2/doc.txt", "file10.txt", "file9.txt"}
            File.WriteAllText(Path.Combine(aTop, aFile), "")
        Next
        Dim aInput As String = Path.Combine(aFolder, "empty.ini")
        ' An empty .ini is enough here, since only the folder part of the report is checked.
        File.WriteAllText(aInput, "")
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Using aForm As New FormMain
            aForm.Show()
            aForm.txtIniFilePath.Text = aInput
            aForm.txtOutputFilePath.Text = aOutput
            aForm.txtTopFolderPath.Text = aTop
            ' With chkFolder off, the folder tree is written.
            aForm.chkFolder.Checked = False
            ' The click returns before the report is done, so WaitFor pumps messages until the
            ' status shows the success text and the button is enabled again.
            aForm.btnWriteReport.PerformClick()
            Assert.True(WaitFor(Function() aForm.lblStatus.Text = aOutput & "に出力しました。" AndAlso aForm.btnWriteReport.Enabled))
        End Using
        Dim aHtml As String = File.ReadAllText(aOutput)
        ' Each name is looked up as "<b>name</b>". The positions must already be in ascending
        ' order, which checks both the walk order and the sort.
        Dim aPositions As Integer() = {aTop, "Dir2", "doc.txt", "SubDir", "deep.pdf", "Dir10", "file9.txt", "file10.txt"}.Select(Function(aName) aHtml.IndexOf("<b>" & aName & "</b>")).ToArray()
        Assert.True(aPositions(0) >= 0)
        Assert.Equal(aPositions.OrderBy(Function(aPosition) aPosition), aPositions)
        ' Dir2's list opens inside the top folder's, and SubDir's inside Dir2's.
        Assert.Contains("<ul>", aHtml.Substring(aPositions(1), aPositions(2) - aPositions(1)))
        Assert.Contains("<ul>", aHtml.Substring(aPositions(3), aPositions(4) - aPositions(3)))
        ' Between Dir10 and file10 no list opens: Dir10 is empty, and file9 and file10 are back in
        ' the top folder's list.
        Assert.DoesNotContain("<ul>", aHtml.Substring(aPositions(5), aPositions(7) - aPositions(5)))
    End Sub

    <Fact>
    Sub Window_MissingTopOrOutputFolderOrOtherInput_WritesNothing()
        Dim aFolder As String = NewTempFolder()
        Dim aInput As String = Path.Combine(aFolder, "empty.ini")
        File.WriteAllText(aInput, "")
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Using aForm As New FormMain
            aForm.Show()
            aForm.txtIniFilePath.Text = aInput
            ' Each case gives the top folder, the output path and the expected dialog text: a
            ' missing top folder, an empty one, and an output path whose folder does not exist.
            For Each aCase As String() In {({Path.Combine(aFolder, "none"), aOutput, "トップフォルダが見つかりません。"}),
                                           ({"", aOutput, "トップフォルダが指定されていません。"}),
                                           ({aFolder, Path.Combine(aFolder, "none", "out.html"), "出力ファイルのフォルダが存在しません。"})}
                aForm.txtTopFolderPath.Text = aCase(0)
                aForm.txtOutputFilePath.Text = aCase(1)
                ' LastMessage is cleared first so that a message left from the previous case
                ' cannot end the wait.
                MessageBoxEx.LastMessage = Nothing
                aForm.btnWriteReport.PerformClick()
                Assert.True(WaitFor(Function() MessageBoxEx.LastMessage = aCase(2) AndAlso aForm.btnWriteReport.Enabled))
            Next
        End Using
        ' None of the failing cases may leave an HTML file anywhere under the folder.
        Assert.Empty(Directory.GetFiles(aFolder, "*.html", SearchOption.AllDirectories))
        Dim aOther As String = Path.Combine(aFolder, "setting.txt")
        File.WriteAllText(aOther, "")
        ' An empty file with a .txt name gives exit code 1 on the command line and no output.
        Assert.Equal(1, RunCli(aOther, aOutput, "/nofolder").Item1)
        Assert.False(File.Exists(aOutput))
    End Sub
    <Fact>
    Sub Ver2Db_WithAndWithoutScheduleDb_WritesSettingsAndNestedProcedures()
        Dim aFolder As String = NewTempFolder()
        ' The schedule database is created beside this file as eDocArrangement2Schedule.db, and
        ' the second half deletes it to show that the report is still written without it.
        Dim aInput As String = Path.Combine(aFolder, "eDocArrangement2.db")
        Dim aDb As New TreeDBClass(aInput)
        ' The main tree holds the common options under HomeType, one mail server, empty
        ' sequential-number and database lists, and a batch tree: folder F1, setting S1, loop P1,
        ' and comment P2 nested in the loop. Each node has ThreadType, Text and a Tag that names
        ' the subthread holding its controls.
        Fill(aDb, "\Home\HomeType\chkCommonIconDisable\Checked=False", "\Home\HomeType\chkCommonNotListClearBeforeSearch\Checked=False",
             "\Home\HomeType\chkCommonWriteLog\Checked=True", "\Home\HomeType\cboCommonLogMaxLine\Text=1000",
             "\Home\HomeType\livGlobalDataList\ListViewItem\Shared1\SubItem\String=SharedValue",
             "\Home\MailServerList\M1\ThreadType=Node", "\Home\MailServerList\M1\Text=MailOne", "\Home\SequentialNumberList\", "\Home\DatabaseList\",
             "\Home\BatchList\F1\ThreadType=Node", "\Home\BatchList\F1\Text=FolderA", "\Home\BatchList\F1\Tag=FolderType",
             "\Home\BatchList\F1\S1\ThreadType=Node", "\Home\BatchList\F1\S1\Text=SettingA", "\Home\BatchList\F1\S1\Tag=BatchType",
             "\Home\BatchList\F1\S1\BatchType\txtBatchDescription\Text=Sorts", "\Home\BatchList\F1\S1\BatchType\txtBatchErrorProc\",
             "\Home\BatchList\F1\S1\BatchType\cboBatchLog\SelectedValue=NoLog",
             "\Home\BatchList\F1\S1\P1\ThreadType=Node", "\Home\BatchList\F1\S1\P1\Text=LoopOne", "\Home\BatchList\F1\S1\P1\Tag=LoopType",
             "\Home\BatchList\F1\S1\P1\LoopType\cboLoopMode\Text=Count", "\Home\BatchList\F1\S1\P1\LoopType\txtLoopCondition\Text=3",
             "\Home\BatchList\F1\S1\P1\LoopType\txtLoopErrorProc\", "\Home\BatchList\F1\S1\P1\LoopType\chkLoopErrCatch\Checked=False",
             "\Home\BatchList\F1\S1\P1\P2\ThreadType=Node", "\Home\BatchList\F1\S1\P1\P2\Text=CommentTwo", "\Home\BatchList\F1\S1\P1\P2\Tag=CommentType",
             "\Home\BatchList\F1\S1\P1\P2\CommentType\txtCommentText\Text=InnerNote")
        ' The mail server's controls go under M1\MailServerType, the same type-named subthread
        ' used for the nodes.
        For Each aControl As String In {"txtMailServerSmtpServer\Text=smtp.test", "txtMailServerSmtpPort\Text=587", "cboMailServerSecureType\Text=TLS",
                                        "chkMailServerSmtpAuth\Checked=True", "txtMailServerSmtpAuthUser\Text=mailer", "cboMailServerSmtpAuthMode\Text=LOGIN"}
            Fill(aDb, "\Home\MailServerList\M1\MailServerType\" & aControl)
        Next
        ' Each database is disconnected before RunCli opens it.
        aDb.Disconnect()
        Dim aSchedule As New TreeDBClass(Path.Combine(aFolder, "eDocArrangement2Schedule.db"))
        Fill(aSchedule, "\Home\C1\ThreadType=Node", "\Home\C1\Text=ScheduleOne")
        ' Schedule C1 targets SettingA at 07:45. The HomeType options added after it include
        ' chkCommonStopAfterProcessing, which is checked in the output.
        For Each aControl As String In {"cmbTargetProc\SelectedValue=SettingA", "txtExecCondition\Text=", "chkWriteLogNoFile\Checked=False", "livWatchFolder\ListViewItem\",
                                        "rdoScheduleInterval\Checked=False", "lstTime\List\1=07:45", "chkOpenCheck\Checked=False", "chkSizeCheck\Checked=False"}
            Fill(aSchedule, "\Home\C1\ScheduleType\" & aControl)
        Next
        Fill(aSchedule, "\Home\HomeType\chkCommonCopyAllUser\Checked=False", "\Home\HomeType\chkCommonStopAfterProcessing\Checked=True", "\Home\HomeType\chkCommonTimerStart\Checked=False", "\Home\HomeType\chkCommonMinimized\Checked=False")
        aSchedule.Disconnect()

        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        Dim aResult = RunCli(aInput, aOutput, "/nofolder")
        Assert.True(aResult.Item1 = 0, aResult.Item2)
        Dim aHtml As String = File.ReadAllText(aOutput)
        ' "chkCommonStopAfterProcessing<td>True" shows that an option's name and value are written
        ' as neighbouring cells with no closing tag between them.
        For Each aText As String In {"ScheduleOne", "07:45", "chkCommonStopAfterProcessing<td>True", "MailOne", "smtp.test", "SharedValue", "FolderA", "SettingA", "Sorts", "LoopOne", "Count", "CommentTwo", "InnerNote"}
            Assert.Contains(aText, aHtml)
        Next
        ' In the trees the setting stands inside its folder's table and the comment inside the loop's.
        Assert.Matches("FolderA<td>Folder<td><table>.*\n<tr><td>SettingA<", aHtml)
        ' After the nested table opens, each pattern allows anything up to the end of the line and
        ' then needs the child's row on the next line.
        Assert.Matches("LoopOne<td>[^<]*<td><table>.*\n<tr><td>CommentTwo<", aHtml)

        ' Without the schedule file the run still succeeds, and the report simply has no schedule
        ' entries.
        File.Delete(Path.Combine(aFolder, "eDocArrangement2Schedule.db"))
        aResult = RunCli(aInput, aOutput, "/nofolder")
        Assert.True(aResult.Item1 = 0, aResult.Item2)
        aHtml = File.ReadAllText(aOutput)
        Assert.Contains("SettingA", aHtml)
        Assert.DoesNotContain("ScheduleOne", aHtml)
    End Sub

    <Fact>
    Sub TemplateEngine_SkippedLoops_LeaveNoPathBehind()
        ' The outer loop walks the children of \A. Inside it, a loop whose condition fails and a
        ' loop over a missing path must both leave PATH_CURRENT unchanged, so the path prints the
        ' same before and after them.
        Dim aParse As New ParseOfHtmlTemplateClass(New StringTokenizerOfHtmlTemplateClass(
            "<ht@loop each=""\A"">[{-#PATH_CURRENT-}]" &
            "<ht@loop condition=""yes"">x</ht@loop><ht@loop each=""\none"">n</ht@loop>({-#PATH_CURRENT-})</ht@loop>"))
        ' Thread "A" gets one child with a generated key, so the outer loop runs once with the
        ' current path \A\1.
        aParse.Data.CreateThread("A").CreateThread("")
        Dim aHtml As String = aParse.Entry()
        Assert.Contains("[\A\1](\A\1)", aHtml)
        ' The body "x" of the loop whose condition fails must not be written.
        Assert.DoesNotContain("x", aHtml)
    End Sub
End Class
