Imports DocumentToolOfeDocArrangement.BelvoRo.VB
Imports System.IO

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills Template.html from the application folder with the current settings and writes the
    ''' result to txtOutputFilePath. Keys passed to AddData and CreateThread are the names the
    ''' template refers to, so renaming one here breaks the matching template field. Any exception
    ''' is caught and reported through writeResultMessage, not rethrown.
    ''' </summary>
    Private Sub writeHtml()
        ' Everything from reading the template to writing the report sits inside this one Try. The
        ' success text at the end is reached only when reading, filling and rendering all finish
        ' without an exception. A failure at any step lands in the single Catch below.
        Try
            ' The encoding is set before ReadToEnd so that the template is read as UTF-8, the same
            ' encoding used to write the report.
            Dim vHtml As New FileStreamClass With {.Encoding = System.Text.Encoding.GetEncoding("utf-8")}
            ' The template path is the application folder joined to "\Template.html" by plain
            ' string concatenation. After this call, vHtml holds the text in its Data collection,
            ' which the lines below read from.
            vHtml.ReadToEnd(CommonLibClass.GetAppPath() & "\Template.html")
            ' vNum numbers the top-level rows. The global data rows use it first, then the setting
            ' rows, with a reset to 1 in between.
            Dim vNum As Integer
            ' vSubNum is shared by every second-level list of one setting: the no-exec intervals
            ' or set times, the search folders, then the steps. Each list resets it to 1 before
            ' its loop, so reusing the variable never carries a count from one list into the next.
            Dim vSubNum As Integer
            ' vAreaNum numbers the area rectangles of a single OCR step and is reset to 1 for each
            ' such step.
            Dim vAreaNum As Integer
            ' Only the first element of the read data is used. The template marker comment is
            ' removed so it does not reach the report.
            Dim vHtmlStr As String = vHtml.Data(0).ToString.Replace("<!--HTML Template-->", "")

            ' The tokenizer works on the whole template held in vHtmlStr, and the parser built
            ' next consumes its tokens. Both must exist before any row is added, because the rows
            ' are written into the parser's own Data tree.
            Dim vTokenizer As New StringTokenizerOfHtmlTemplateClass(vHtmlStr)
            ' The parser's Data tree is what the template is rendered from in vParse.Entry below.
            Dim vParse As New ParseOfHtmlTemplateClass(vTokenizer)
            ' Up to the matching End With, every unqualified .AddData and .CreateThread writes
            ' into the parser's data tree. A nested With moves the target down to the thread just
            ' created, and End With moves it back up. The nesting of the With blocks is therefore
            ' the shape of the data the template sees.
            With vParse.Data
                ' WriteDate is the only plain value added at the root; everything else at this
                ' level is a list thread. In a .NET custom date format, "/" stands for the current
                ' culture's date separator, so the text follows the machine's culture rather than
                ' always showing a slash.
                .AddData(Format(Today, "yyyy/MM/dd"), "WriteDate")

                ' Rows are numbered from 1 in key order. The counter is reset before each list.
                vNum = 1
                ' グローバルデータ
                If mDataBasicSet.Exists("グローバルデータ") Then
                    ' The GlobalDataList thread exists only when a グローバルデータ thread does. Without
                    ' one, the template finds no such thread at all. The search folder list
                    ' differs here: it always gets at least a placeholder row.
                    With .CreateThread("GlobalDataList")
                        ' Each key of the グローバルデータ thread is used twice: as the row's Name and as
                        ' the lookup for its Value. The row's own thread name comes from vNum, not
                        ' from the key, so rows come out as 1, 2, 3 in the order the keys are
                        ' returned.
                        For Each stKey As String In mDataBasicSet.Thread("グローバルデータ").Key
                            With .CreateThread(vNum)
                                .AddData(stKey, "Name")
                                .AddData(mDataBasicSet.Thread("グローバルデータ").DataValue(stKey), "Value")
                            End With
                            ' vNum is advanced only after the row is filled, ready for the next
                            ' key.
                            vNum = vNum + 1
                        Next
                    End With
                End If

                ' SettingList is created unconditionally. The template always finds it, even when
                ' mDataProcSet has no keys and the list stays empty.
                With .CreateThread("SettingList")
                    ' The reset makes setting rows start at 1. Without it, three global entries
                    ' would leave vNum at 4, and the first setting would become row 4.
                    vNum = 1
                    ' Each key of mDataProcSet is one setting and yields one numbered row. That
                    ' row's step rows come from the keys of the same thread, further down.
                    For Each stKey As String In mDataProcSet.Key
                        With .CreateThread(vNum)
                            ' vDataName comes from the thread's Name, and every single-argument
                            ' GetDetailSet call in this row uses it. Changing how a setting is
                            ' named therefore changes which detail data the row shows.
                            Dim vDataName As String = mDataProcSet.Thread(stKey).Name
                            ' The Name column shows whatever GetSettingName returns for the stored
                            ' name, not the raw name itself.
                            .AddData(GetSettingName(vDataName), "Name")
                            ' Only the exact value "1" counts as monitoring on. Most other
                            ' checkboxes in this method test <> "0" instead. Any other value,
                            ' including an empty one, falls through to the "監視しない" branch.
                            If GetDetailSet(vDataName).Thread("chkProcScheduleSw").DataValue("Value") = "1" Then
                                ' Interval scheduling applies only when option 0 is "True". Any
                                ' other state is reported as a list of set times.
                                If GetDetailSet(vDataName).Thread("optScheduleSetting").Thread("0").DataValue("Value") = "True" Then
                                    ' The interval text and the no-exec list written next belong
                                    ' to this mode alone.
                                    .AddData("一定間隔", "ScheduleType")
                                    ' The parts are joined as typed, with no padding. Hour "1",
                                    ' minute "30" and second "0" give "1:30:0".
                                    .AddData(GetDetailSet(vDataName).Thread("txtScheduleIntervalHour").DataValue("Text") & ":" & GetDetailSet(vDataName).Thread("txtScheduleIntervalMinute").DataValue("Text") & ":" & GetDetailSet(vDataName).Thread("txtScheduleIntervalSecond").DataValue("Text"), "ScheduleTime")
                                    ' The no-exec list belongs only to interval scheduling. A
                                    ' set-times schedule has no ScheduleIntervalNoExecList thread
                                    ' at all.
                                    With .CreateThread("ScheduleIntervalNoExecList")
                                        vSubNum = 1
                                        ' An empty list still creates the
                                        ' ScheduleIntervalNoExecList thread, just with no rows.
                                        For Each stStart As String In GetDetailSet(vDataName).Thread("lstScheduleIntervalNoExec").Thread("List").Key
                                            ' Each row stores the list entry's value as
                                            ' IntervalNoExec. The stored key only selects the
                                            ' value; the row itself is named by vSubNum.
                                            .CreateThread(vSubNum).AddData(GetDetailSet(vDataName).Thread("lstScheduleIntervalNoExec").Thread("List").DataValue(stStart), "IntervalNoExec")
                                            vSubNum = vSubNum + 1
                                        Next
                                    End With
                                Else
                                    ' This branch is also taken when option 0 holds anything other
                                    ' than "True", such as "False" or an empty value. A setting
                                    ' with no recorded interval choice is therefore reported as
                                    ' set times.
                                    .AddData("指定時刻", "ScheduleType")
                                    ' ScheduleTimeList is created even when lstScheduleTime holds
                                    ' no entries, which leaves the template an empty list.
                                    With .CreateThread("ScheduleTimeList")
                                        vSubNum = 1
                                        ' The stored keys only select each time's value. Rows are
                                        ' renumbered 1, 2, 3 in the order the keys come back,
                                        ' whatever the stored keys were.
                                        For Each stTime As String In GetDetailSet(vDataName).Thread("lstScheduleTime").Thread("List").Key
                                            .CreateThread(vSubNum).AddData(GetDetailSet(vDataName).Thread("lstScheduleTime").Thread("List").DataValue(stTime), "ScheduleTime")
                                            vSubNum = vSubNum + 1
                                        Next
                                    End With
                                End If
                                ' This folder list is built only for monitored settings, and it
                                ' may be empty when lstScheduleFolder has no entries. The
                                ' unmonitored branch writes its own one-row list, so both paths
                                ' leave a SearchFolderList thread.
                                With .CreateThread("SearchFolderList")
                                    vSubNum = 1
                                    For Each stFolderNo As String In GetDetailSet(vDataName).Thread("lstScheduleFolder").Thread("List").Key
                                        .CreateThread(vSubNum).AddData(GetDetailSet(vDataName).Thread("lstScheduleFolder").Thread("List").DataValue(stFolderNo), "SearchFolder")
                                        vSubNum = vSubNum + 1
                                    Next
                                End With
                                ' Only the exact value "0" counts as off, so an empty value or any
                                ' other value reports the subfolder search as on. When it is off,
                                ' SearchSubFolder is left out rather than set to "False".
                                If GetDetailSet(vDataName).Thread("chkScheduleSubFolder").DataValue("Value") <> "0" Then
                                    .AddData("True", "SearchSubFolder")
                                End If
                                ' Checking Exists first means settings without
                                ' chkScheduleTargetExt simply skip the file-extension entry.
                                If GetDetailSet(vDataName).Exists("chkScheduleTargetExt") AndAlso GetDetailSet(vDataName).Thread("chkScheduleTargetExt").DataValue("Value") <> "0" Then
                                    ' SearchFile and SearchFileExt always appear together or not
                                    ' at all. The extension text is copied exactly as stored.
                                    .AddData("True", "SearchFile")
                                    .AddData(GetDetailSet(vDataName).Thread("txtScheduleTargetExt").DataValue("Text"), "SearchFileExt")
                                End If
                            Else
                                ' ScheduleType is written on this path as well. Every setting row
                                ' therefore carries exactly one of 一定間隔, 指定時刻 or 監視しない.
                                .AddData("監視しない", "ScheduleType")
                                ' Even when nothing is watched, the list still gets one row
                                ' holding "-". This way the template's folder list is never empty.
                                .CreateThread("SearchFolderList").CreateThread("1").AddData("-", "SearchFolder")
                            End If
                            ' ProcBeforeSort follows the same rule as the subfolder flag: it is
                            ' present as "True" when the value is not "0", and absent otherwise.
                            If GetDetailSet(vDataName).Thread("chkProcBeforeSort").DataValue("Value") <> "0" Then
                                .AddData("True", "ProcBeforeSort")
                            End If
                            ' The sort target and sort order are written whether or not
                            ' chkProcBeforeSort is on. If no option reads "True", the key is left
                            ' out.
                            If GetDetailSet(vDataName).Thread("optProcBeforeSortTarget").Thread("0").DataValue("Value") = "True" Then
                                ' Only the first option reading "True" counts in this chain,
                                ' checked in the order ファイル名, 日付, フルパスファイル名. Once an earlier
                                ' option matches, the later ones are not checked.
                                .AddData("ファイル名", "ProcBeforeSortTarget")
                            ElseIf GetDetailSet(vDataName).Thread("optProcBeforeSortTarget").Thread("1").DataValue("Value") = "True" Then
                                .AddData("日付", "ProcBeforeSortTarget")
                            ElseIf GetDetailSet(vDataName).Thread("optProcBeforeSortTarget").Thread("2").DataValue("Value") = "True" Then
                                .AddData("フルパスファイル名", "ProcBeforeSortTarget")
                            End If
                            ' The sort order works the same way. Option 0 gives 昇順 and option 1
                            ' gives 降順, and there is no row if neither reads "True".
                            If GetDetailSet(vDataName).Thread("optProcBeforeSortOrder").Thread("0").DataValue("Value") = "True" Then
                                .AddData("昇順", "ProcBeforeSortOrder")
                            ElseIf GetDetailSet(vDataName).Thread("optProcBeforeSortOrder").Thread("1").DataValue("Value") = "True" Then
                                .AddData("降順", "ProcBeforeSortOrder")
                            End If
                            ' The file-list type is optional. If neither option is "True", no row
                            ' is added.
                            If GetDetailSet(vDataName).Exists("optProcFileListType") Then
                                ' Option 0 is checked first, so if both options read "True", the
                                ' report shows メモリ.
                                If GetDetailSet(vDataName).Thread("optProcFileListType").Thread("0").DataValue("Value") = "True" Then
                                    .AddData("メモリ", "ProcFileListType")
                                ElseIf GetDetailSet(vDataName).Thread("optProcFileListType").Thread("1").DataValue("Value") = "True" Then
                                    .AddData("DB", "ProcFileListType")
                                End If
                            End If
                            ' The Exists test runs first. A setting saved without
                            ' chkProcNotClearUserData never has its Value read and gets no
                            ' ProcNotClearUserData row.
                            If GetDetailSet(vDataName).Exists("chkProcNotClearUserData") Then
                                If GetDetailSet(vDataName).Thread("chkProcNotClearUserData").DataValue("Value") <> "0" Then
                                    .AddData("True", "ProcNotClearUserData")
                                End If
                            End If
                            ' The retry minutes are reported only together with ScheduleOpenCheck.
                            ' When the check is off, stored minutes are left out.
                            If GetDetailSet(vDataName).Thread("chkScheduleOpenCheck").DataValue("Value") <> "0" Then
                                .AddData("True", "ScheduleOpenCheck")
                                .AddData(GetDetailSet(vDataName).Thread("txtScheduleRetryMinute").DataValue("Text"), "ScheduleRetryMinute")
                            End If
                            ' Likewise, the size-check count appears only alongside
                            ' ScheduleSizeCheck.
                            If GetDetailSet(vDataName).Thread("chkScheduleSizeCheck").DataValue("Value") <> "0" Then
                                .AddData("True", "ScheduleSizeCheck")
                                .AddData(GetDetailSet(vDataName).Thread("txtScheduleSizeCheckCount").DataValue("Text"), "ScheduleSizeCheckCount")
                            End If
                            ' The whole mail block depends on this one flag. When the flag is "0",
                            ' none of the mail keys are added, including chkProcMailSw itself.
                            ' When it is on, chkProcMailSw is written as "True" rather than as the
                            ' stored value.
                            If GetDetailSet(vDataName).Thread("chkProcMailSw").DataValue("Value") <> "0" Then
                                .AddData("True", "chkProcMailSw")
                                ' Server, port and the other mail texts are added without
                                ' HtmlFilter, unlike the condition and log fields further down.
                                ' They reach the template exactly as stored.
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailSmtpServer").DataValue("Text"), "txtProcMailSmtpServer")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailSmtpPort").DataValue("Text"), "txtProcMailSmtpPort")
                                ' The security type and chkProcUseBSmtp are reported only when
                                ' cboProcMailSecurity is present.
                                If GetDetailSet(vDataName).Exists("cboProcMailSecurity") Then
                                    ' ListIndex is used as the key into List to get the displayed
                                    ' text. The stored index must therefore match a key in List.
                                    ' The same lookup is used for every combo box below.
                                    .AddData(GetDetailSet(vDataName).Thread("cboProcMailSecurity").Thread("List").DataValue(GetDetailSet(vDataName).Thread("cboProcMailSecurity").DataValue("ListIndex")), "cboProcMailSecurity")
                                    ' chkProcUseBSmtp is written as its raw Value, not converted
                                    ' to "True", so the template sees whatever string was stored.
                                    .AddData(GetDetailSet(vDataName).Thread("chkProcUseBSmtp").DataValue("Value"), "chkProcUseBSmtp")
                                End If
                                ' From the auth flag on, every mail field is added whatever its
                                ' own switch holds. For example, the user name and auth type are
                                ' reported even when chkProcMailAuthFlag is "0".
                                .AddData(GetDetailSet(vDataName).Thread("chkProcMailAuthFlag").DataValue("Value"), "chkProcMailAuthFlag")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailUser").DataValue("Text"), "txtProcMailUser")
                                ' Unlike the security type, the auth type is read for every
                                ' mail-enabled setting. It uses the same ListIndex-to-List lookup.
                                .AddData(GetDetailSet(vDataName).Thread("cboProcMailAuthType").Thread("List").DataValue(GetDetailSet(vDataName).Thread("cboProcMailAuthType").DataValue("ListIndex")), "cboProcMailAuthType")
                                .AddData(GetDetailSet(vDataName).Thread("chkProcServerSettingOnly").DataValue("Value"), "chkProcServerSettingOnly")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailTo").DataValue("Text"), "txtProcMailTo")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailFrom").DataValue("Text"), "txtProcMailFrom")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailSubject").DataValue("Text"), "txtProcMailSubject")
                                .AddData(GetDetailSet(vDataName).Thread("txtProcMailBody").DataValue("Text"), "txtProcMailBody")
                                ' chkProcMailErrOnly is the last mail key. Like the other checkbox
                                ' values in this block, it is passed through as its stored string.
                                .AddData(GetDetailSet(vDataName).Thread("chkProcMailErrOnly").DataValue("Value"), "chkProcMailErrOnly")
                            End If
                            ' The condition flag is written with its own stored value, not "True".
                            ' The condition text goes through HtmlFilter before it is added.
                            If GetDetailSet(vDataName).Thread("chkScheduleCondition").DataValue("Value") <> "0" Then
                                .AddData(GetDetailSet(vDataName).Thread("chkScheduleCondition").DataValue("Value"), "chkScheduleCondition")
                                .AddData(HtmlFilter(GetDetailSet(vDataName).Thread("txtScheduleCondition").DataValue("Text")), "txtScheduleCondition")
                            End If
                            ' The log switch is always reported. File names and mode are added
                            ' only when it is not "0".
                            .AddData(GetDetailSet(vDataName).Thread("chkProcLogSw").DataValue("Value"), "chkProcLogSw")
                            ' The file names and mode depend on this flag, while the flag itself
                            ' was written just above. The template can therefore test chkProcLogSw
                            ' even when no log details exist.
                            If GetDetailSet(vDataName).Thread("chkProcLogSw").DataValue("Value") <> "0" Then
                                ' Both log file names go through HtmlFilter before they are added.
                                .AddData(HtmlFilter(GetDetailSet(vDataName).Thread("txtLogFileName").DataValue("Text")), "txtLogFileName")
                                .AddData(HtmlFilter(GetDetailSet(vDataName).Thread("txtErrorLogFileName").DataValue("Text")), "txtErrorLogFileName")
                                ' Option 0 means cyclic writing with a line limit. Otherwise,
                                ' append options 0/1/2 give a day, month or year unit. If no
                                ' append option is "True", LogType is left out.
                                If GetDetailSet(vDataName).Thread("optLogMode").Thread("0").DataValue("Value") = "True" Then
                                    ' For example, a txtLogMaxLine of "1000" gives "サイクリック書き込み
                                    ' 最大行数:1000行".
                                    .AddData("サイクリック書き込み 最大行数:" & HtmlFilter(GetDetailSet(vDataName).Thread("txtLogMaxLine").DataValue("Text")) & "行", "LogType")
                                Else
                                    ' The three append options are tested one by one rather than
                                    ' as an ElseIf chain. Each option that reads "True" makes its
                                    ' own AddData call under the LogType key.
                                    If GetDetailSet(vDataName).Thread("optLogAppendMode").Thread("0").DataValue("Value") = "True" Then
                                        .AddData("追加書き込み (日単位)", "LogType")
                                    End If
                                    If GetDetailSet(vDataName).Thread("optLogAppendMode").Thread("1").DataValue("Value") = "True" Then
                                        .AddData("追加書き込み (月単位)", "LogType")
                                    End If
                                    If GetDetailSet(vDataName).Thread("optLogAppendMode").Thread("2").DataValue("Value") = "True" Then
                                        .AddData("追加書き込み (年単位)", "LogType")
                                    End If
                                End If
                                ' This flag is reported only when logging is on, and only as its
                                ' stored value.
                                .AddData(GetDetailSet(vDataName).Thread("chkLogMonitorErrNoOut").DataValue("Value"), "chkLogMonitorErrNoOut")
                            End If
                            ' ProcList is created for every setting, monitored or not. It is empty
                            ' when the setting's thread has no step keys.
                            With .CreateThread("ProcList")
                                vSubNum = 1
                                ' Step details are looked up by the setting key and the step key,
                                ' while the setting-level details above are looked up by the
                                ' setting's Name. Both lookups have to stay in step with how the
                                ' settings were stored.
                                For Each stProcessKey As String In mDataProcSet.Thread(stKey).Key
                                    ' Each step row is named by vSubNum. Step rows run 1, 2, 3
                                    ' within this setting and restart at 1 for the next setting.
                                    With .CreateThread(vSubNum)
                                        ' The row's Name comes from the step thread's Name. The
                                        ' step's settings come from GetDetailSet called with both
                                        ' stKey and stProcessKey.
                                        .AddData(mDataProcSet.Thread(stKey).Thread(stProcessKey).Name, "Name")
                                        ' Each branch below matches one exact ProcType string
                                        ' ("OCR", "Macro", "Script", "COMMAND", "MOVE", "COPY",
                                        ' "QR", "ANNO", "CreateDw"). A step whose type matches
                                        ' none of them still gets its Name and ProcType rows.
                                        .AddData(GetDetailSet(stKey, stProcessKey).DataValue("ProcType"), "ProcType")
                                        ' Each ProcType test below is a separate If on the same
                                        ' value. Because the compared strings all differ, at most
                                        ' one branch runs for a step.
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "OCR" Then
                                            ' Each option gets its own "1"/"0" flag so the
                                            ' template can test either one. The page number is
                                            ' added only under option 0.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optOcrPage").Thread("0").DataValue("Value") = "True" Then
                                                ' Only under option 0 are the flag "1" and the
                                                ' filtered page number added.
                                                .AddData("1", "optOcrPage0")
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtOcrPageNo").DataValue("Text")), "txtOcrPageNo")
                                            Else
                                                ' When option 0 is not "True", txtOcrPageNo is not
                                                ' written at all, not even as an empty value.
                                                .AddData("0", "optOcrPage0")
                                            End If
                                            ' Option 1 gets its own flag, set independently. When
                                            ' neither option reads "True", the template sees "0"
                                            ' for both.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optOcrPage").Thread("1").DataValue("Value") = "True" Then
                                                .AddData("1", "optOcrPage1")
                                            Else
                                                .AddData("0", "optOcrPage1")
                                            End If
                                            ' Start and end tags apply only to search mode 0. The
                                            ' regular expression and its match mode apply only to
                                            ' mode 1.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optOcrStringSearchMode").Thread("0").DataValue("Value") = "True" Then
                                                ' Both tags go through HtmlFilter and exist only
                                                ' under search mode 0.
                                                .AddData("1", "optOcrStringSearchMode0")
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtOcrStartTag").DataValue("Text")), "txtOcrStartTag")
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtOcrEndTag").DataValue("Text")), "txtOcrEndTag")
                                            Else
                                                .AddData("0", "optOcrStringSearchMode0")
                                            End If
                                            If GetDetailSet(stKey, stProcessKey).Thread("optOcrStringSearchMode").Thread("1").DataValue("Value") = "True" Then
                                                .AddData("1", "optOcrStringSearchMode1")
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtOcrRegExp").DataValue("Text")), "txtOcrRegExp")
                                                ' The match mode is nested inside search mode 1. For
                                                ' mode 0, neither optOcrRegExpMode0 nor
                                                ' optOcrRegExpMode1 is written, not even as "0".
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrRegExpMode").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("1", "optOcrRegExpMode0")
                                                Else
                                                    .AddData("0", "optOcrRegExpMode0")
                                                End If
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrRegExpMode").Thread("1").DataValue("Value") = "True" Then
                                                    .AddData("1", "optOcrRegExpMode1")
                                                Else
                                                    .AddData("0", "optOcrRegExpMode1")
                                                End If
                                            Else
                                                ' Outside mode 1, only the "0" flag is written here,
                                                ' with no regular expression fields.
                                                .AddData("0", "optOcrStringSearchMode1")
                                            End If
                                            ' The value is read once and used both for the row and
                                            ' for the test below. Only exactly "1" skips the
                                            ' options, so "True" or an empty value still adds
                                            ' them.
                                            Dim vocrTextGetOnly As String = GetDetailSet(stKey, stProcessKey).Thread("chkOcrTextGetOnly").DataValue("Value")
                                            .AddData(vocrTextGetOnly, "chkOcrTextGetOnly")
                                            ' When chkOcrTextGetOnly is "1", all recognition
                                            ' options, chkOcrSave and the whole AreaRectList are
                                            ' left out. The template must not depend on them in
                                            ' that case.
                                            If vocrTextGetOnly <> "1" Then
                                                ' Each recognition option reduces to two texts.
                                                ' Option 0 reading "True" gives the first text;
                                                ' anything else, including a missing choice, gives
                                                ' the second. For example, language option 0 "True"
                                                ' gives 日本語, and any other state gives 英語.
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrLanguage").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("日本語", "optOcrLanguage")
                                                Else
                                                    .AddData("英語", "optOcrLanguage")
                                                End If
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrJapKnowProcess").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("する", "optOcrJapKnowProcess")
                                                Else
                                                    .AddData("しない", "optOcrJapKnowProcess")
                                                End If
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrAutoDeskew").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("する", "optOcrAutoDeskew")
                                                Else
                                                    .AddData("しない", "optOcrAutoDeskew")
                                                End If
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrInsertSpaceChar").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("する", "optOcrInsertSpaceChar")
                                                Else
                                                    .AddData("しない", "optOcrInsertSpaceChar")
                                                End If
                                                ' Form, noise reduction and column each use the
                                                ' ListIndex-to-List lookup. Each row shows the combo
                                                ' box's displayed text, not the stored index.
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboOcrForm").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboOcrForm").DataValue("ListIndex")), "cboOcrForm")
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboOcrNoiseReduction").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboOcrNoiseReduction").DataValue("ListIndex")), "cboOcrNoiseReduction")
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboOcrColumn").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboOcrColumn").DataValue("ListIndex")), "cboOcrColumn")
                                                ' Priority follows the same two-text rule: option 0
                                                ' "True" gives 速度優先, and any other state gives 精度優先.
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrPriority").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("速度優先", "optOcrPriority")
                                                Else
                                                    .AddData("精度優先", "optOcrPriority")
                                                End If
                                                ' Engine level and language mixed rate are resolved
                                                ' through the same ListIndex lookup as the other
                                                ' combo boxes.
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboOcrEngineLevel").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboOcrEngineLevel").DataValue("ListIndex")), "cboOcrEngineLevel")
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboOcrLanguageMixedRate").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboOcrLanguageMixedRate").DataValue("ListIndex")), "cboOcrLanguageMixedRate")
                                                If GetDetailSet(stKey, stProcessKey).Thread("optOcrHalfSizeChar").Thread("0").DataValue("Value") = "True" Then
                                                    .AddData("する", "optOcrHalfSizeChar")
                                                Else
                                                    .AddData("しない", "optOcrHalfSizeChar")
                                                End If
                                                ' chkAreaRects is added as its stored value. The
                                                ' area list below is filled whatever that flag
                                                ' holds.
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkAreaRects").DataValue("Value"), "chkAreaRects")
                                                ' AreaRectList is created even when lstAreaRects is
                                                ' empty, so the template always finds the thread.
                                                Dim vAreaRectList As DataClass = .CreateThread("AreaRectList")
                                                ' The reset makes each OCR step's areas start at 1,
                                                ' even when an earlier step in the same setting had
                                                ' areas.
                                                vAreaNum = 1
                                                ' The stored keys only select each entry. Area rows
                                                ' are named by vAreaNum, in the order the keys are
                                                ' returned.
                                                For Each stAreaKey As String In GetDetailSet(stKey, stProcessKey).Thread("lstAreaRects").Thread("List").Key
                                                    With vAreaRectList.CreateThread(vAreaNum)
                                                        ' Each area is stored as one "X,Y,Width,Height"
                                                        ' string. For example, "10,20,300,40" gives X=10,
                                                        ' Y=20, Width=300 and Height=40. A value with fewer
                                                        ' than four parts throws on indexing, and the outer
                                                        ' Catch then reports it, so no file is written.
                                                        Dim vRect() As String = GetDetailSet(stKey, stProcessKey).Thread("lstAreaRects").Thread("List").DataValue(stAreaKey).Split(","c)
                                                        ' The parts are kept as strings and are neither
                                                        ' trimmed nor parsed. "10, 20, 300, 40" gives Y as "
                                                        ' 20" with its leading space, and any parts after
                                                        ' the fourth are ignored.
                                                        .AddData(vRect(0), "X")
                                                        .AddData(vRect(1), "Y")
                                                        .AddData(vRect(2), "Width")
                                                        .AddData(vRect(3), "Height")
                                                    End With
                                                    vAreaNum = vAreaNum + 1
                                                Next
                                                ' chkOcrSave is written after the area list. Like
                                                ' the list, it appears only when the text-only flag
                                                ' is not "1".
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkOcrSave").DataValue("Value"), "chkOcrSave")
                                            End If

                                            ' Settings without chkOcrCondition still report the
                                            ' condition as "0" with empty text. This keeps the
                                            ' template's fields filled.
                                            If GetDetailSet(stKey, stProcessKey).Exists("chkOcrCondition") Then
                                                ' When present, the flag is added as stored and the
                                                ' text is filtered through HtmlFilter.
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkOcrCondition").DataValue("Value"), "chkOcrCondition")
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtOcrCondition").DataValue("Text")), "txtOcrCondition")
                                            Else
                                                .AddData("0", "chkOcrCondition")
                                                .AddData("", "txtOcrCondition")
                                            End If
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "Macro" Then
                                            ' The macro source goes through HtmlFilter, while the
                                            ' page mode flag is copied as stored.
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtMacroSource").DataValue("Text")), "MacroSource")
                                            ' A missing page-mode setting is reported as "False",
                                            ' not "0" as for most other missing flags.
                                            If GetDetailSet(stKey, stProcessKey).Exists("chkMacroPageMode") Then
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMacroPageMode").DataValue("Value"), "chkMacroPageMode")
                                            Else
                                                .AddData("False", "chkMacroPageMode")
                                            End If
                                            ' The condition is added as a raw flag with filtered
                                            ' text. The Script, COMMAND, MOVE, COPY, ANNO and
                                            ' CreateDw branches use the same pattern.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMacroCondition").DataValue("Value"), "chkMacroCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtMacroCondition").DataValue("Text")), "txtMacroCondition")
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "Script" Then
                                            ' The script source is filtered like the macro source.
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtScriptSource").DataValue("Text")), "ScriptSource")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkScriptCondition").DataValue("Value"), "chkScriptCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtScriptCondition").DataValue("Text")), "txtScriptCondition")
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "COMMAND" Then
                                            ' The command name passes through HtmlFilter before it
                                            ' is added.
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtCommandName").DataValue("Text")), "CommandName")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCommandCondition").DataValue("Value"), "chkCommandCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtCommandCondition").DataValue("Text")), "txtCommandCondition")
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "MOVE" Then
                                            ' The destination folder and rename text are copied as
                                            ' stored, without HtmlFilter.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtMoveFolder").DataValue("Text"), "txtMoveFolder")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMoveFileRename").DataValue("Value"), "chkMoveFileRename")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtMoveFileRename").DataValue("Text"), "txtMoveFileRename")
                                            ' ListIndex is compared as the strings "0" to "2". Any
                                            ' other value adds no cboMoveFileNameOption row. For
                                            ' "2" (bundle), insert-point option 0 means the start
                                            ' of the document; anything else means the end.
                                            Select Case GetDetailSet(stKey, stProcessKey).Thread("cboMoveFileNameOption").DataValue("ListIndex")
                                                ' Index "0" gives ファイル名に連番を付加する and "1" gives 上書きする.
                                                ' Only "2" depends on a second setting.
                                                Case "0"
                                                    .AddData("ファイル名に連番を付加する", "cboMoveFileNameOption")
                                                Case "1"
                                                    .AddData("上書きする", "cboMoveFileNameOption")
                                                Case "2"
                                                    ' Only option 0 reading "True" gives the start of
                                                    ' the document. A missing or other value falls
                                                    ' through to the end.
                                                    If GetDetailSet(stKey, stProcessKey).Thread("optMoveInsertXdwPoint").Thread("0").DataValue("Value") = "True" Then
                                                        .AddData("文書の先頭に挿入して束ねる", "cboMoveFileNameOption")
                                                    Else
                                                        .AddData("文書の末尾に挿入して束ねる", "cboMoveFileNameOption")
                                                    End If
                                            End Select
                                            ' The copy-then-delete flag is reported only when it
                                            ' is present.
                                            If GetDetailSet(stKey, stProcessKey).Exists("chkMoveCopyCopyDelete") Then
                                                ' When present, this flag is added as its stored
                                                ' value.
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMoveCopyCopyDelete").DataValue("Value"), "chkMoveCopyCopyDelete")
                                            End If
                                            ' The split flag and the split step name are read for
                                            ' every MOVE step, whatever the flag's value.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMoveSplitXdw").DataValue("Value"), "chkMoveSplitXdw")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboMoveSplitProcName").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboMoveSplitProcName").DataValue("ListIndex")), "cboMoveSplitProcName")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkMoveCondition").DataValue("Value"), "chkMoveCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtMoveCondition").DataValue("Text")), "txtMoveCondition")
                                        End If
                                        ' COPY mirrors MOVE key by key, with Copy in place of
                                        ' Move, except that no copy-then-delete flag is read.
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "COPY" Then
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtCopyFolder").DataValue("Text"), "txtCopyFolder")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCopyFileRename").DataValue("Value"), "chkCopyFileRename")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtCopyFileRename").DataValue("Text"), "txtCopyFileRename")
                                            ' The index mapping is the same as in the move branch:
                                            ' "0" numbers the name, "1" overwrites, and "2"
                                            ' bundles at the start or end.
                                            Select Case GetDetailSet(stKey, stProcessKey).Thread("cboCopyFileNameOption").DataValue("ListIndex")
                                                Case "0"
                                                    .AddData("ファイル名に連番を付加する", "cboCopyFileNameOption")
                                                Case "1"
                                                    .AddData("上書きする", "cboCopyFileNameOption")
                                                Case "2"
                                                    If GetDetailSet(stKey, stProcessKey).Thread("optCopyInsertXdwPoint").Thread("0").DataValue("Value") = "True" Then
                                                        .AddData("文書の先頭に挿入して束ねる", "cboCopyFileNameOption")
                                                    Else
                                                        .AddData("文書の末尾に挿入して束ねる", "cboCopyFileNameOption")
                                                    End If
                                            End Select
                                            ' As with MOVE, the split flag and split step name are
                                            ' added for every COPY step.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCopySplitXdw").DataValue("Value"), "chkCopySplitXdw")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("cboCopySplitProcName").Thread("List").DataValue(GetDetailSet(stKey, stProcessKey).Thread("cboCopySplitProcName").DataValue("ListIndex")), "cboCopySplitProcName")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCopyCondition").DataValue("Value"), "chkCopyCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtCopyCondition").DataValue("Text")), "txtCopyCondition")
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "QR" Then
                                            ' Only option 1's raw Value string is reported. Option
                                            ' 0 is not read at all.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("optQrPage").Thread("1").DataValue("Value"), "optQrPage")
                                            ' The page number is reported whichever page option is
                                            ' chosen.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtQrPageNo").DataValue("Text"), "txtQrPageNo")
                                            ' The QR condition flag and text are each added only
                                            ' if present, with no default.
                                            If GetDetailSet(stKey, stProcessKey).Exists("chkQrCondition") Then
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkQrCondition").DataValue("Value"), "chkQrCondition")
                                            End If
                                            If GetDetailSet(stKey, stProcessKey).Exists("txtQrCondition") Then
                                                .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtQrCondition").DataValue("Text")), "txtQrCondition")
                                            End If
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "ANNO" Then
                                            ' The annotation type is picked from five options,
                                            ' checked in order 0 to 4, and the first one reading
                                            ' "True" wins. If none does, AnnoTarget is left out.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optAnnoTarget").Thread("0").DataValue("Value") = "True" Then
                                                .AddData("テキストアノテーション", "AnnoTarget")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoTarget").Thread("1").DataValue("Value") = "True" Then
                                                .AddData("日付印アノテーション", "AnnoTarget")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoTarget").Thread("2").DataValue("Value") = "True" Then
                                                .AddData("矩形アノテーション", "AnnoTarget")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoTarget").Thread("3").DataValue("Value") = "True" Then
                                                .AddData("テキストアノテーションと座標", "AnnoTarget")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoTarget").Thread("4").DataValue("Value") = "True" Then
                                                .AddData("付箋", "AnnoTarget")
                                            End If
                                            ' The match mode uses the same first-match rule with
                                            ' two options. If neither reads "True", AnnoRegExpMode
                                            ' is left out.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optAnnoRegExpMode").Thread("0").DataValue("Value") = "True" Then
                                                .AddData("マッチパーツ", "AnnoRegExpMode")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoRegExpMode").Thread("1").DataValue("Value") = "True" Then
                                                .AddData("マッチオール", "AnnoRegExpMode")
                                            End If
                                            ' The regular expression is copied as stored, without
                                            ' HtmlFilter. Only the condition text at the end of
                                            ' this branch is filtered.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtAnnoRegExp").DataValue("Text"), "txtAnnoRegExp")
                                            ' Option 0 maps to "1" and option 1 maps to "0", the
                                            ' reverse of the option index. If neither is "True",
                                            ' AnnoPage is left out.
                                            If GetDetailSet(stKey, stProcessKey).Thread("optAnnoPage").Thread("0").DataValue("Value") = "True" Then
                                                .AddData("1", "AnnoPage")
                                            ElseIf GetDetailSet(stKey, stProcessKey).Thread("optAnnoPage").Thread("1").DataValue("Value") = "True" Then
                                                .AddData("0", "AnnoPage")
                                            End If
                                            ' The page number is written whichever page option is
                                            ' set.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtAnnoPageNo").DataValue("Text"), "txtAnnoPageNo")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkAnnoCondition").DataValue("Value"), "chkAnnoCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtAnnoCondition").DataValue("Text")), "txtAnnoCondition")
                                        End If
                                        If GetDetailSet(stKey, stProcessKey).DataValue("ProcType") = "CreateDw" Then
                                            ' The output folder is filtered here, unlike the MOVE
                                            ' and COPY destination folders.
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtCreateDwOutputFolder").DataValue("Text")), "txtCreateDwOutputFolder")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCreateDwFileRename").DataValue("Value"), "chkCreateDwFileRename")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtCreateDwFileRename").DataValue("Text"), "txtCreateDwFileRename")
                                            ' Only indexes "0" and "1" are handled for document
                                            ' creation. Any other index leaves
                                            ' cboCreateDwFileNameOption out.
                                            Select Case GetDetailSet(stKey, stProcessKey).Thread("cboCreateDwFileNameOption").DataValue("ListIndex")
                                                Case "0"
                                                    .AddData("ファイル名に連番を付加する", "cboCreateDwFileNameOption")
                                                Case "1"
                                                    .AddData("上書きする", "cboCreateDwFileNameOption")
                                            End Select
                                            Dim vCreateDwCompress As String
                                            ' Inside this With, both .DataValue("ListIndex") and
                                            ' .Thread("List") refer to cboCreateDwCompress. After
                                            ' End With, unqualified calls target the step row
                                            ' again.
                                            With GetDetailSet(stKey, stProcessKey).Thread("cboCreateDwCompress")
                                                vCreateDwCompress = .Thread("List").DataValue(.DataValue("ListIndex"))
                                            End With
                                            .AddData(vCreateDwCompress, "cboCreateDwCompress")
                                            ' Both strings start empty. When no paper-size option
                                            ' reads "True", optCreateDwPaperSize is still added
                                            ' with an empty value, and the ini-file fields fall
                                            ' back to "0" and "".
                                            Dim vCreateDwPaperSize As String = ""
                                            Dim vCboCreateDwPaperSize As String = ""
                                            ' The ini-file fields only apply to paper-size options
                                            ' 2 and 3, which set this flag. For options 0 and 1
                                            ' they are reported as "0" and "".
                                            Dim vPaperSizeFlag As Boolean = False
                                            With GetDetailSet(stKey, stProcessKey).Thread("optCreateDwPaperSize")
                                                ' The options are checked in order 0 to 3, and the
                                                ' first one reading "True" decides the text.
                                                If .Thread("0").DataValue("Value") = "True" Then
                                                    vCreateDwPaperSize = "イメージと同じ大きさにする"
                                                ElseIf .Thread("1").DataValue("Value") = "True" Then
                                                    vCreateDwPaperSize = "イメージが収まる定型サイズにする"
                                                ElseIf .Thread("2").DataValue("Value") = "True" Then
                                                    ' This inner With covers the paper-size combo only
                                                    ' until its End With. After that, .Thread again
                                                    ' refers to the paper-size options for the option 3
                                                    ' test.
                                                    With GetDetailSet(stKey, stProcessKey).Thread("cboCreateDwPaperSize")
                                                        vCboCreateDwPaperSize = .Thread("List").DataValue(.DataValue("ListIndex"))
                                                    End With
                                                    ' For example, a combo text of "A4" gives
                                                    ' "指定のサイズ(A4)にする".
                                                    vCreateDwPaperSize = "指定のサイズ(" & vCboCreateDwPaperSize & ")にする"
                                                    vPaperSizeFlag = True
                                                ' Option 3 also sets the flag, so steps using the
                                                ' nearest standard size report their ini-file
                                                ' settings too.
                                                ElseIf .Thread("3").DataValue("Value") = "True" Then
                                                    vCreateDwPaperSize = "最も近い定型サイズにする"
                                                    vPaperSizeFlag = True
                                                End If
                                            End With
                                            ' The paper-size text is always written, even when it
                                            ' is empty.
                                            .AddData(vCreateDwPaperSize, "optCreateDwPaperSize")
                                            If vPaperSizeFlag = True Then
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCreateDwPaperIniFile").DataValue("Value"), "chkCreateDwPaperIniFile")
                                                .AddData(GetDetailSet(stKey, stProcessKey).Thread("txtCreateDwPaperIniFile").DataValue("Text"), "txtCreateDwPaperIniFile")
                                            Else
                                                .AddData("0", "chkCreateDwPaperIniFile")
                                                .AddData("", "txtCreateDwPaperIniFile")
                                            End If
                                            ' Auto rotation and the condition pair are read for
                                            ' every CreateDw step.
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCreateDwAutoRotation").DataValue("Value"), "chkCreateDwAutoRotation")
                                            .AddData(GetDetailSet(stKey, stProcessKey).Thread("chkCreateDwCondition").DataValue("Value"), "chkCreateDwCondition")
                                            .AddData(HtmlFilter(GetDetailSet(stKey, stProcessKey).Thread("txtCreateDwCondition").DataValue("Text")), "txtCreateDwCondition")
                                        End If
                                    End With
                                    ' vSubNum advances once per step whatever its type. A step
                                    ' whose ProcType matches no branch still takes a number.
                                    vSubNum = vSubNum + 1
                                Next
                            End With
                        End With
                        ' vNum advances once per setting, after all of its steps, so setting rows
                        ' run 1, 2, 3.
                        vNum = vNum + 1
                    Next

                End With

                ' Folder tree data is added only when chkFolder is unchecked. If SetFolderTreeData
                ' returns False, the method leaves here. No file is written and no status message
                ' is shown.
                If chkFolder.Checked = False Then
                    ' vParse.Data is passed in, which is the same tree all rows above were written
                    ' into. This call comes after the settings list, so it runs only once every
                    ' setting row exists.
                    If SetFolderTreeData(vParse.Data) = False Then
                        ' Leaving here skips the Using block and both status updates, so lblStatus
                        ' keeps its previous text.
                        Exit Sub
                    End If
                End If

            End With

            ' Append is False, so an existing file at this path is replaced. The Using block
            ' closes the file even if rendering throws.
            Using file As New StreamWriter(txtOutputFilePath.Text, False, System.Text.Encoding.GetEncoding("utf-8"))
                ' The target file is created or truncated when the StreamWriter opens, before
                ' Entry runs. If rendering throws, the file holds only what was written up to that
                ' point, and the Catch reports the exception.
                vParse.Entry(file)
            End Using

            ' 成功した場合のメッセージを表示
            Me.Invoke(New VoidHandler(Sub()
                                          ' Runs through Me.Invoke so the label is updated on the
                                          ' UI thread.
                                          lblStatus.Text = txtOutputFilePath.Text & "に出力しました。"
                                      End Sub))
        Catch ex As Exception
            ' Control.Invoke runs the delegate on the thread that owns the form and waits for it
            ' to finish before the Catch returns.
            Me.Invoke(New VoidHandler(Sub()
                                          ' ex.ToString includes the exception type and stack
                                          ' trace, not just the message.
                                          writeResultMessage("例外" & ex.ToString)
                                      End Sub))
        End Try
    End Sub

    ''' <summary>
    ''' VoidHandler gives the lambdas a concrete delegate type. Control.Invoke takes a Delegate, and
    ''' a lambda cannot be passed there without one.
    ''' </summary>
    Private Delegate Sub VoidHandler()

    ''' <summary>
    ''' Shows a failure of the report as FormMain's other failures are shown, and clears the status.
    ''' </summary>
    Private Sub writeResultMessage(aMessage As String)
        ' The form is passed as owner, and the title is fixed. Only an OK button is offered, with
        ' no icon.
        MessageBoxEx.Show(Me, aMessage, "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
        ' The status label is cleared after Show returns, so text left by an earlier successful
        ' run does not stay on screen after a failure.
        lblStatus.Text = ""
    End Sub

End Class
