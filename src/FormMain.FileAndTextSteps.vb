' Copies the saved values of each step's form controls from a TreeDBClass setting into a DataClass
' template, with one Private Sub per step type. Every method reads entries through
' aSetting.Thread(name).DataValue(...) and passes each value to aTemplate.AddData under the same
' name, so the template keys match the setting keys. Optional keys are checked with Exists first;
' some are skipped when absent, while others get a fixed or empty value so the key is still added.
' CommandProc and ReadTextProc also walk a list-view subtree and add one child under the
' template's "List" thread for each row. The methods share no state beyond the two arguments, and
' within each method the order of AddData calls is the order in which entries are added.
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ' =========================================================================
    '     ファイル移動・コピー
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub FileMoveCopyProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        ' Each value is read from the setting child named after a form control and added to the
        ' template under that same name. Text and combo boxes supply their "Text" value and check
        ' boxes their "Checked" value.
        With aSetting
            ' The source and destination folders come first. Because AddData runs in sequence, the
            ' order of these lines is the order the entries reach the template.
            aTemplate.AddData(.Thread("txtMoveCopyFolderFrom").DataValue("Text"), "txtMoveCopyFolderFrom")
            aTemplate.AddData(.Thread("txtMoveCopyFolderTo").DataValue("Text"), "txtMoveCopyFolderTo")
            aTemplate.AddData(.Thread("chkMoveCopyRename").DataValue("Checked"), "chkMoveCopyRename")
            aTemplate.AddData(.Thread("txtMoveCopyRename").DataValue("Text"), "txtMoveCopyRename")
            aTemplate.AddData(.Thread("cboMoveCopyOverlap").DataValue("Text"), "cboMoveCopyOverlap")
            ' chkMoveCopyCopyDelete is copied only when the setting holds it. There is no Else
            ' branch, so a setting without it gives a template with no such entry, unlike the
            ' file-name flag handled below.
            If .Exists("chkMoveCopyCopyDelete") = True Then
                aTemplate.AddData(.Thread("chkMoveCopyCopyDelete").DataValue("Checked"), "chkMoveCopyCopyDelete")
            End If
            ' The five split entries are read with no Exists check, unlike the optional keys
            ' around them.
            aTemplate.AddData(.Thread("chkMoveCopySplit").DataValue("Checked"), "chkMoveCopySplit")
            aTemplate.AddData(.Thread("chkMoveCopySplitPageCheck").DataValue("Checked"), "chkMoveCopySplitPageCheck")
            aTemplate.AddData(.Thread("txtMoveCopySplitPageCheck").DataValue("Text"), "txtMoveCopySplitPageCheck")
            aTemplate.AddData(.Thread("chkMoveCopySplitCondition").DataValue("Checked"), "chkMoveCopySplitCondition")
            aTemplate.AddData(.Thread("txtMoveCopySplitCondition").DataValue("Text"), "txtMoveCopySplitCondition")
            ' If chkMoveCopySetFileNameToUserData is missing, the literal "False" is added under
            ' that name instead, so the template carries this key in both cases.
            If .Exists("chkMoveCopySetFileNameToUserData") = True Then
                aTemplate.AddData(.Thread("chkMoveCopySetFileNameToUserData").DataValue("Checked"), "chkMoveCopySetFileNameToUserData")
            Else
                aTemplate.AddData("False", "chkMoveCopySetFileNameToUserData")
            End If
        End With
    End Sub

    ' =========================================================================
    '     HOME
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub HomeProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The three common check boxes are read without any guard, ahead of the log block.
            aTemplate.AddData(.Thread("chkCommonNotListClearBeforeSearch").DataValue("Checked"), "chkCommonNotListClearBeforeSearch")
            aTemplate.AddData(.Thread("chkCommonIconDisable").DataValue("Checked"), "chkCommonIconDisable")
            aTemplate.AddData(.Thread("chkCommonWriteLog").DataValue("Checked"), "chkCommonWriteLog")
            ' The presence of txtCommonLogFile alone decides the whole log block. If it exists,
            ' all eight log settings are read from the setting; if it does not, none of the eight
            ' are read, even ones that may be present.
            If .Exists("txtCommonLogFile") = True Then
                aTemplate.AddData(.Thread("cboCommonLogMaxLine").DataValue("Text"), "cboCommonLogMaxLine")
                aTemplate.AddData(.Thread("cboCommonLogAppendType").DataValue("Text"), "cboCommonLogAppendType")
                aTemplate.AddData(.Thread("txtCommonLogCyclicMax").DataValue("Text"), "txtCommonLogCyclicMax")
                ' The cyclic and append radio buttons are stored as two separate Checked entries,
                ' so the chosen mode is not held in one field.
                aTemplate.AddData(.Thread("rdoCommonLogCyclic").DataValue("Checked"), "rdoCommonLogCyclic")
                aTemplate.AddData(.Thread("rdoCommonLogAppend").DataValue("Checked"), "rdoCommonLogAppend")
                aTemplate.AddData(.Thread("txtCommonErrLogFile").DataValue("Text"), "txtCommonErrLogFile")
                aTemplate.AddData(.Thread("txtCommonLogFile").DataValue("Text"), "txtCommonLogFile")
                aTemplate.AddData(.Thread("cboCommonLogCharSet").DataValue("Text"), "cboCommonLogCharSet")
            Else
                ' The same eight keys are added with empty values, so both branches add the same
                ' set of log entries. For example, a setting without txtCommonLogFile still adds
                ' cboCommonLogCharSet, with an empty value.
                aTemplate.AddData("", "cboCommonLogMaxLine")
                aTemplate.AddData("", "cboCommonLogAppendType")
                aTemplate.AddData("", "txtCommonLogCyclicMax")
                aTemplate.AddData("", "rdoCommonLogCyclic")
                aTemplate.AddData("", "rdoCommonLogAppend")
                aTemplate.AddData("", "txtCommonErrLogFile")
                aTemplate.AddData("", "txtCommonLogFile")
                aTemplate.AddData("", "cboCommonLogCharSet")
            End If
            ' The global data entries sit outside the If, so they are read whichever log branch
            ' ran.
            aTemplate.AddData(.Thread("txtGlobalDataName").DataValue("Text"), "txtGlobalDataName")
            aTemplate.AddData(.Thread("chkGlobalDataMultiLine").DataValue("Checked"), "chkGlobalDataMultiLine")
            aTemplate.AddData(.Thread("txtGlobalDataString").DataValue("Text"), "txtGlobalDataString")
        End With
    End Sub

    ' =========================================================================
    '     順次番号リスト
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub SequentialNumberListProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
    End Sub

    ' =========================================================================
    '     順次番号
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub SequentialNumberProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' All sixteen sequence-number settings are read with no Exists check, in the order
            ' listed. A setting passed here is therefore expected to hold each of these keys.
            aTemplate.AddData(.Thread("txtSeqNumberShareFilePath").DataValue("Text"), "txtSeqNumberShareFilePath")
            aTemplate.AddData(.Thread("chkSeqNumberShare").DataValue("Checked"), "chkSeqNumberShare")
            aTemplate.AddData(.Thread("txtSeqNumberLength").DataValue("Text"), "txtSeqNumberLength")
            aTemplate.AddData(.Thread("chkSeqNumberZeroPadding").DataValue("Checked"), "chkSeqNumberZeroPadding")
            aTemplate.AddData(.Thread("txtSeqNumberLimit").DataValue("Text"), "txtSeqNumberLimit")
            aTemplate.AddData(.Thread("txtSeqNumberInit").DataValue("Text"), "txtSeqNumberInit")
            aTemplate.AddData(.Thread("txtSeqNumberStep").DataValue("Text"), "txtSeqNumberStep")
            aTemplate.AddData(.Thread("txtSeqNumber").DataValue("Text"), "txtSeqNumber")
            ' The day and month fields for every reset mode are copied whichever mode is selected,
            ' so unused fields are added too.
            aTemplate.AddData(.Thread("txtSeqNumberResetDesignationInDay").DataValue("Text"), "txtSeqNumberResetDesignationInDay")
            aTemplate.AddData(.Thread("txtSeqNumberResetMonthInDay").DataValue("Text"), "txtSeqNumberResetMonthInDay")
            aTemplate.AddData(.Thread("cboSeqNumberResetYearInMonth").DataValue("Text"), "cboSeqNumberResetYearInMonth")
            ' Four radio buttons choose the reset mode. Each one's Checked value is added under
            ' its own key, so no single entry names the active mode.
            aTemplate.AddData(.Thread("rdoSeqNumberDesignation").DataValue("Checked"), "rdoSeqNumberDesignation")
            aTemplate.AddData(.Thread("rdoSeqNumberResetDay").DataValue("Checked"), "rdoSeqNumberResetDay")
            aTemplate.AddData(.Thread("rdoSeqNumberResetMonth").DataValue("Checked"), "rdoSeqNumberResetMonth")
            aTemplate.AddData(.Thread("rdoSeqNumberResetYear").DataValue("Checked"), "rdoSeqNumberResetYear")
            ' The last reset day is copied along with the configuration fields, next to
            ' txtSeqNumber.
            aTemplate.AddData(.Thread("txtSeqNumberLastResetDay").DataValue("Text"), "txtSeqNumberLastResetDay")
        End With
    End Sub

    ' =========================================================================
    '     データベース用リスト
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub DatabaseListProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
    End Sub

    ' =========================================================================
    '     データベース用
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub DatabaseProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' Only two Text values are taken here: the user database path and the table SQL.
            aTemplate.AddData(.Thread("txtDatabaseUserDbPath").DataValue("Text"), "txtDatabaseUserDbPath")
            aTemplate.AddData(.Thread("txtDatabaseDbTableSql").DataValue("Text"), "txtDatabaseDbTableSql")
        End With
    End Sub

    ' =========================================================================
    '     メールサーバー用リスト
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub MailServerListProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
    End Sub

    ' =========================================================================
    '     メールサーバー用
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub MailServerProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The SMTP server settings and the test-message fields are copied in one flat run,
            ' with no optional keys.
            aTemplate.AddData(.Thread("txtMailServerSmtpServer").DataValue("Text"), "txtMailServerSmtpServer")
            aTemplate.AddData(.Thread("txtMailServerSmtpPort").DataValue("Text"), "txtMailServerSmtpPort")
            ' The auth flag, user, password and mode are read independently. The user and password
            ' are therefore added even when chkMailServerSmtpAuth is not checked.
            aTemplate.AddData(.Thread("chkMailServerSmtpAuth").DataValue("Checked"), "chkMailServerSmtpAuth")
            aTemplate.AddData(.Thread("txtMailServerSmtpAuthUser").DataValue("Text"), "txtMailServerSmtpAuthUser")
            aTemplate.AddData(.Thread("txtMailServerSmtpAuthPassword").DataValue("Text"), "txtMailServerSmtpAuthPassword")
            aTemplate.AddData(.Thread("cboMailServerSmtpAuthMode").DataValue("Text"), "cboMailServerSmtpAuthMode")
            aTemplate.AddData(.Thread("cboMailServerSecureType").DataValue("Text"), "cboMailServerSecureType")
            ' The four test-message fields follow the server settings in the template.
            aTemplate.AddData(.Thread("txtMailServerTestTo").DataValue("Text"), "txtMailServerTestTo")
            aTemplate.AddData(.Thread("txtMailServerTestFrom").DataValue("Text"), "txtMailServerTestFrom")
            aTemplate.AddData(.Thread("txtMailServerTestSubject").DataValue("Text"), "txtMailServerTestSubject")
            aTemplate.AddData(.Thread("txtMailServerTestBody").DataValue("Text"), "txtMailServerTestBody")
        End With
    End Sub

    ' =========================================================================
    '     バッチリスト
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub BatchListProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
    End Sub

    ' =========================================================================
    '     フォルダ
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub FolderProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' Two check box values are copied, in this order.
            aTemplate.AddData(.Thread("chkFolderHiddenToolbar").DataValue("Checked"), "chkFolderHiddenToolbar")
            aTemplate.AddData(.Thread("chkFolderHiddenSchedule").DataValue("Checked"), "chkFolderHiddenSchedule")
        End With
    End Sub

    ' =========================================================================
    '     バッチ
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub BatchProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The batch log entries follow the same pattern as the common log entries in HomeProc.
            ' Here, though, there is no Exists guard and no empty-value fallback, so every key is
            ' read from the setting.
            aTemplate.AddData(.Thread("txtBatchDescription").DataValue("Text"), "txtBatchDescription")
            aTemplate.AddData(.Thread("txtBatchErrorProc").DataValue("Text"), "txtBatchErrorProc")
            aTemplate.AddData(.Thread("cboBatchLogAppendType").DataValue("Text"), "cboBatchLogAppendType")
            aTemplate.AddData(.Thread("txtBatchLogCyclicMax").DataValue("Text"), "txtBatchLogCyclicMax")
            ' As in HomeProc, the append and cyclic radio states are kept as two separate entries.
            aTemplate.AddData(.Thread("rdoBatchLogAppend").DataValue("Checked"), "rdoBatchLogAppend")
            aTemplate.AddData(.Thread("rdoBatchLogCyclic").DataValue("Checked"), "rdoBatchLogCyclic")
            aTemplate.AddData(.Thread("txtBatchErrLogFile").DataValue("Text"), "txtBatchErrLogFile")
            aTemplate.AddData(.Thread("txtBatchLogFile").DataValue("Text"), "txtBatchLogFile")
            aTemplate.AddData(.Thread("cboBatchLog").DataValue("Text"), "cboBatchLog")
            aTemplate.AddData(.Thread("cboBatchLogCharSet").DataValue("Text"), "cboBatchLogCharSet")
        End With
    End Sub

    ' =========================================================================
    '     コマンド
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub CommandProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        ' These locals are used only by the environment-variable loop below.
        Dim lDataList As TreeDBClass
        Dim lList As DataClass
        Dim lKey As String

        With aSetting
            ' コマンド
            aTemplate.AddData(.Thread("chkCommandStandardErrorOut").DataValue("Checked"), "chkCommandStandardErrorOut")
            aTemplate.AddData(.Thread("chkCommandStandardOut").DataValue("Checked"), "chkCommandStandardOut")
            aTemplate.AddData(.Thread("txtCommandEnvValName").DataValue("Text"), "txtCommandEnvValName")
            aTemplate.AddData(.Thread("txtCommandEnvValValue").DataValue("Text"), "txtCommandEnvValValue")
            aTemplate.AddData(.Thread("txtCommandParameter").DataValue("Text"), "txtCommandParameter")
            aTemplate.AddData(.Thread("txtCommandExeFile").DataValue("Text"), "txtCommandExeFile")
            aTemplate.AddData(.Thread("chkCommandStandardErrorOutLog").DataValue("Checked"), "chkCommandStandardErrorOutLog")
            aTemplate.AddData(.Thread("chkCommandStandardOutLog").DataValue("Checked"), "chkCommandStandardOutLog")

            ' The environment-variable rows are taken from the subtree at this backslash-separated
            ' path. Each key under it stands for one list-view row.
            lDataList = .ThreadOfPath("\livCommandEnvVar\ListViewItem\")
            With lDataList
                ' One template child is built for each key. When the subtree has no keys, the loop
                ' body never runs and nothing is added under "List". For example, two keys give
                ' two CreateThread("") calls under "List", each receiving a Text and a Value
                ' entry.
                For Each lKey In .Keys
                    ' CreateThread("List") is called again on each pass, and a child with an empty
                    ' name is then created beneath its result for the current row.
                    lList = aTemplate.CreateThread("List").CreateThread("")
                    ' The row's Text is read from the SubItem entry named after the row key
                    ' itself, while its Value comes from the fixed name "Value".
                    lList.AddData(.Thread(lKey).Thread("SubItem").DataValue(lKey), "Text")
                    lList.AddData(.Thread(lKey).Thread("SubItem").DataValue("Value"), "Value")
                Next
            End With
            ' The subtree reference is cleared once the loop is done; the template already holds
            ' the entries added from it.
            lDataList = Nothing
        End With
        Return
    End Sub

    ' =========================================================================
    '     フォルダ作成
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub CreateFolderProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' A single Text value, the folder to create, is copied.
            aTemplate.AddData(.Thread("txtCreateFolderFolder").DataValue("Text"), "txtCreateFolderFolder")
        End With
    End Sub

    ' =========================================================================
    '     PDF変換
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub ConvertPdfProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        ' The PDF settings come in two groups, each guarded by its own marker key. A setting may
        ' hold either group, both or neither, and each group is added only when its marker exists.
        With aSetting
            ' chkConvertPdfDpi marks the first group of eight keys: DPI, page direction and size,
            ' and the target and output file.
            If .Exists("chkConvertPdfDpi") = True Then
                aTemplate.AddData(.Thread("chkConvertPdfDpi").DataValue("Checked"), "chkConvertPdfDpi")
                aTemplate.AddData(.Thread("txtConvertPdfDpi").DataValue("Text"), "txtConvertPdfDpi")
                aTemplate.AddData(.Thread("cboConvertPdfPageDirection").DataValue("Text"), "cboConvertPdfPageDirection")
                aTemplate.AddData(.Thread("cboConvertPdfPageSize").DataValue("Text"), "cboConvertPdfPageSize")
                aTemplate.AddData(.Thread("chkConvertPdfPageSize").DataValue("Checked"), "chkConvertPdfPageSize")
                aTemplate.AddData(.Thread("cboConvertPdfTargetFile").DataValue("Text"), "cboConvertPdfTargetFile")
                aTemplate.AddData(.Thread("txtConvertPdfTargetFile").DataValue("Text"), "txtConvertPdfTargetFile")
                aTemplate.AddData(.Thread("txtConvertPdfOutputFile").DataValue("Text"), "txtConvertPdfOutputFile")
            End If
            If .Exists("txtConvertPdfRename") = True Then
                ' The ConvertPdfVersion entry is added only in this branch, with a fixed literal.
                ' Its presence in the template therefore shows that txtConvertPdfRename was found
                ' in the setting.
                aTemplate.AddData("2.5.0以降", "ConvertPdfVersion")
                ' The second group covers the file-name, overlap and rename options first, then
                ' the anti-aliasing, size, color, DPI, compression and folder settings.
                aTemplate.AddData(.Thread("chkConvertPdfSetFileNameToUserData").DataValue("Checked"), "chkConvertPdfSetFileNameToUserData")
                aTemplate.AddData(.Thread("cboConvertPdfOverlap").DataValue("Text"), "cboConvertPdfOverlap")
                aTemplate.AddData(.Thread("txtConvertPdfRename").DataValue("Text"), "txtConvertPdfRename")
                aTemplate.AddData(.Thread("chkConvertPdfRename").DataValue("Checked"), "chkConvertPdfRename")
                ' The three anti-aliasing flags (path, image and text) are stored as separate
                ' Checked entries.
                aTemplate.AddData(.Thread("chkConvertPdfBeforePdfToImageAntiAliasingPath").DataValue("Checked"), "chkConvertPdfBeforePdfToImageAntiAliasingPath")
                aTemplate.AddData(.Thread("chkConvertPdfBeforePdfToImageAntiAliasingImage").DataValue("Checked"), "chkConvertPdfBeforePdfToImageAntiAliasingImage")
                aTemplate.AddData(.Thread("chkConvertPdfBeforePdfToImageAntiAliasingText").DataValue("Checked"), "chkConvertPdfBeforePdfToImageAntiAliasingText")
                aTemplate.AddData(.Thread("txtConvertPdfSizeFile").DataValue("Text"), "txtConvertPdfSizeFile")
                aTemplate.AddData(.Thread("chkConvertPdfSizeFile").DataValue("Checked"), "chkConvertPdfSizeFile")
                aTemplate.AddData(.Thread("cboConvertPdfSizeSelect").DataValue("Text"), "cboConvertPdfSizeSelect")
                aTemplate.AddData(.Thread("cboConvertPdfSizePattern").DataValue("Text"), "cboConvertPdfSizePattern")
                ' The same combo is read twice. Its Text goes under its own name and its
                ' SelectedValue under a name with a _SelectedValue suffix, so the two values do
                ' not overwrite each other's key in the template.
                aTemplate.AddData(.Thread("cboConvertPdfSizePattern").DataValue("SelectedValue"), "cboConvertPdfSizePattern_SelectedValue")
                aTemplate.AddData(.Thread("cboConvertPdfColorReduction").DataValue("Text"), "cboConvertPdfColorReduction")
                aTemplate.AddData(.Thread("txtConvertPdfDpi").DataValue("Text"), "txtConvertPdfDpi")
                aTemplate.AddData(.Thread("cboConvertPdfDpi").DataValue("Text"), "cboConvertPdfDpi")
                aTemplate.AddData(.Thread("cboConvertPdfCompress").DataValue("Text"), "cboConvertPdfCompress")
                aTemplate.AddData(.Thread("txtConvertPdfToFolder").DataValue("Text"), "txtConvertPdfToFolder")
                aTemplate.AddData(.Thread("txtConvertPdfTargetFile").DataValue("Text"), "txtConvertPdfTargetFile")
                aTemplate.AddData(.Thread("cboConvertPdfTargetFile").DataValue("Text"), "cboConvertPdfTargetFile")
            End If
        End With
    End Sub

    ' =========================================================================
    '     テキストを読込
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub ReadTextProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        Dim lDataList As TreeDBClass
        Dim lList As DataClass
        Dim lKey As String

        With aSetting
            ' This method puts Call before each AddData. In Visual Basic that does not change the
            ' call, so values are added exactly as in the methods above.
            Call aTemplate.AddData(.Thread("txtReadTextInputFile").DataValue("Text"), "txtReadTextInputFile")
            Call aTemplate.AddData(.Thread("cboReadTextFileType").DataValue("Text"), "cboReadTextFileType")
            Call aTemplate.AddData(.Thread("cboReadTextEncoding").DataValue("Text"), "cboReadTextEncoding")
            Call aTemplate.AddData(.Thread("txtReadTextHeaderLine").DataValue("Text"), "txtReadTextHeaderLine")
            Call aTemplate.AddData(.Thread("txtReadTextDataLine").DataValue("Text"), "txtReadTextDataLine")
            ' The file type, encoding, header and data line, and quote handling settings are read
            ' as plain Text values.
            Call aTemplate.AddData(.Thread("cboReadTextQuartProcType").DataValue("Text"), "cboReadTextQuartProcType")
            ' The separator check flag and the separator count are read independently; the count
            ' is added even when the flag is off.
            Call aTemplate.AddData(.Thread("chkReadTextSeparateCheck").DataValue("Checked"), "chkReadTextSeparateCheck")
            Call aTemplate.AddData(.Thread("txtReadTextSeparateCount").DataValue("Text"), "txtReadTextSeparateCount")
            ' The skip item name and skip behavior are copied before the skip rule rows.
            Call aTemplate.AddData(.Thread("txtReadTextSkipItemName").DataValue("Text"), "txtReadTextSkipItemName")
            Call aTemplate.AddData(.Thread("cboReadTextSkipBehavior").DataValue("Text"), "cboReadTextSkipBehavior")

            ' The skip rules come from the list-view subtree at this path, with one key per row.
            lDataList = .ThreadOfPath("\livReadTextSkipList\ListViewItem\")
            With lDataList
                ' Each row adds five entries under its own child of "List". For example, three
                ' rows give fifteen values under three children, and an empty subtree adds none.
                For Each lKey In .Keys
                    lList = aTemplate.CreateThread("List").CreateThread("")
                    ' As in CommandProc, Text is read from the SubItem entry named by the row key,
                    ' while the other four fields use fixed names.
                    Call lList.AddData(.Thread(lKey).Thread("SubItem").DataValue(lKey), "Text")
                    Call lList.AddData(.Thread(lKey).Thread("SubItem").DataValue("ItemType"), "ItemType")
                    Call lList.AddData(.Thread(lKey).Thread("SubItem").DataValue("Sign"), "Sign")
                    Call lList.AddData(.Thread(lKey).Thread("SubItem").DataValue("Value"), "Value")
                    Call lList.AddData(.Thread(lKey).Thread("SubItem").DataValue("Operation"), "Operation")
                Next
            End With
            ' The subtree reference is released after the loop, as in CommandProc.
            lDataList = Nothing
        End With
        Return
    End Sub

    ' =========================================================================
    '     テキストを繰り返す
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub LoopTextProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The reference combo's Text, the error-catch flag and the error procedure text are
            ' always copied.
            Call aTemplate.AddData(.Thread("cboLoopTextReadTextOpenReference").DataValue("Text"), "cboLoopTextReadTextOpenReference")
            Call aTemplate.AddData(.Thread("chkLoopTextErrCatch").DataValue("Checked"), "chkLoopTextErrCatch")
            Call aTemplate.AddData(.Thread("txtLoopTextErrorProc").DataValue("Text"), "txtLoopTextErrorProc")
            ' txtLoopTextUntil is optional and, with no Else, is left out of the template when
            ' absent. LoopRecordProc and LoopProc follow the same pattern.
            If .Exists("txtLoopTextUntil") = True Then
                Call aTemplate.AddData(.Thread("txtLoopTextUntil").DataValue("Text"), "txtLoopTextUntil")
            End If
        End With
    End Sub

    ' =========================================================================
    '     テキストを書込用オープン
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub WriteTextOpenProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The file path and encoding come first, then the write mode, BOM and newline
            ' settings.
            Call aTemplate.AddData(.Thread("txtWriteTextOpenFilePath").DataValue("Text"), "txtWriteTextOpenFilePath")
            Call aTemplate.AddData(.Thread("cboWriteTextOpenEncoding").DataValue("Text"), "cboWriteTextOpenEncoding")
            ' The append and overwrite radio states are both stored, as with the log radios above.
            Call aTemplate.AddData(.Thread("rdoWriteTextOpenWriteModeAppend").DataValue("Checked"), "rdoWriteTextOpenWriteModeAppend")
            Call aTemplate.AddData(.Thread("rdoWriteTextOpenWriteModeOverwrite").DataValue("Checked"), "rdoWriteTextOpenWriteModeOverwrite")
            ' The BOM flag is kept as a Checked value next to the newline choice.
            Call aTemplate.AddData(.Thread("chkWriteTextBom").DataValue("Checked"), "chkWriteTextBom")
            Call aTemplate.AddData(.Thread("cboWriteTextNewLine").DataValue("Text"), "cboWriteTextNewLine")
        End With
        Return
    End Sub

    ' =========================================================================
    '     テキスト書込
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub WriteTextProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' Two Text values are copied: the open-reference combo and the output text.
            Call aTemplate.AddData(.Thread("cboWriteTextOpenReference").DataValue("Text"), "cboWriteTextOpenReference")
            Call aTemplate.AddData(.Thread("txtWriteTextOutputText").DataValue("Text"), "txtWriteTextOutputText")
        End With
        Return
    End Sub

    ' =========================================================================
    '     テキストを書込終了
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub WriteTextCloseProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' Only the open-reference combo's Text is needed for this step.
            Call aTemplate.AddData(.Thread("cboWriteTextCloseOpenReference").DataValue("Text"), "cboWriteTextCloseOpenReference")
        End With
        Return
    End Sub

    ' =========================================================================
    '     SQLを実行
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub ExecuteSqlProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The target database reference and the SQL text are copied as Text, and the result
            ' flag as Checked.
            Call aTemplate.AddData(.Thread("cboExecuteSqlTargetDb").DataValue("Text"), "cboExecuteSqlTargetDb")
            Call aTemplate.AddData(.Thread("txtExecuteSqlSql").DataValue("Text"), "txtExecuteSqlSql")
            Call aTemplate.AddData(.Thread("chkExecuteSqlResultSql").DataValue("Checked"), "chkExecuteSqlResultSql")
        End With
        Return
    End Sub

    ' =========================================================================
    '     レコードを繰り返す
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub LoopRecordProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' This step uses the same layout as LoopTextProc: a reference combo, an error-catch
            ' flag, the error procedure text and an optional until condition.
            Call aTemplate.AddData(.Thread("cboLoopRecordExecuteSqlReference").DataValue("Text"), "cboLoopRecordExecuteSqlReference")
            Call aTemplate.AddData(.Thread("chkLoopRecordErrCatch").DataValue("Checked"), "chkLoopRecordErrCatch")
            Call aTemplate.AddData(.Thread("txtLoopRecordErrorProc").DataValue("Text"), "txtLoopRecordErrorProc")
            ' txtLoopRecordUntil is added only when present; otherwise the template has no such
            ' key.
            If .Exists("txtLoopRecordUntil") = True Then
                Call aTemplate.AddData(.Thread("txtLoopRecordUntil").DataValue("Text"), "txtLoopRecordUntil")
            End If
        End With
    End Sub

    ' =========================================================================
    '     DB接続
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub DbConnectProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The database reference combo and the transaction-start flag are the only two entries
            ' for this step.
            Call aTemplate.AddData(.Thread("cboDbConnectDbReference").DataValue("Text"), "cboDbConnectDbReference")
            Call aTemplate.AddData(.Thread("chkDbConnectTransactionStart").DataValue("Checked"), "chkDbConnectTransactionStart")
        End With
    End Sub

    ' =========================================================================
    '     繰り返し
    ' -------------------------------------------------------------------------
    '     aTemplate  : データテンプレート
    '     aSetting    : 設定データ
    ' =========================================================================
    Private Sub LoopProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' The loop mode and condition are copied first, then the error-handling pair.
            Call aTemplate.AddData(.Thread("cboLoopMode").DataValue("Text"), "cboLoopMode")
            Call aTemplate.AddData(.Thread("txtLoopCondition").DataValue("Text"), "txtLoopCondition")
            Call aTemplate.AddData(.Thread("chkLoopErrCatch").DataValue("Checked"), "chkLoopErrCatch")
            Call aTemplate.AddData(.Thread("txtLoopErrorProc").DataValue("Text"), "txtLoopErrorProc")
            ' Here Exists is tested without "= True". For a Boolean result this takes the same
            ' branch as the other Exists checks, and txtLoopUntil is skipped when absent.
            If .Exists("txtLoopUntil") Then
                Call aTemplate.AddData(.Thread("txtLoopUntil").DataValue("Text"), "txtLoopUntil")
            End If
        End With
    End Sub

End Class
