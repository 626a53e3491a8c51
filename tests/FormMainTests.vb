<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly turns off parallel tests because these tests change state shared by the whole
''' process: the MessageBoxEx fields, Console.Error, environment variables and
''' Environment.CurrentDirectory.
''' </summary>
Public Class FormMainTests
    Public Sub New()
        MessageBoxEx.Suppress = True
    End Sub

    <Fact>
    Sub CommandLine_MissingInputOrOnlyTheFlag_Exits2AndWritesNothing()
        Dim aFolder As String = NewTempFolder()
        Dim aOutput As String = Path.Combine(aFolder, "out.html")
        ' RunCli with a missing input file is expected to return exit code 2, print the not-found
        ' message to standard error and create no output. A lone flag with no file paths also
        ' gives 2.
        Dim aResult = RunCli(Path.Combine(aFolder, "none.ini"), aOutput)
        Assert.Equal(2, aResult.Item1)
        Assert.Contains("が見つかりません", aResult.Item2)
        Assert.False(File.Exists(aOutput))
        Assert.Equal(2, RunCli("/NOFOLDER").Item1)
    End Sub

    <Fact>
    Sub Window_OpensWithItsControls()
        Using aForm As New FormMain
            aForm.Show()
            Assert.True(aForm.Visible)
            Assert.Equal("設定ファイル", aForm.Label1.Text)
            Assert.Equal("出力ファイル", aForm.Label2.Text)
            Assert.Equal("トップフォルダ", aForm.Label3.Text)
            Assert.Equal("フォルダ構成を出力しない", aForm.chkFolder.Text)
            Assert.Equal("レポート出力", aForm.btnWriteReport.Text)
            Assert.True(aForm.StatusStrip1.Items.Contains(aForm.lblStatus))
        End Using
    End Sub

    <Fact>
    Sub DragDrop_FileFillsInputAndOutput_FolderFillsTopFolder()
        Dim aFolder As String = NewTempFolder()
        Dim aFile As String = Path.Combine(aFolder, "setting.ini")
        File.WriteAllText(aFile, "")
        Using aForm As New FormMain
            ' Raise calls the protected OnDragDrop directly, so no real drag is needed. Dropping a
            ' file on the input box also fills the output box with a fixed file name in the same
            ' folder.
            Raise(aForm.txtIniFilePath, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {aFile}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.Equal(aFile, aForm.txtIniFilePath.Text)
            Assert.Equal(Path.Combine(aFolder, "eDocArrangement仕様書.html"), aForm.txtOutputFilePath.Text)
            ' Dropping a folder on the top-folder box puts the folder path itself into it.
            Raise(aForm.txtTopFolderPath, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {aFolder}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.Equal(aFolder, aForm.txtTopFolderPath.Text)
        End Using
    End Sub

    <Fact>
    Sub Window_ClosedAndOpenedAgain_PutsBackItsValues()
        ' On Unix, .NET takes SpecialFolder.ApplicationData from XDG_CONFIG_HOME, so the saved
        ' window state goes to a fresh temporary folder. The old value is put back in Finally.
        Dim aOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", NewTempFolder())
        Try
            Dim aForm As New FormMain
            aForm.Show()
            aForm.txtIniFilePath.Text = "/data/a.ini"
            aForm.txtOutputFilePath.Text = "/data/a.html"
            aForm.txtTopFolderPath.Text = "/data/top"
            aForm.chkFolder.Checked = True
            aForm.Width = 640
            ' Closing the form is expected to write the settings file under ApplicationData. A new
            ' form must then read back the three paths, the checkbox and the width.
            aForm.Close()
            Assert.True(File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/BelvoRo/eDocArrangementTool/DocumentToolOfeDocArrangement.txt"))
            Using aAgain As New FormMain
                aAgain.Show()
                Assert.Equal("/data/a.ini", aAgain.txtIniFilePath.Text)
                Assert.Equal("/data/a.html", aAgain.txtOutputFilePath.Text)
                Assert.Equal("/data/top", aAgain.txtTopFolderPath.Text)
                Assert.True(aAgain.chkFolder.Checked)
                Assert.Equal(640, aAgain.Width)
            End Using
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", aOldConfig)
        End Try
    End Sub

    <Fact>
    Sub Controls_SavedAndLoadedAgain_KeepTheirItemsChecksAndRows()
        ' CtrlSaveLoadClass is given a plain Form that holds one control of each list kind. Save
        ' writes their contents under the name "g" in aData, and Load puts them back into the same
        ' controls.
        Using aForm As New Form
            Dim aChecked As New CheckedListBox With {.Name = "chkList"}
            ' AllowUserToAddRows is off so the grid has no empty new-row to save or compare. The
            ' ListBox stays empty and matters only for the generated source.
            Dim aGrid As New DataGridView With {.Name = "grid", .AllowUserToAddRows = False}
            Dim aList As New ListView With {.Name = "livList"}
            aForm.Controls.AddRange({aChecked, aGrid, aList, New ListBox With {.Name = "lstList"}})
            aForm.Show()
            aChecked.Items.AddRange({"a", "b"})
            aChecked.SetItemChecked(1, True)
            aGrid.Columns.Add("c", "c")
            aGrid.Rows.Add("r1")
            aGrid.Rows.Add("r2")
            aList.Items.Add("i1").SubItems.Add("s1")
            aList.Items.Add("i2").SubItems.Add("s2")
            Dim aData As New DataClass
            Dim aCtrlSaveLoad As New CtrlSaveLoadClass(aForm)
            ' A Save followed by a Load on the same data must leave the items, the check on the
            ' second item, the grid rows and the list view's subitems as they were.
            aCtrlSaveLoad.Save(aData, "g")
            aCtrlSaveLoad.Load(aData, "g")
            Assert.Equal({"a", "b"}, aChecked.Items.Cast(Of String).ToArray())
            Assert.True(aChecked.GetItemChecked(1))
            Assert.Equal({"r1", "r2"}, aGrid.Rows.Cast(Of DataGridViewRow).Select(Function(aRow) CStr(aRow.Cells(0).Value)).ToArray())
            Assert.Equal({"i1 s1", "i2 s2"}, aList.Items.Cast(Of ListViewItem).Select(Function(aItem) String.Join(" ", aItem.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(aSub) aSub.Text))).ToArray())
            Dim aSource As String = Path.Combine(NewTempFolder(), "init.vb")
            ' CreateInitializeSource writes VB source for the controls. Even the empty ListBox is
            ' expected to get a tab-indented Items.Clear line.
            aCtrlSaveLoad.CreateInitializeSource(aForm.Controls, aSource, "g")
            Assert.Contains(vbTab & "lstList.Items.Clear", File.ReadAllText(aSource))
        End Using
    End Sub
End Class
