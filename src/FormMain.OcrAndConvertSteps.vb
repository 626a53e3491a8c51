' Copies saved screen settings from a TreeDBClass tree into a DataClass template, and maps process
' type names to short display labels. Each copy routine reads one settings entry per control,
' taking its "Text" value for text boxes and combo boxes or its "Checked" value for check boxes
' and radio buttons, and stores it in the template under the same control name. OcrProc also
' copies the rows of a list view into a nested "List" thread. ConvertXdwProc fills in fixed
' defaults for entries the settings tree may not contain.
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' Fills aTemplate with the OCR settings held in aSetting, using each control's name as the key
    ''' on both sides. Values are passed through as returned by DataValue, with no parsing or range
    ''' checks, so page numbers, rectangle coordinates and regular expressions reach the template
    ''' exactly as stored.
    ''' </summary>
    Private Sub OcrProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            ' Every entry read in this block is looked up directly with Thread, with no Exists
            ' check, so the OCR settings tree is expected to contain each of these control names.
            aTemplate.AddData(.Thread("cboOcrOpenReference").DataValue("Text"), "cboOcrOpenReference")
            aTemplate.AddData(.Thread("rdoOcrRegexp").DataValue("Checked"), "rdoOcrRegexp")
            aTemplate.AddData(.Thread("rdoOcrTag").DataValue("Checked"), "rdoOcrTag")
            aTemplate.AddData(.Thread("txtOcrPage").DataValue("Text"), "txtOcrPage")
            aTemplate.AddData(.Thread("txtOcrEndTag").DataValue("Text"), "txtOcrEndTag")
            aTemplate.AddData(.Thread("txtOcrStartTag").DataValue("Text"), "txtOcrStartTag")
            aTemplate.AddData(.Thread("txtOcrRegexp").DataValue("Text"), "txtOcrRegexp")
            aTemplate.AddData(.Thread("chkOcrGlobalMatch").DataValue("Checked"), "chkOcrGlobalMatch")
            aTemplate.AddData(.Thread("chkOcrTextExtraction").DataValue("Checked"), "chkOcrTextExtraction")
            aTemplate.AddData(.Thread("cboOcrForm").DataValue("Text"), "cboOcrForm")
            aTemplate.AddData(.Thread("cboOcrPriorityV9").DataValue("Text"), "cboOcrPriorityV9")
            aTemplate.AddData(.Thread("cboOcrPriorityV7").DataValue("Text"), "cboOcrPriorityV7")
            aTemplate.AddData(.Thread("cboOcrColumn").DataValue("Text"), "cboOcrColumn")
            aTemplate.AddData(.Thread("cboOcrNoiseReduction").DataValue("Text"), "cboOcrNoiseReduction")
            aTemplate.AddData(.Thread("cboOcrAutoDeskew").DataValue("Text"), "cboOcrAutoDeskew")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Japanese").DataValue("Checked"), "chkOcrLanguagesV9Japanese")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9English").DataValue("Checked"), "chkOcrLanguagesV9English")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9SimplifiedChinese").DataValue("Checked"), "chkOcrLanguagesV9SimplifiedChinese")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9TraditionalChinese").DataValue("Checked"), "chkOcrLanguagesV9TraditionalChinese")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Thai").DataValue("Checked"), "chkOcrLanguagesV9Thai")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Korean").DataValue("Checked"), "chkOcrLanguagesV9Korean")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Vietnamese").DataValue("Checked"), "chkOcrLanguagesV9Vietnamese")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Indonesian").DataValue("Checked"), "chkOcrLanguagesV9Indonesian")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Malay").DataValue("Checked"), "chkOcrLanguagesV9Malay")
            aTemplate.AddData(.Thread("chkOcrLanguagesV9Tagalog").DataValue("Checked"), "chkOcrLanguagesV9Tagalog")
            aTemplate.AddData(.Thread("cboOcrLanguageV7").DataValue("Text"), "cboOcrLanguageV7")
            aTemplate.AddData(.Thread("txtOcrAreaRectsHeight").DataValue("Text"), "txtOcrAreaRectsHeight")
            aTemplate.AddData(.Thread("txtOcrAreaRectsWidth").DataValue("Text"), "txtOcrAreaRectsWidth")
            aTemplate.AddData(.Thread("txtOcrAreaRectsY").DataValue("Text"), "txtOcrAreaRectsY")
            aTemplate.AddData(.Thread("txtOcrAreaRectsX").DataValue("Text"), "txtOcrAreaRectsX")
            aTemplate.AddData(.Thread("cboOcrHalfSizeChar").DataValue("Text"), "cboOcrHalfSizeChar")
            aTemplate.AddData(.Thread("cboOcrInsertSpaceCharacter").DataValue("Text"), "cboOcrInsertSpaceCharacter")
            aTemplate.AddData(.Thread("cboOcrEngineLevel").DataValue("Text"), "cboOcrEngineLevel")
            aTemplate.AddData(.Thread("chkOcrSplitMark").DataValue("Checked"), "chkOcrSplitMark")
            aTemplate.AddData(.Thread("txtOcrSplitData").DataValue("Text"), "txtOcrSplitData")
            aTemplate.AddData(.Thread("cboOcrLanguageMixedRateV7").DataValue("Text"), "cboOcrLanguageMixedRateV7")
            ' The area rectangles are stored as list view items under this path, one child per
            ' item, and each item's values sit under its "SubItem" thread.
            With .ThreadOfPath("\livOcrAreaRectsList\ListViewItem\")
                ' For example, with two stored items, two unnamed threads are created under
                ' "List", each with Text, Y, Width and Height entries.
                For Each lKey In .Keys
                    ' Each item gets its own thread, created with an empty name under "List".
                    Dim lItem As DataClass = aTemplate.CreateThread("List").CreateThread("")
                    ' The "Text" entry is read from the SubItem using the item's own key as the
                    ' value name, while Y, Width and Height use fixed names.
                    lItem.AddData(.Thread(lKey).Thread("SubItem").DataValue(lKey), "Text")
                    lItem.AddData(.Thread(lKey).Thread("SubItem").DataValue("Y"), "Y")
                    lItem.AddData(.Thread(lKey).Thread("SubItem").DataValue("Width"), "Width")
                    lItem.AddData(.Thread(lKey).Thread("SubItem").DataValue("Height"), "Height")
                Next
            End With
        End With
    End Sub

    ''' <summary>
    ''' Fills aTemplate with the conversion settings held in aSetting. Unlike OcrProc, some entries
    ''' are optional, and for these the template gets a default value instead of a read. This means
    ''' every key below is always written to the template, whether or not the settings tree has it.
    ''' </summary>
    Private Sub ConvertXdwProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)
        With aSetting
            aTemplate.AddData(.Thread("cboConvertXdwTargetFile").DataValue("Text"), "cboConvertXdwTargetFile")
            aTemplate.AddData(.Thread("txtConvertXdwTargetFile").DataValue("Text"), "txtConvertXdwTargetFile")
            aTemplate.AddData(.Thread("chkConvertXdwAutoRotation").DataValue("Checked"), "chkConvertXdwAutoRotation")
            aTemplate.AddData(.Thread("txtConvertXdwSizeFile").DataValue("Text"), "txtConvertXdwSizeFile")
            aTemplate.AddData(.Thread("chkConvertXdwSizeFile").DataValue("Checked"), "chkConvertXdwSizeFile")
            aTemplate.AddData(.Thread("cboConvertXdwSizeSelect").DataValue("Text"), "cboConvertXdwSizeSelect")
            aTemplate.AddData(.Thread("cboConvertXdwSizePattern").DataValue("Text"), "cboConvertXdwSizePattern")
            aTemplate.AddData(.Thread("cboConvertXdwCompress").DataValue("Text"), "cboConvertXdwCompress")
            aTemplate.AddData(.Thread("cboConvertXdwOverlap").DataValue("Text"), "cboConvertXdwOverlap")
            aTemplate.AddData(.Thread("txtConvertXdwRename").DataValue("Text"), "txtConvertXdwRename")
            aTemplate.AddData(.Thread("chkConvertXdwRename").DataValue("Checked"), "chkConvertXdwRename")
            aTemplate.AddData(.Thread("txtConvertXdwToFolder").DataValue("Text"), "txtConvertXdwToFolder")
            ' When the settings tree has no entry for this check box, the template gets "False",
            ' so code reading the template always finds this key.
            If .Exists("chkConvertXdwSetFileNameToUserData") Then
                aTemplate.AddData(.Thread("chkConvertXdwSetFileNameToUserData").DataValue("Checked"), "chkConvertXdwSetFileNameToUserData")
            Else
                aTemplate.AddData("False", "chkConvertXdwSetFileNameToUserData")
            End If
            ' The image-before-conversion options are grouped: only the check box's presence is
            ' tested, and its DPI text box is read on the assumption that it exists whenever the
            ' check box does.
            If .Exists("chkConvertXdwBeforePdfToImage") Then
                aTemplate.AddData(.Thread("chkConvertXdwBeforePdfToImage").DataValue("Checked"), "chkConvertXdwBeforePdfToImage")
                aTemplate.AddData(.Thread("txtConvertXdwBeforePdfToImageDpi").DataValue("Text"), "txtConvertXdwBeforePdfToImageDpi")
                ' Only the Text anti-aliasing entry is tested; the Path and Image entries are read
                ' on the basis of that one check.
                If .Exists("chkConvertXdwBeforePdfToImageAntiAliasingText") Then
                    aTemplate.AddData(.Thread("chkConvertXdwBeforePdfToImageAntiAliasingText").DataValue("Checked"), "chkConvertXdwBeforePdfToImageAntiAliasingText")
                    aTemplate.AddData(.Thread("chkConvertXdwBeforePdfToImageAntiAliasingPath").DataValue("Checked"), "chkConvertXdwBeforePdfToImageAntiAliasingPath")
                    aTemplate.AddData(.Thread("chkConvertXdwBeforePdfToImageAntiAliasingImage").DataValue("Checked"), "chkConvertXdwBeforePdfToImageAntiAliasingImage")
                Else
                    ' Without stored anti-aliasing entries, all three flags default to "False"
                    ' while the check box and DPI values above keep their stored values.
                    aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingText")
                    aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingPath")
                    aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingImage")
                End If
            Else
                ' Without the whole group, the check box and all three anti-aliasing flags become
                ' "False" and the DPI becomes an empty string, so the template still gets all five
                ' keys.
                aTemplate.AddData("False", "chkConvertXdwBeforePdfToImage")
                aTemplate.AddData("", "txtConvertXdwBeforePdfToImageDpi")
                aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingText")
                aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingPath")
                aTemplate.AddData("False", "chkConvertXdwBeforePdfToImageAntiAliasingImage")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns the short Japanese label shown for a process type name. Matching is an exact,
    ''' case-sensitive string comparison on aProcType.
    ''' </summary>
    Private Function GetIconText(ByVal aProcType As String) As String
        Select Case aProcType
            Case "HomeType"
                Return "ホーム"
            ' List types and their single-item types share one label, and the same pairing is used
            ' for the database, mail server and batch cases below.
            Case "SequentialNumberListType",
                  "SequentialNumberType"
                Return "連番"
            Case "DatabaseListType",
                  "DatabaseType"
                Return "DB"
            Case "MailServerListType",
                  "MailServerType"
                Return "メール"
            Case "BatchListType",
                  "BatchType"
                Return "設定"
            ' All seven loop variants return the same label, so the label alone does not tell them
            ' apart.
            Case "LoopFileType",
                  "LoopTextType",
                  "LoopRecordType",
                  "LoopType",
                  "LoopProcessType",
                  "LoopXdwPageType",
                  "LoopXdwAnnotationType"
                Return "繰り返し"
            Case "CommandType"
                Return "コマンド実行"
            Case "CreateFolderType"
                Return "フォルダ作成"
            Case "ConvertPdfType"
                Return "PDF"
            Case "CommentType"
                Return "コメント"
            Case "MacroType"
                Return "マクロ"
            Case "ReadTextType"
                Return "テキスト読み込み"
            Case "WriteTextOpenType",
                  "WriteTextType",
                  "WriteTextCloseType"
                Return "テキスト書き込み"
            Case "ExecuteSqlType"
                Return "SQL"
            ' DbConnectType returns the same "DB" label as DatabaseListType and DatabaseType.
            Case "DbConnectType"
                Return "DB"
            Case "IfType",
                  "IfThenType",
                  "IfElseType"
                Return "条件分岐"
            Case "SearchFileType"
                Return "ファイル検索"
            Case "SearchProcessType"
                Return "プロセス検索"
            Case "ArchiveType"
                Return "アーカイブ"
            ' Opening and closing share one label.
            Case "OpenXdwType",
                  "CloseXdwType"
                Return "XDW"
            Case "XdwGetAnnotationType"
                Return "アノテーション読み取り"
            Case "FileMoveType"
                Return "ファイル移動"
            Case "FileCopyType"
                Return "ファイルコピー"
            Case "DeleteFileType"
                Return "ファイル削除"
            Case "FolderType"
                Return "フォルダ"
            Case "PasteAnnoTextType"
                Return "テキスト貼り付け"
            Case "PasteAnnoQrType"
                Return "QR"
            Case "PasteAnnoImageType"
                Return "画像貼り付け"
            Case "PasteAnnoRectType"
                Return "矩形貼り付け"
            Case "PasteAnnoStraightLineType"
                Return "直線貼り付け"
            Case "PrintXdwType"
                Return "再DocuWorks"
            Case "ImagingXdwType"
                Return "イメージDocuWorks"
            Case "DecodeQrType"
                Return "QR読み取り"
            Case "OcrType"
                Return "OCR"
            Case "ConvertXdwType"
                Return "DocuWorks変換"
            ' Any name not listed, including Nothing and an empty string, gives an empty label
            ' rather than an error, so a new process type shows no text until a case is added
            ' here.
            Case Else
                Return ""
        End Select
    End Function
End Class
