' Flattens a tree of saved procedure settings into two DataClass structures: a numbered flat list
' of procedure entries and a nested tree of names and icons for display. ReadProcedure walks the
' TreeDBClass depth-first, and for every node thread it creates a flat entry and fills in name,
' subtitle, icon and type. It then dispatches on the node's Tag to a per-type method that copies
' control values from the Tag-named sub-thread into that entry. The counter i is shared by
' reference through the recursion, so numbering runs across all depths in pre-order. The per-type
' methods read "Text", "Checked" or "SelectedValue" from control-named sub-threads and store each
' value under a fixed key.
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Processes one level of the settings tree and recurses for deeper levels. Because i is ByRef
    ''' and is incremented before the recursive call, a parent always gets a lower number than its
    ''' children. For example, starting at 0 with node A (children A1, A2) followed by B, the
    ''' numbering is A=0, A1=1, A2=2, B=3.
    ''' </summary>
    Private Sub ReadProcedure(ByRef i As Integer, template As DataClass, templateTree As DataClass, wkTreeDb As TreeDBClass)
        ' Reassigned for each matching node; after the loop it holds only the last entry created.
        Dim wkProcTree As DataClass = Nothing
        With template
            ' Entries that are not threads, and threads whose ThreadType is not "Node", are
            ' skipped together with everything beneath them.
            For Each key As String In wkTreeDb.Keys
                If wkTreeDb.DataType(key) = TreeDBClass.eDataType.Thread Then
                    If wkTreeDb.Thread(key).DataValue("ThreadType") = "Node" Then
                        Dim wkName As String = wkTreeDb.Thread(key).DataValue("Text")
                        Dim wkTag As String = wkTreeDb.Thread(key).DataValue("Tag")
                        ' Flat entries are always created directly on template, whatever their
                        ' depth, so nested procedures become siblings keyed only by their running
                        ' number.
                        wkProcTree = .CreateThread(CStr(i))
                        wkProcTree.AddData(wkName, "Name")
                        wkProcTree.AddData(GetProcTitleSubText(wkTag), "ProcTitleSubText")
                        wkProcTree.AddData(GetIconText(wkTag), "ProcIcon")
                        ' The raw Tag is kept as ProcType, so handlers shared by several tags
                        ' still leave the original type in the entry.
                        wkProcTree.AddData(wkTag, "ProcType")
                        ' Each handler receives the sub-thread whose key equals the Tag itself. A
                        ' Tag not listed here leaves the entry with only Name, ProcTitleSubText,
                        ' ProcIcon and ProcType.
                        Select Case wkTag
                            Case "HomeType"
                                HomeProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "SequentialNumberListType"
                                SequentialNumberListProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "SequentialNumberType"
                                SequentialNumberProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "DatabaseListType"
                                DatabaseListProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "DatabaseType"
                                DatabaseProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "MailServerListType"
                                MailServerListProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "MailServerType"
                                MailServerProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "BatchListType"
                                BatchListProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "BatchType"
                                BatchProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopFileType"
                                LoopFileProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopTextType"
                                LoopTextProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopRecordType"
                                LoopRecordProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopType"
                                LoopProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopProcessType"
                                LoopProcessProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopXdwPageType"
                                LoopXdwPageProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "LoopXdwAnnotationType"
                                LoopXdwAnnotationProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "CommandType"
                                CommandProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "CreateFolderType"
                                CreateFolderProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ConvertPdfType"
                                ConvertPdfProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "CommentType"
                                CommentProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "MacroType"
                                MacroProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ReadTextType"
                                ReadTextProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "WriteTextOpenType"
                                WriteTextOpenProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "WriteTextType"
                                WriteTextProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "WriteTextCloseType"
                                WriteTextCloseProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ExecuteSqlType"
                                ExecuteSqlProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "DbConnectType"
                                DbConnectProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "IfType"
                                IfProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "SearchFileType"
                                SearchFileProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "SearchProcessType"
                                SearchProcessProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ArchiveType"
                                ArchiveProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "OpenXdwType"
                                OpenXdwProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "CloseXdwType"
                                CloseXdwProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "XdwGetAnnotationType"
                                XdwGetAnnotationProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "FileMoveType"
                                ' FileMoveType and FileCopyType share one handler; the distinction
                                ' between them survives only through the ProcType stored above.
                                FileMoveCopyProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "FileCopyType"
                                FileMoveCopyProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "DeleteFileType"
                                DeleteFileProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "FolderType"
                                FolderProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PasteAnnoTextType"
                                PasteAnnoTextProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PasteAnnoQrType"
                                PasteAnnoQrProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PasteAnnoImageType"
                                PasteAnnoImageProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PasteAnnoRectType"
                                PasteAnnoRectProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PasteAnnoStraightLineType"
                                PasteAnnoStraightLineProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "PrintXdwType"
                                PrintXdwProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ImagingXdwType"
                                ImagingXdwProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "DecodeQrType"
                                DecodeQrProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "OcrType"
                                OcrProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                            Case "ConvertXdwType"
                                ConvertXdwProc(wkProcTree, wkTreeDb.Thread(key).Thread(wkTag))
                        End Select
                        ' Incremented before recursing so the children below are numbered after
                        ' this node.
                        i += 1

                        ' The display tree is built in parallel. It holds just the name and icon,
                        ' and children are nested under a "ProcListTree" thread instead of being
                        ' flattened.
                        Dim wkProcTree2 As DataClass = templateTree.CreateThread("")
                        wkProcTree2.AddData(wkName, "Name")
                        wkProcTree2.AddData(GetIconText(wkTag), "IconType")
                        ' Recursion keeps the same flat template but moves the tree parent down
                        ' one level. It passes the whole node thread so that node threads nested
                        ' inside it are found by the same loop.
                        ReadProcedure(i, template, wkProcTree2.CreateThread("ProcListTree"), wkTreeDb.Thread(key))
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Copies the file-loop settings. Some keys are renamed without the control prefix (for example
    ''' "LoopFileGroup"), while others keep the control name, so readers of the template must use
    ''' these exact keys.
    ''' </summary>
    Private Sub LoopFileProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            '対象ファイルの指定
            aTemplate.AddData(.Thread("cboLoopTarget").DataValue("Text"), "cboLoopTarget")

            ''ファイルのグループ化
            aTemplate.AddData(.Thread("cboLoopFileGroup").DataValue("Text"), "LoopFileGroup")

            ''グル−プのソート順
            aTemplate.AddData(.Thread("cboLoopFileGroupSortOrder").DataValue("Text"), "LoopFileGroupSortOrder")

            ''ファイルのソート
            aTemplate.AddData(.Thread("chkLoopFileSort").DataValue("Checked"), "LoopFileSort")

            '並び順の対象となる項目
            aTemplate.AddData(.Thread("cboLoopFileSortTarget").DataValue("Text"), "LoopFileSortTarget")

            '並び順の種類
            aTemplate.AddData(.Thread("cboLoopFileSortOrder").DataValue("Text"), "LoopFileSortOrder")

            ' The stop condition and error-handling values are copied as stored. The Checked value
            ' is kept beside the error procedure text, so a reader must check it before using that
            ' text.
            aTemplate.AddData(.Thread("txtLoopFileUntil").DataValue("Text"), "LoopFileUntil")
            aTemplate.AddData(.Thread("chkLoopFileErrCatch").DataValue("Checked"), "chkLoopFileErrCatch")
            aTemplate.AddData(.Thread("txtLoopFileErrorProc").DataValue("Text"), "txtLoopFileErrorProc")

            'ユーザー定義属性のクリア
            If .Exists("chkLoopFileClearUserData") Then
                aTemplate.AddData(.Thread("chkLoopFileClearUserData").DataValue("Checked"), "chkLoopFileClearUserData")
                aTemplate.AddData(.Thread("txtLoopFileUserDataNotCleared").DataValue("Text"), "txtLoopFileUserDataNotCleared")
            Else
                ' Settings saved without the user-data options still produce both keys, defaulting
                ' to "False" and an empty list, so readers never find them missing.
                aTemplate.AddData("False", "chkLoopFileClearUserData")
                aTemplate.AddData("", "txtLoopFileUserDataNotCleared")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Copies the options for opening a document, converting the stored open mode into its display
    ''' label.
    ''' </summary>
    Private Sub OpenXdwProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("txtOpenXdwInputFile").DataValue("Text"), "txtOpenXdwInputFile")
            ' Only the two known internal values are mapped to labels. Any other SelectedValue,
            ' including an empty one, adds no cboOpenXdwOpenMode key to the template.
            Select Case .Thread("cboOpenXdwOpenMode").DataValue("SelectedValue")
                Case "ReadOnly"
                    aTemplate.AddData("読み込み専用", "cboOpenXdwOpenMode")
                Case "ReadWrite"
                    aTemplate.AddData("読み書き可能", "cboOpenXdwOpenMode")
            End Select
            aTemplate.AddData(.Thread("chkOpenXdwExtract").DataValue("Checked"), "chkOpenXdwExtract")
            ' Binder size and colour are copied as text regardless of the extract checkbox; the
            ' checkbox state is stored separately above.
            aTemplate.AddData(.Thread("cboOpenXdwOpenBinderSize").DataValue("Text"), "cboOpenXdwOpenBinderSize")
            aTemplate.AddData(.Thread("cboOpenXdwOpenBinderColor").DataValue("Text"), "cboOpenXdwOpenBinderColor")
        End With
    End Sub

    ''' <summary>
    ''' Copies three combo texts, each under its own control name, with no conversion.
    ''' </summary>
    Private Sub CloseXdwProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("cboCloseXdwOpenReference").DataValue("Text"), "cboCloseXdwOpenReference")
            aTemplate.AddData(.Thread("cboCloseXdwSaveFile").DataValue("Text"), "cboCloseXdwSaveFile")
            aTemplate.AddData(.Thread("cboCloseXdwPositionToAddBinder").DataValue("Text"), "cboCloseXdwPositionToAddBinder")
        End With
    End Sub

    ''' <summary>
    ''' Copies the page-loop settings under the control names. As in the file loop, the error
    ''' procedure text is stored even when error catching is unchecked.
    ''' </summary>
    Private Sub LoopXdwPageProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("cboLoopXdwPageOpenReference").DataValue("Text"), "cboLoopXdwPageOpenReference")
            aTemplate.AddData(.Thread("cboLoopXdwPageDirection").DataValue("Text"), "cboLoopXdwPageDirection")
            aTemplate.AddData(.Thread("txtLoopXdwPageUntil").DataValue("Text"), "txtLoopXdwPageUntil")
            aTemplate.AddData(.Thread("chkLoopXdwPageErrCatch").DataValue("Checked"), "chkLoopXdwPageErrCatch")
            aTemplate.AddData(.Thread("txtLoopXdwPageErrorProc").DataValue("Text"), "txtLoopXdwPageErrorProc")
        End With
    End Sub

    ''' <summary>
    ''' Copies every QR decoding setting unchanged. Range coordinates, search string and split data
    ''' are stored whether or not their checkboxes are ticked, so the Checked values decide later
    ''' whether they apply.
    ''' </summary>
    Private Sub DecodeQrProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("cboDecodeQrOpenReference").DataValue("Text"), "cboDecodeQrOpenReference")
            aTemplate.AddData(.Thread("txtDecodeQrPage").DataValue("Text"), "txtDecodeQrPage")
            ' The key keeps the control's spelling "Maximun", and any reader must match it
            ' exactly.
            aTemplate.AddData(.Thread("txtDecodeQrMaximunDetection").DataValue("Text"), "txtDecodeQrMaximunDetection")
            aTemplate.AddData(.Thread("txtDecodeQrResolution").DataValue("Text"), "txtDecodeQrResolution")
            aTemplate.AddData(.Thread("cboDecodeCharSet").DataValue("Text"), "cboDecodeCharSet")
            aTemplate.AddData(.Thread("chkDecodeQrRange").DataValue("Checked"), "chkDecodeQrRange")
            aTemplate.AddData(.Thread("txtDecodeQrRangeStartX").DataValue("Text"), "txtDecodeQrRangeStartX")
            aTemplate.AddData(.Thread("txtDecodeQrRangeEndX").DataValue("Text"), "txtDecodeQrRangeEndX")
            aTemplate.AddData(.Thread("txtDecodeQrRangeStartY").DataValue("Text"), "txtDecodeQrRangeStartY")
            aTemplate.AddData(.Thread("txtDecodeQrRangeEndY").DataValue("Text"), "txtDecodeQrRangeEndY")
            aTemplate.AddData(.Thread("chkDecodeQrSearchString").DataValue("Checked"), "chkDecodeQrSearchString")
            aTemplate.AddData(.Thread("txtDecodeQrSearchString").DataValue("Text"), "txtDecodeQrSearchString")
            aTemplate.AddData(.Thread("chkDecodeQrSplitMark").DataValue("Checked"), "chkDecodeQrSplitMark")
            aTemplate.AddData(.Thread("txtDecodeQrSplitData").DataValue("Text"), "txtDecodeQrSplitData")
        End With
    End Sub

    ''' <summary>
    ''' Stores the comment under the shortened key "CommentText" rather than the control name.
    ''' </summary>
    Private Sub CommentProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("txtCommentText").DataValue("Text"), "CommentText")
        End With
    End Sub

    ''' <summary>
    ''' Stores the macro source text under "MacroSource"; the text is copied as-is, with no parsing
    ''' at this point.
    ''' </summary>
    Private Sub MacroProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("txtMacroSource").DataValue("Text"), "MacroSource")
        End With
    End Sub

    ''' <summary>
    ''' Both radio states and both inputs are stored, whichever mode is selected. A reader picks the
    ''' error-count or condition branch from which radio value is "True".
    ''' </summary>
    Private Sub IfProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("rdoIfError").DataValue("Checked"), "rdoIfError")
            aTemplate.AddData(.Thread("rdoIfCondition").DataValue("Checked"), "rdoIfCondition")
            aTemplate.AddData(.Thread("cboIfErrorCount").DataValue("Text"), "cboIfErrorCount")
            aTemplate.AddData(.Thread("txtIfCondition").DataValue("Text"), "txtIfCondition")
        End With
    End Sub

End Class
