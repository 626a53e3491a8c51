' Builds an HTML report of the A2 settings. It parses a template file into a data tree, copies
' values from the settings trees into named values and numbered child threads of that tree, and
' renders the filled tree to the output file. writeHtmlA2 drives the run: it reads schedule data
' from mA2ScheduleSetting and everything else from mA2Setting, and calls the Read… helpers for
' mail servers, sequential numbers, databases and batch settings. Each helper walks the child keys
' of one settings node, keeps only thread entries whose ThreadType is "Node", and writes them as
' threads numbered from 1. ReadSetting recurses through folders and fills a flat numbered list and
' a nested tree together, sharing one counter by reference.
Imports System.Text
Imports System.IO
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

#Region "A2用Html作成"
    ''' <summary>
    ''' Fills the template and writes it to the path in txtOutputFilePath.Text. Any exception is
    ''' caught and shown in a message box rather than passed on. Status and message updates are sent
    ''' to the UI thread through Me.Invoke.
    ''' </summary>
    Private Sub writeHtmlA2()
        Try
            'A2パラメーターHtml作成

            'Templateファイル取り込み
            Dim wkFile As FileStreamClass = New FileStreamClass With {.Encoding = Encoding.GetEncoding("utf-8")}
            ' Template2.html is read as UTF-8 from the application folder. Only the first item of
            ' Data is used below, so the whole template is taken as one string.
            wkFile.ReadToEnd(CommonLibClass.GetAppPath & "\Template2.html")
            ' The marker comment is removed before tokenizing so that it does not reach the
            ' rendered output.
            Dim wkHtml As String = wkFile.Data.Item(0).ToString.Replace("<!--HTML Template-->", "")

            Dim wkDoc As StringTokenizerOfHtmlTemplateClass = New StringTokenizerOfHtmlTemplateClass(wkHtml)
            ' The parser builds its data tree from the tokens. Rendering at the end reads that
            ' same tree through wkParse.
            Dim wkParse As ParseOfHtmlTemplateClass = New ParseOfHtmlTemplateClass(wkDoc)

            ' wkTemplate is the same object as wkParse.Data, so values added through either name
            ' end up in one tree. AddData takes the value first and the name second.
            Dim wkTemplate As DataClass = wkParse.Data
            wkTemplate.AddData(Format(Date.Today, "yyyy/MM/dd"), "WriteDate")

            ' Version is added in both branches, so the name is always present. When BasicState or
            ' its Version entry is missing, the value is an empty string.
            If mA2Setting.Exists("BasicState") AndAlso mA2Setting.Thread("BasicState").Exists("Version") Then
                wkTemplate.AddData(mA2Setting.Thread("BasicState").DataValue("Version"), "Version")
            Else
                wkTemplate.AddData("", "Version")
            End If

            ' i numbers the schedule entries from 1. It only advances for Node threads, so skipped
            ' keys leave no gaps in the numbering.
            Dim i As Integer = 1

            '旧様式からのスケジュール情報の取得
            Dim wkTree As TreeDBClass
            ' This block runs only when old-format schedule settings are loaded and contain Home.
            ' Otherwise neither ScheduleSettingList nor the common flags added further down in
            ' this block are written.
            If mA2ScheduleSetting IsNot Nothing Then
                If mA2ScheduleSetting.Exists("Home") Then
                    With mA2ScheduleSetting.Thread("Home")
                        For Each wkKey As String In .Keys
                            ' Plain values under Home are skipped, and among threads only those
                            ' whose ThreadType is "Node" count as a schedule.
                            If .DataType(wkKey) = TreeDBClass.eDataType.Thread Then
                                With .Thread(wkKey)
                                    If .DataValue("ThreadType") = "Node" Then
                                        Dim wkName As String = .DataValue("Text")
                                        ' wkTree is reused throughout the method. Here it points
                                        ' at this schedule's ScheduleType thread, and later at
                                        ' HomeType and at the mA2Setting paths.
                                        wkTree = .Thread("ScheduleType")
                                        ' Each schedule becomes a child thread numbered i under
                                        ' ScheduleSettingList on the root.
                                        Dim wkSchedule As DataClass = wkParse.Data.CreateThread("ScheduleSettingList").CreateThread(i)
                                        wkSchedule.AddData(wkName, "Name")
                                        ' These three controls are read without an Exists check,
                                        ' so every saved schedule must contain them.
                                        wkSchedule.AddData(wkTree.Thread("cmbTargetProc").DataValue("SelectedValue"), "TargetProc")
                                        wkSchedule.AddData(wkTree.Thread("txtExecCondition").DataValue("Text"), "ExecCondition")
                                        wkSchedule.AddData(wkTree.Thread("chkWriteLogNoFile").DataValue("Checked"), "WriteLogNoFile")
                                        ' Older saves lack chkRunIfFileExists, so "False" is
                                        ' written in its place to keep the name present.
                                        If wkTree.Exists("chkRunIfFileExists") Then
                                            wkSchedule.AddData(wkTree.Thread("chkRunIfFileExists").DataValue("Checked"), "RunIfFileExists")
                                        Else
                                            'バージョンアップ前の初期値と指定
                                            wkSchedule.AddData("False", "RunIfFileExists")
                                        End If

                                        ' Search folder entries are numbered by j from 1, one for
                                        ' each ListViewItem of livWatchFolder.
                                        Dim wkSearchFolderList As DataClass = wkSchedule.CreateThread("SearchFolderList")
                                        Dim j As Integer = 1
                                        With wkTree.Thread("livWatchFolder").Thread("ListViewItem")
                                            For Each wkKey2 As String In .Keys
                                                Dim wkSearchFolder As DataClass = wkSearchFolderList.CreateThread(j)
                                                wkSearchFolder.AddData(.Thread(wkKey2).DataValue("Text"), "SearchFolder")
                                                ' SearchSubFolder is added only when the UnderFolder
                                                ' column holds "する". Otherwise the name is left out
                                                ' entirely rather than set to "False".
                                                If .Thread(wkKey2).Thread("SubItem").DataValue("UnderFolder") = "する" Then
                                                    wkSearchFolder.AddData("True", "SearchSubFolder")
                                                End If
                                                wkSearchFolder.AddData(.Thread(wkKey2).Thread("SubItem").DataValue("File"), "SearchFileExt")
                                                ' FolderRegexp can be missing in older saves. An
                                                ' empty string keeps SearchFileFolderRegexp present
                                                ' for every folder.
                                                If .Thread(wkKey2).Thread("SubItem").Exists("FolderRegexp") Then
                                                    wkSearchFolder.AddData(.Thread(wkKey2).Thread("SubItem").DataValue("FolderRegexp"), "SearchFileFolderRegexp")
                                                Else
                                                    wkSearchFolder.AddData("", "SearchFileFolderRegexp")
                                                End If
                                                j = j + 1
                                            Next
                                        End With
                                        ' The radio value is compared with the string "True". Any
                                        ' other value, including an empty one, selects the
                                        ' fixed-time branch.
                                        If wkTree.Thread("rdoScheduleInterval").DataValue("Checked") = "True" Then
                                            '一定間隔
                                            wkSchedule.AddData("一定間隔", "ScheduleType")
                                            ' The three text boxes are joined as typed, with
                                            ' colons and no padding. For example, hour "1", minute
                                            ' "30" and second "0" give "1:30:0".
                                            wkSchedule.AddData(wkTree.Thread("txtIntervalHour").DataValue("Text") & ":" & wkTree.Thread("txtIntervalMinute").DataValue("Text") & ":" & wkTree.Thread("txtIntervalSecond").DataValue("Text"), "ScheduleTime")
                                            ' Each entry in lstOutInterval's List becomes an
                                            ' IntervalNoExec value, numbered from 1 by resetting
                                            ' j.
                                            Dim wkNoExec As DataClass = wkSchedule.CreateThread("ScheduleIntervalNoExecList")
                                            j = 1
                                            With wkTree.Thread("lstOutInterval").Thread("List")
                                                For Each wkKey2 As String In .Keys
                                                    Dim wkSchedulesList As DataClass = wkNoExec.CreateThread(j)
                                                    wkSchedulesList.AddData(.DataValue(wkKey2), "IntervalNoExec")
                                                    j = j + 1
                                                Next
                                            End With

                                        Else
                                            '指定時刻
                                            wkSchedule.AddData("指定時刻", "ScheduleType")
                                            ' In fixed-time mode, each lstTime entry becomes a
                                            ' numbered thread under ScheduleTimeList with its own
                                            ' ScheduleTime value. Interval mode instead puts a
                                            ' single ScheduleTime directly on the schedule.
                                            Dim wkSchedulesList As DataClass = wkSchedule.CreateThread("ScheduleTimeList")
                                            j = 1
                                            With wkTree.Thread("lstTime").Thread("List")
                                                For Each wkKey2 As String In .Keys
                                                    Dim wkScheduleList As DataClass = wkSchedulesList.CreateThread(j)
                                                    wkScheduleList.AddData(.DataValue(wkKey2), "ScheduleTime")
                                                    j = j + 1
                                                Next
                                            End With
                                        End If
                                        ' The open check and size check each add their names only
                                        ' when checked. Both take their time value from
                                        ' txtOpenCheckTime.
                                        If wkTree.Thread("chkOpenCheck").DataValue("Checked") = "True" Then
                                            wkSchedule.AddData("True", "ScheduleOpenCheck")
                                            wkSchedule.AddData(wkTree.Thread("txtOpenCheckTime").DataValue("Text"), "ScheduleRetryMinute")
                                        End If
                                        If wkTree.Thread("chkSizeCheck").DataValue("Checked") = "True" Then
                                            wkSchedule.AddData("True", "ScheduleSizeCheck")
                                            wkSchedule.AddData(wkTree.Thread("txtOpenCheckTime").DataValue("Text"), "OpenCheckTime")
                                        End If
                                        ' The file-count limit is written only when the control
                                        ' exists and is checked. Unchecked settings and older
                                        ' saves leave both names out.
                                        If wkTree.Exists("chkMaximumNumberOfFile") Then
                                            If wkTree.Thread("chkMaximumNumberOfFile").DataValue("Checked") = "True" Then
                                                wkSchedule.AddData("True", "MaximumNumberOfFileCheck")
                                                wkSchedule.AddData(wkTree.Thread("txtMaximumNumberOfFile").DataValue("Text"), "MaximumNumberOfFile")
                                            End If
                                        End If
                                        ' i advances only after the schedule has been fully
                                        ' written.
                                        i = i + 1
                                    End If
                                End With
                            End If
                        Next

                        ' After the loop, the Home node's HomeType thread supplies common flags,
                        ' which are written on the root.
                        wkTree = .Thread("HomeType")
                        With wkParse.Data
                            .AddData(wkTree.Thread("chkCommonCopyAllUser").DataValue("Checked"), "chkCommonCopyAllUser")
                            .AddData(wkTree.Thread("chkCommonStopAfterProcessing").DataValue("Checked"), "chkCommonStopAfterProcessing")
                            .AddData(wkTree.Thread("chkCommonTimerStart").DataValue("Checked"), "chkCommonTimerStart")
                            .AddData(wkTree.Thread("chkCommonMinimized").DataValue("Checked"), "chkCommonMinimized")
                            ' Three of these controls may be absent in older saves, and each falls
                            ' back to a fixed default.
                            If wkTree.Exists("chkDoNotOutputEventLog") Then
                                .AddData(wkTree.Thread("chkDoNotOutputEventLog").DataValue("Checked"), "chkDoNotOutputEventLog")
                            Else
                                'バージョンアップ前の初期値と指定
                                .AddData("False", "chkDoNotOutputEventLog")
                            End If
                            If wkTree.Exists("txtStartMacro") Then
                                .AddData(wkTree.Thread("txtStartMacro").DataValue("Text"), "txtStartMacro")
                            Else
                                'バージョンアップ前の初期値と指定
                                .AddData("", "txtStartMacro")
                            End If
                            If wkTree.Exists("txtEndMacro") Then
                                .AddData(wkTree.Thread("txtEndMacro").DataValue("Text"), "txtEndMacro")
                            Else
                                'バージョンアップ前の初期値と指定
                                .AddData("", "txtEndMacro")
                            End If
                        End With
                    End With
                End If
            End If

            ' Unlike the schedule block, this part has no Exists guard. mA2Setting must contain
            ' \Home\HomeType\ with these first four controls.
            Dim wkPath As String = "\Home\HomeType\"
            wkTree = mA2Setting.ThreadOfPath(wkPath)
            wkTemplate.AddData(wkTree.Thread("chkCommonIconDisable").DataValue("Checked"), "chkCommonIconDisable")
            wkTemplate.AddData(wkTree.Thread("chkCommonNotListClearBeforeSearch").DataValue("Checked"), "chkCommonNotListClearBeforeSearch")
            wkTemplate.AddData(wkTree.Thread("chkCommonWriteLog").DataValue("Checked"), "chkCommonWriteLog")
            wkTemplate.AddData(wkTree.Thread("cboCommonLogMaxLine").DataValue("Text"), "cboCommonLogMaxLine")
            If wkTree.Exists("chkCommonReplaceYen") Then
                wkTemplate.AddData(wkTree.Thread("chkCommonReplaceYen").DataValue("Checked"), "chkCommonReplaceYen")
            Else
                'バージョンアップ前の初期値と指定
                wkTemplate.AddData("False", "chkCommonReplaceYen")
            End If
            ' The log block is all-or-nothing, keyed on txtCommonLogFile. When that control
            ' exists, the error log file, charset and append/cyclic controls are read as well.
            ' When it is missing, neither the log names nor LogType are added.
            If wkTree.Exists("txtCommonLogFile") Then
                wkTemplate.AddData(wkTree.Thread("txtCommonLogFile").DataValue("Text"), "txtCommonLogFile")
                wkTemplate.AddData(wkTree.Thread("txtCommonErrLogFile").DataValue("Text"), "txtCommonErrLogFile")
                wkTemplate.AddData(wkTree.Thread("cboCommonLogCharSet").DataValue("SelectedValue"), "cboCommonLogCharSet")
                If wkTree.Thread("rdoCommonLogAppend").DataValue("Checked") = "True" Then
                    ' Substring replacement turns the stored unit into a Japanese label. For
                    ' example, "Month" produces "追加書き込み (月単位)".
                    Dim wkDateMode As String = wkTree.Thread("cboCommonLogAppendType").DataValue("SelectedValue")
                    wkDateMode = wkDateMode.Replace("Day", "日単位")
                    wkDateMode = wkDateMode.Replace("Month", "月単位")
                    wkDateMode = wkDateMode.Replace("Year", "年単位")
                    wkTemplate.AddData(String.Format("追加書き込み ({0})", wkDateMode), "LogType")
                Else
                    ' Cyclic mode reports the maximum line count. For example, "1000" produces
                    ' "サイクリック書き込み (最大行数1000行)".
                    wkTemplate.AddData(String.Format("サイクリック書き込み (最大行数{0}行)", wkTree.Thread("txtCommonLogCyclicMax").DataValue("Text")), "LogType")
                End If
            End If


            ' Each list below is looked up by its path in mA2Setting and passed to its reader
            ' together with a newly created named thread on the root.
            wkPath = "\Home\MailServerList\"
            wkTree = mA2Setting.ThreadOfPath(wkPath)
            ReadMailServerSetting(wkTemplate.CreateThread("MailServerList"), wkTree)

            wkPath = "\Home\SequentialNumberList\"
            wkTree = mA2Setting.ThreadOfPath(wkPath)
            ReadSequentialNumberSetting(wkTemplate.CreateThread("SequentialNumberList"), wkTree)

            wkPath = "\Home\DatabaseList\"
            wkTree = mA2Setting.ThreadOfPath(wkPath)
            ReadDatabaseSetting(wkTemplate.CreateThread("DatabaseList"), wkTree)

            wkPath = "\Home\BatchList\"
            wkTree = mA2Setting.ThreadOfPath(wkPath)

            ' iThread is passed ByRef and advanced through all nested folders. After the call it
            ' holds one more than the number of settings written.
            Dim iThread As Integer = 1
            ' SettingList receives the settings as one flat numbered list. SettingListTree
            ' receives the same nodes arranged in their folder structure.
            ReadSetting(iThread, wkTemplate.CreateThread("SettingList"), wkTemplate.CreateThread("SettingListTree"), wkTree)

            '共通データのセット
            i = 1
            Dim wkCommon As DataClass
            ' Each global data row uses its list item key as Name and its SubItem "String" value
            ' as Value. The whole GlobalDataList is left out when the path does not exist.
            wkPath = "\Home\HomeType\livGlobalDataList\ListViewItem\"
            If mA2Setting.ExistsOfPath(wkPath) Then
                wkCommon = wkTemplate.CreateThread("GlobalDataList")
                For Each wkKey As String In mA2Setting.ThreadOfPath(wkPath).Keys
                    Dim wkGlobal As DataClass = wkCommon.CreateThread(i)
                    wkGlobal.AddData(wkKey, "Name")

                    Dim wkPathSub As String = wkPath & wkKey & "\SubItem\"
                    wkGlobal.AddData(mA2Setting.ThreadOfPath(wkPathSub).DataValue("String"), "Value")
                    i = i + 1
                Next
                wkCommon = Nothing
            End If
            '***********************************************
            '処理リストのセット
            If Not chkFolder.Checked Then
                ' When chkFolder is unchecked, SetFolderTreeData must return True. If it returns
                ' False, the method exits without writing the file or updating the status, and no
                ' message is shown here.
                If Not SetFolderTreeData(wkParse.Data) Then Exit Sub
            End If

            '************************************************

            wkTemplate = Nothing
            '出力ファイルにコピーする
            Using a2Writer As StreamWriter = New StreamWriter(txtOutputFilePath.Text, False, Encoding.GetEncoding("utf-8"))
                ' Entry renders the parsed template with the filled data into the writer. The file
                ' is created or overwritten as UTF-8, and Using closes it even if rendering
                ' throws.
                wkParse.Entry(a2Writer)
            End Using
            ' The status line is set only after the writer has been closed.
            Me.Invoke(Sub()
                          lblStatus.Text = txtOutputFilePath.Text & "に出力しました。"
                      End Sub)

        Catch exp As Exception
            ' The message is shown with the exception's detail. The output may already be partly
            ' written if the failure came during rendering.
            Me.Invoke(Sub()
                          MessageBoxEx.Show(Me, exp.Message, "DocumentToolOfeDocArrangement", exp)
                      End Sub)
        End Try
    End Sub


    ''' <summary>
    ''' Each Node child becomes a thread numbered from 1. It holds the node's display text as Name
    ''' and the MailServerType control values under their control names. Other keys are skipped and
    ''' use up no number.
    ''' </summary>
    Private Sub ReadMailServerSetting(template As DataClass, wkTreeDb As TreeDBClass)
        Dim iThread As Integer = 1
        With template
            For Each wkKey As String In wkTreeDb.Keys
                If wkTreeDb.DataType(wkKey) = TreeDBClass.eDataType.Thread Then
                    If wkTreeDb.Thread(wkKey).DataValue("ThreadType") = "Node" Then
                        Dim wkName As String = wkTreeDb.Thread(wkKey).DataValue("Text")
                        Dim wkMailServer As DataClass = .CreateThread(iThread)
                        wkMailServer.AddData(wkName, "Name")

                        ' All six controls are read without Exists checks, so each mail server
                        ' node must contain them.
                        Dim wkItem As TreeDBClass = wkTreeDb.Thread(wkKey).Thread("MailServerType")
                        wkMailServer.AddData(wkItem.Thread("txtMailServerSmtpServer").DataValue("Text"), "txtMailServerSmtpServer")
                        wkMailServer.AddData(wkItem.Thread("txtMailServerSmtpPort").DataValue("Text"), "txtMailServerSmtpPort")
                        wkMailServer.AddData(wkItem.Thread("cboMailServerSecureType").DataValue("Text"), "cboMailServerSecureType")
                        wkMailServer.AddData(wkItem.Thread("chkMailServerSmtpAuth").DataValue("Checked"), "chkMailServerSmtpAuth")
                        wkMailServer.AddData(wkItem.Thread("txtMailServerSmtpAuthUser").DataValue("Text"), "txtMailServerSmtpAuthUser")
                        wkMailServer.AddData(wkItem.Thread("cboMailServerSmtpAuthMode").DataValue("Text"), "cboMailServerSmtpAuthMode")

                        iThread = iThread + 1
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the mail server reader, using the SequentialNumberType thread,
    ''' and also copies the reset list of each entry.
    ''' </summary>
    Private Sub ReadSequentialNumberSetting(template As DataClass, wkTreeDb As TreeDBClass)
        Dim iThread As Integer = 1
        Dim wkData As DataClass = Nothing
        With template
            For Each wkKey As String In wkTreeDb.Keys
                If wkTreeDb.DataType(wkKey) = TreeDBClass.eDataType.Thread Then
                    If wkTreeDb.Thread(wkKey).DataValue("ThreadType") = "Node" Then
                        Dim wkName As String = wkTreeDb.Thread(wkKey).DataValue("Text")
                        wkData = .CreateThread(iThread)
                        wkData.AddData(wkName, "Name")

                        Dim wkItem As TreeDBClass = wkTreeDb.Thread(wkKey).Thread("SequentialNumberType")
                        wkData.AddData(wkItem.Thread("txtSeqNumber").DataValue("Text"), "txtSeqNumber")
                        wkData.AddData(wkItem.Thread("txtSeqNumberStep").DataValue("Text"), "txtSeqNumberStep")
                        wkData.AddData(wkItem.Thread("txtSeqNumberInit").DataValue("Text"), "txtSeqNumberInit")
                        wkData.AddData(wkItem.Thread("txtSeqNumberLimit").DataValue("Text"), "txtSeqNumberLimit")
                        wkData.AddData(wkItem.Thread("chkSeqNumberZeroPadding").DataValue("Checked"), "chkSeqNumberZeroPadding")
                        wkData.AddData(wkItem.Thread("txtSeqNumberLength").DataValue("Text"), "txtSeqNumberLength")
                        wkData.AddData(wkItem.Thread("chkSeqNumberShare").DataValue("Checked"), "chkSeqNumberShare")
                        wkData.AddData(wkItem.Thread("txtSeqNumberShareFilePath").DataValue("Text"), "txtSeqNumberShareFilePath")

                        ' The path is resolved relative to this entry's SequentialNumberType
                        ' thread.
                        With wkItem.ThreadOfPath("\livSeqNumberReset\ListViewItem\")
                            For Each wkKey2 As String In .Keys
                                ' Reset rows are added under List as children created with an
                                ' empty name rather than a number.
                                Dim wkReset As DataClass = wkData.CreateThread("List").CreateThread("")
                                ' The row text is read from SubItem under a value named after the
                                ' row's own key, whereas Timing uses a fixed name.
                                wkReset.AddData(.Thread(wkKey2).Thread("SubItem").DataValue(wkKey2), "Text")
                                wkReset.AddData(.Thread(wkKey2).Thread("SubItem").DataValue("Timing"), "Timing")
                            Next
                        End With
                        iThread = iThread + 1
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Follows the same pattern with the DatabaseType thread: the database path plus the table SQL
    ''' rows, each carrying Text, Type and Sql.
    ''' </summary>
    Private Sub ReadDatabaseSetting(template As DataClass, wkTreeDb As TreeDBClass)
        Dim iThread As Integer = 1
        Dim wkData As DataClass = Nothing
        With template
            For Each wkKey As String In wkTreeDb.Keys
                If wkTreeDb.DataType(wkKey) = TreeDBClass.eDataType.Thread Then
                    If wkTreeDb.Thread(wkKey).DataValue("ThreadType") = "Node" Then
                        Dim wkName As String = wkTreeDb.Thread(wkKey).DataValue("Text")
                        wkData = .CreateThread(iThread)
                        wkData.AddData(wkName, "Name")

                        Dim wkItem As TreeDBClass = wkTreeDb.Thread(wkKey).Thread("DatabaseType")
                        wkData.AddData(wkItem.Thread("txtDatabaseUserDbPath").DataValue("Text"), "txtDatabaseUserDbPath")

                        With wkItem.ThreadOfPath("\livDatabaseDbTableSql\ListViewItem\")
                            For Each wkKey2 As String In .Keys
                                Dim wkSql As DataClass = wkData.CreateThread("List").CreateThread("")
                                ' As in the sequential number reset list, the row text is looked
                                ' up under the row's own key.
                                wkSql.AddData(.Thread(wkKey2).Thread("SubItem").DataValue(wkKey2), "Text")
                                wkSql.AddData(.Thread(wkKey2).Thread("SubItem").DataValue("Type"), "Type")
                                wkSql.AddData(.Thread(wkKey2).Thread("SubItem").DataValue("Sql"), "Sql")
                            Next
                        End With
                        iThread = iThread + 1
                    End If
                End If
            Next
        End With
    End Sub


    ''' <summary>
    ''' Walks one level of the batch tree. template is the flat list shared by every level, while
    ''' templateTree is the tree thread for the current level. i is shared by reference, so settings
    ''' are numbered across folders in visiting order.
    ''' </summary>
    Private Sub ReadSetting(ByRef i As Integer, template As DataClass, templateTree As DataClass, wkTreeDb As TreeDBClass)
        Dim wkData As DataClass = Nothing
        Dim wkTreeData As DataClass
        With template
            For Each wkKey As String In wkTreeDb.Keys
                If wkTreeDb.DataType(wkKey) = TreeDBClass.eDataType.Thread Then
                    If wkTreeDb.Thread(wkKey).DataValue("ThreadType") = "Node" Then
                        Dim wkName As String = wkTreeDb.Thread(wkKey).DataValue("Text")
                        ' Folders get no SettingList entry and use up no number. Only settings are
                        ' numbered.
                        If wkTreeDb.Thread(wkKey).DataValue("Tag") <> "FolderType" Then
                            wkData = .CreateThread(i)
                            wkData.AddData(wkName, "Name")

                            Dim wkDesciption As String = wkTreeDb.Thread(wkKey).Thread("BatchType").Thread("txtBatchDescription").DataValue("Text")
                            ' Description and ErrorProc each add a "1" flag plus their text only
                            ' when the text is non-empty. When it is empty, neither name is added.
                            If wkDesciption <> "" Then
                                wkData.AddData("1", "Description")
                                wkData.AddData(wkDesciption, "txtBatchDescription")
                            End If
                            Dim wkErrorProc As String = wkTreeDb.Thread(wkKey).Thread("BatchType").Thread("txtBatchErrorProc").DataValue("Text")
                            If wkErrorProc <> "" Then
                                wkData.AddData("1", "ErrorProc")
                                wkData.AddData(wkErrorProc, "txtBatchErrorProc")
                            End If
                            ' BatchLog is always written. The file, charset and mode details are
                            ' added only when the mode is "OutLog".
                            Dim wkLogMode As String = wkTreeDb.Thread(wkKey).Thread("BatchType").Thread("cboBatchLog").DataValue("SelectedValue")
                            wkData.AddData(wkLogMode, "BatchLog")
                            If wkLogMode = "OutLog" Then
                                Dim wkBatch As TreeDBClass = wkTreeDb.Thread(wkKey).Thread("BatchType")
                                wkData.AddData(wkBatch.Thread("txtBatchLogFile").DataValue("Text"), "txtBatchLogFile")
                                wkData.AddData(wkBatch.Thread("txtBatchErrLogFile").DataValue("Text"), "txtBatchErrLogFile")
                                wkData.AddData(wkBatch.Thread("cboBatchLogCharSet").DataValue("SelectedValue"), "cboBatchLogCharSet")
                                If wkBatch.Thread("rdoBatchLogAppend").DataValue("Checked") = "True" Then
                                    ' Uses the same Day/Month/Year label substitution as the
                                    ' common log above.
                                    Dim wkDateMode As String = wkBatch.Thread("cboBatchLogAppendType").DataValue("SelectedValue")
                                    wkDateMode = wkDateMode.Replace("Day", "日単位")
                                    wkDateMode = wkDateMode.Replace("Month", "月単位")
                                    wkDateMode = wkDateMode.Replace("Year", "年単位")
                                    wkData.AddData(String.Format("追加書き込み ({0})", wkDateMode), "LogType")
                                Else
                                    wkData.AddData(String.Format("サイクリック書き込み (最大行数{0}行)", wkBatch.Thread("txtBatchLogCyclicMax").DataValue("Text")), "LogType")
                                End If
                            End If

                            Dim localcnt As Integer = 1
                            Dim localPath As String = "\livLocalDataList\ListViewItem\"
                            ' The local data list mirrors the global data list but is read
                            ' relative to this setting's BatchType thread. It is left out when the
                            ' path is missing.
                            If wkTreeDb.Thread(wkKey).Thread("BatchType").ExistsOfPath(localPath) Then
                                Dim wkLocal As DataClass = wkData.CreateThread("LocalDataList")
                                For Each wkKey2 As String In wkTreeDb.Thread(wkKey).Thread("BatchType").ThreadOfPath(localPath).Keys
                                    Dim wkLocalData As DataClass = wkLocal.CreateThread(localcnt)
                                    wkLocalData.AddData(wkKey2, "Name")
                                    Dim wkPathSub As String = localPath & wkKey2 & "\SubItem\"
                                    wkLocalData.AddData(wkTreeDb.Thread(wkKey).Thread("BatchType").ThreadOfPath(wkPathSub).DataValue("String"), "Value")

                                    localcnt = localcnt + 1
                                Next
                                wkLocal = Nothing
                            End If

                            ' i advances once the setting's own values are written. Its procedures
                            ' use a separate counter, iTree, which starts at 1 for each setting.
                            i = i + 1

                            Dim iTree As Integer = 1
                            ' ReadProcedure receives this setting's ProcList and ProcListTree
                            ' threads together with the whole setting node.
                            ReadProcedure(iTree, wkData.CreateThread("ProcList"), wkData.CreateThread("ProcListTree"), wkTreeDb.Thread(wkKey))

                        End If
                        ' Every Node, folder or setting, gets one unnamed tree entry at this level
                        ' with a Name and a Type. This keeps the original order and nesting in the
                        ' tree.
                        wkTreeData = templateTree.CreateThread("")
                        With wkTreeData
                            .AddData(wkName, "Name")
                            If wkTreeDb.Thread(wkKey).DataValue("Tag") = "FolderType" Then
                                .AddData("Folder", "Type")
                            Else
                                .AddData("Setting", "Type")
                            End If
                        End With
                        If wkTreeDb.Thread(wkKey).DataValue("Tag") = "FolderType" Then
                            ' Folders recurse with the same flat template and the shared i, but
                            ' into a new SettingListTree under the folder's tree entry. For
                            ' example, folder A holding S1 and S2, followed by setting S3, gives
                            ' SettingList 1=S1, 2=S2, 3=S3 and the tree A(Folder){S1,S2},
                            ' S3(Setting).
                            ReadSetting(i, template, wkTreeData.CreateThread("SettingListTree"), wkTreeDb.Thread(wkKey))
                        End If
                    End If
                End If
            Next
        End With
        wkData = Nothing
    End Sub
#End Region
End Class
