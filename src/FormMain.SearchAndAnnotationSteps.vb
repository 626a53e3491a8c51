' Copies the saved settings of individual workflow steps into a template data tree, with one
' method per kind of step. Each method reads values from aSetting by control name, taking the
' "Text" value for text and combo boxes and the "Checked" value for check boxes, and adds each
' value to aTemplate under that same control name. List views are flattened into repeated entries
' created under a "List" child of the template, one per stored list item. A few keys are guarded
' by Exists, so settings that lack them add nothing for those keys. The methods share no fields,
' and each one only adds data to the template it is given.
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps the file-search step: seven single values first, then one template entry per row of the
    ''' folder list. None of these reads is guarded by Exists, so the settings are expected to
    ''' contain every named control.
    ''' </summary>
    Private Sub SearchFileProc(aTemplate As DataClass, aSetting As TreeDBClass)

        ' Inside this With, .Thread reads from aSetting while aTemplate is named explicitly, so
        ' each line copies one setting into the template under the identical key.
        With aSetting
            aTemplate.AddData(.Thread("txtSearchFileFolder").DataValue("Text"), "txtSearchFileFolder")
            aTemplate.AddData(.Thread("txtSearchFileFileName").DataValue("Text"), "txtSearchFileFileName")
            ' Check box values are read from "Checked" rather than "Text"; the value is passed to
            ' AddData as returned, with no conversion here.
            aTemplate.AddData(.Thread("chkSearchFileUnderFolder").DataValue("Checked"), "chkSearchFileUnderFolder")
            aTemplate.AddData(.Thread("chkSearchFileOpenCheck").DataValue("Checked"), "chkSearchFileOpenCheck")
            aTemplate.AddData(.Thread("txtSearchFileOpenCheckTime").DataValue("Text"), "txtSearchFileOpenCheckTime")
            aTemplate.AddData(.Thread("chkSearchFileSizeCheck").DataValue("Checked"), "chkSearchFileSizeCheck")
            aTemplate.AddData(.Thread("txtSearchFileSizeCheckTime").DataValue("Text"), "txtSearchFileSizeCheckTime")

            ' The list view is stored as one child per item under ListViewItem; iterating .Keys
            ' visits each stored item once, so a list with no items adds no "List" entries at all.
            With .ThreadOfPath("\livSearchFileFolderList\ListViewItem\")
                For Each I As String In .Keys
                    ' A child named "" is created under "List" for each item, and that item's
                    ' values are written into it rather than into the template root.
                    Dim ListItem As DataClass = aTemplate.CreateThread("List").CreateThread("")
                    ' The item's display text sits in its SubItem thread under the item's own key,
                    ' so it is read with DataValue(I) and renamed to "Text"; e.g. for item key
                    ' "Item1" the text comes from SubItem.DataValue("Item1") and lands under
                    ' "Text" in the new list entry.
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue(I), "Text")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("File"), "File")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("UnderFolder"), "UnderFolder")
                Next
            End With

        End With

    End Sub

    ''' <summary>
    ''' Copies the process-search conditions and derives one extra key, "対象", whose wording depends
    ''' on which conditions were filled in.
    ''' </summary>
    Private Sub SearchProcessProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboProsessModuleCompareMode").DataValue("Text"), "cboProsessModuleCompareMode")
            aTemplate.AddData(.Thread("txtProsessModuleCondition").DataValue("Text"), "txtProsessModuleCondition")
            aTemplate.AddData(.Thread("cboProsessTitleCompareMode").DataValue("Text"), "cboProsessTitleCompareMode")
            aTemplate.AddData(.Thread("txtProsessTitleCondition").DataValue("Text"), "txtProsessTitleCondition")
            aTemplate.AddData(.Thread("cboProsessCondition").DataValue("Text"), "cboProsessCondition")
            ' The module and title conditions must both be non-empty to get "以下の条件で". For example,
            ' module "notepad" with an empty title gives "全ての", the same result as leaving both
            ' empty. cboProsessCondition plays no part in this choice.
            If .Thread("txtProsessModuleCondition").DataValue("Text") <> "" AndAlso .Thread("txtProsessTitleCondition").DataValue("Text") <> "" Then
                aTemplate.AddData("以下の条件で", "対象")
            Else
                aTemplate.AddData("全ての", "対象")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies the process-loop settings: the search reference, the error-catch flag and the error
    ''' procedure text, plus an optional until value.
    ''' </summary>
    Private Sub LoopProcessProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboLoopProcessProcessSearchReference").DataValue("Text"), "cboLoopProcessProcessSearchReference")
            aTemplate.AddData(.Thread("chkLoopProcessErrCatch").DataValue("Checked"), "chkLoopProcessErrCatch")
            aTemplate.AddData(.Thread("txtLoopProcessErrorProc").DataValue("Text"), "txtLoopProcessErrorProc")
            ' txtLoopProcessUntil may be absent from stored settings; in that case no such key is
            ' added, rather than an empty one.
            If .Exists("txtLoopProcessUntil") Then
                aTemplate.AddData(.Thread("txtLoopProcessUntil").DataValue("Text"), "txtLoopProcessUntil")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies the archive step's target, save and logging options, then one list entry per archive
    ''' target row.
    ''' </summary>
    Private Sub ArchiveProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("txtArchiveTargetFile").DataValue("Text"), "txtArchiveTargetFile")
            aTemplate.AddData(.Thread("txtArchiveTargetFolder").DataValue("Text"), "txtArchiveTargetFolder")
            aTemplate.AddData(.Thread("chkArchiveTargetLowerFolder").DataValue("Checked"), "chkArchiveTargetLowerFolder")
            aTemplate.AddData(.Thread("txtArchiveSaveFile").DataValue("Text"), "txtArchiveSaveFile")
            aTemplate.AddData(.Thread("chkArchiveFileWriteLog").DataValue("Checked"), "chkArchiveFileWriteLog")
            aTemplate.AddData(.Thread("chkArchiveEmptyFolder").DataValue("Checked"), "chkArchiveEmptyFolder")

            ' The encryption choice and the password are copied as text values like every other
            ' field; nothing here checks that one accompanies the other.
            aTemplate.AddData(.Thread("cboArchiveEncryption").DataValue("Text"), "cboArchiveEncryption")
            aTemplate.AddData(.Thread("txtArchivePassword").DataValue("Text"), "txtArchivePassword")

            ' Uses the same list flattening as the folder list in SearchFileProc, with a fourth
            ' per-item value, "WithOutFile".
            With .ThreadOfPath("\livArchiveTarget\ListViewItem\")
                For Each I As String In .Keys
                    Dim ListItem As DataClass = aTemplate.CreateThread("List").CreateThread("")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue(I), "Text")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("File"), "File")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("UnderFolder"), "UnderFolder")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("WithOutFile"), "WithOutFile")
                Next
            End With

        End With

    End Sub

    ''' <summary>
    ''' Copies the annotation-retrieval step: source reference, page and type, a single
    ''' attribute/sign/value/operation group, split-mark options and four check boxes, then the list
    ''' rows.
    ''' </summary>
    Private Sub XdwGetAnnotationProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboXdwGetAnnotationOpenReference").DataValue("Text"), "cboXdwGetAnnotationOpenReference")
            aTemplate.AddData(.Thread("txtXdwGetAnnotationPage").DataValue("Text"), "txtXdwGetAnnotationPage")
            aTemplate.AddData(.Thread("cboXdwGetAnnotationType").DataValue("Text"), "cboXdwGetAnnotationType")

            ' The enabling check box is copied alongside the attribute, sign, value and operation;
            ' those four values are still copied when it is unchecked.
            aTemplate.AddData(.Thread("chkXdwGetAnnotationSignEnabled").DataValue("Checked"), "chkXdwGetAnnotationSignEnabled")
            aTemplate.AddData(.Thread("cboXdwGetAnnotationAttribute").DataValue("Text"), "cboXdwGetAnnotationAttribute")
            aTemplate.AddData(.Thread("cboXdwGetAnnotationSign").DataValue("Text"), "cboXdwGetAnnotationSign")
            aTemplate.AddData(.Thread("txtXdwGetAnnotationValue").DataValue("Text"), "txtXdwGetAnnotationValue")
            aTemplate.AddData(.Thread("cboXdwGetAnnotationOperation").DataValue("Text"), "cboXdwGetAnnotationOperation")

            ' The split-mark flag and its data text are copied independently, so the data is kept
            ' even when the flag is off.
            aTemplate.AddData(.Thread("chkXdwGetAnnotationSplitMark").DataValue("Checked"), "chkXdwGetAnnotationSplitMark")
            aTemplate.AddData(.Thread("txtXdwGetAnnotationSplitData").DataValue("Text"), "txtXdwGetAnnotationSplitData")

            aTemplate.AddData(.Thread("chkXdwGetAnnotationPage").DataValue("Checked"), "chkXdwGetAnnotationPage")
            aTemplate.AddData(.Thread("chkXdwGetAnnotationFusen").DataValue("Checked"), "chkXdwGetAnnotationFusen")
            aTemplate.AddData(.Thread("chkXdwGetAnnotationGroup").DataValue("Checked"), "chkXdwGetAnnotationGroup")
            aTemplate.AddData(.Thread("chkXdwGetAnnotationCustom").DataValue("Checked"), "chkXdwGetAnnotationCustom")

            ' Rows of this list carry Sign, Value and Operation instead of the file flags used by
            ' the other lists. They are flattened the same way: one "List" child per item, with
            ' its text read under the item's own key.
            With .ThreadOfPath("\livXdwGetAnnotationList\ListViewItem\")
                For Each I As String In .Keys
                    Dim ListItem As DataClass = aTemplate.CreateThread("List").CreateThread("")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue(I), "Text")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("Sign"), "Sign")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("Value"), "Value")
                    ListItem.AddData(.Thread(I).Thread("SubItem").DataValue("Operation"), "Operation")
                Next
            End With

        End With

    End Sub

    ''' <summary>
    ''' Copies the annotation-loop settings: reference, direction, error-catch flag and error
    ''' procedure, plus an optional until value.
    ''' </summary>
    Private Sub LoopXdwAnnotationProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboLoopXdwAnnotationAnnotationReference").DataValue("Text"), "cboLoopXdwAnnotationAnnotationReference")
            aTemplate.AddData(.Thread("cboLoopXdwAnnotationDirection").DataValue("Text"), "cboLoopXdwAnnotationDirection")
            aTemplate.AddData(.Thread("chkLoopXdwAnnotationErrCatch").DataValue("Checked"), "chkLoopXdwAnnotationErrCatch")
            aTemplate.AddData(.Thread("txtLoopXdwAnnotationErrorProc").DataValue("Text"), "txtLoopXdwAnnotationErrorProc")
            ' This optional key is handled like txtLoopProcessUntil: absent in the settings means
            ' absent in the template.
            If .Exists("txtLoopXdwAnnotationUntil") Then
                aTemplate.AddData(.Thread("txtLoopXdwAnnotationUntil").DataValue("Text"), "txtLoopXdwAnnotationUntil")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies the single input-file setting of the delete step.
    ''' </summary>
    Private Sub DeleteFileProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("txtDeleteFileInputFile").DataValue("Text"), "txtDeleteFileInputFile")
        End With

    End Sub

    ''' <summary>
    ''' Copies the text-annotation step: format, colours, placement, margins, spacing, orientation
    ''' and wrapping, then the font rows. Only chkPasteAnnoTextFontDisp and the font block are
    ''' guarded; every other key is read unconditionally.
    ''' </summary>
    Private Sub PasteAnnoTextProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboPasteAnnoTextOpenReference").DataValue("Text"), "cboPasteAnnoTextOpenReference")
            aTemplate.AddData(.Thread("txtPasteAnnoTextPage").DataValue("Text"), "txtPasteAnnoTextPage")
            aTemplate.AddData(.Thread("txtPasteAnnoTextFormat").DataValue("Text"), "txtPasteAnnoTextFormat")
            ' chkPasteAnnoTextFontDisp may be missing from stored settings; when it is, the
            ' template simply lacks that key.
            If .Exists("chkPasteAnnoTextFontDisp") Then
                aTemplate.AddData(.Thread("chkPasteAnnoTextFontDisp").DataValue("Checked"), "chkPasteAnnoTextFontDisp")
            End If
            aTemplate.AddData(.Thread("cboPasteAnnoTextBackColor").DataValue("Text"), "cboPasteAnnoTextBackColor")
            aTemplate.AddData(.Thread("cboPasteAnnoTextForeColor").DataValue("Text"), "cboPasteAnnoTextForeColor")

            aTemplate.AddData(.Thread("chkPasteAnnoTextHold").DataValue("Checked"), "chkPasteAnnoTextHold")
            aTemplate.AddData(.Thread("chkPasteAnnoTextInside").DataValue("Checked"), "chkPasteAnnoTextInside")
            aTemplate.AddData(.Thread("cboPasteAnnoTextBasePoint").DataValue("Text"), "cboPasteAnnoTextBasePoint")
            aTemplate.AddData(.Thread("txtPasteAnnoTextY").DataValue("Text"), "txtPasteAnnoTextY")
            aTemplate.AddData(.Thread("txtPasteAnnoTextX").DataValue("Text"), "txtPasteAnnoTextX")
            aTemplate.AddData(.Thread("txtPasteAnnoTextLeftMargin").DataValue("Text"), "txtPasteAnnoTextLeftMargin")
            aTemplate.AddData(.Thread("txtPasteAnnoTextBottomMargin").DataValue("Text"), "txtPasteAnnoTextBottomMargin")
            aTemplate.AddData(.Thread("txtPasteAnnoTextRightMargin").DataValue("Text"), "txtPasteAnnoTextRightMargin")
            aTemplate.AddData(.Thread("txtPasteAnnoTextTopMargin").DataValue("Text"), "txtPasteAnnoTextTopMargin")
            aTemplate.AddData(.Thread("txtPasteAnnoTextSpacing").DataValue("Text"), "txtPasteAnnoTextSpacing")
            aTemplate.AddData(.Thread("txtPasteAnnoTextLineSpace").DataValue("Text"), "txtPasteAnnoTextLineSpace")
            aTemplate.AddData(.Thread("txtPasteAnnoTextOrientation").DataValue("Text"), "txtPasteAnnoTextOrientation")
            aTemplate.AddData(.Thread("cboPasteAnnoTextDirection").DataValue("Text"), "cboPasteAnnoTextDirection")

            ' The wrap height and width are copied whether or not chkPasteAnnoTextWordWrap or the
            ' auto-height flag is checked.
            aTemplate.AddData(.Thread("chkPasteAnnoTextWordWrapAutoHeight").DataValue("Checked"), "chkPasteAnnoTextWordWrapAutoHeight")
            aTemplate.AddData(.Thread("txtPasteAnnoTextWordWrapHeight").DataValue("Text"), "txtPasteAnnoTextWordWrapHeight")
            aTemplate.AddData(.Thread("txtPasteAnnoTextWordWrapWidth").DataValue("Text"), "txtPasteAnnoTextWordWrapWidth")
            aTemplate.AddData(.Thread("chkPasteAnnoTextWordWrap").DataValue("Checked"), "chkPasteAnnoTextWordWrap")

            '★ フォント情報

            With .ThreadOfPath("\livPasteAnnoTextFont\ListViewItem")
                ' Only the font-name row is checked for presence. Once it exists, the other six
                ' rows (size, bold, italic, strikeout, underline, character set) are read without
                ' checks, so the settings are expected to hold either all seven rows or none.
                If .Exists("フォント名") Then
                    ' Font values are stored per row under SubItem "Value" and are written to the
                    ' template root under the row names, not under a "List" child, so a template
                    ' gets at most one set of font keys.
                    aTemplate.AddData(.ThreadOfPath("\フォント名\SubItem\").DataValue("Value"), "フォント名")
                    aTemplate.AddData(.ThreadOfPath("\フォントサイズ\SubItem\").DataValue("Value"), "フォントサイズ")
                    aTemplate.AddData(.ThreadOfPath("\太字\SubItem\").DataValue("Value"), "太字")
                    aTemplate.AddData(.ThreadOfPath("\斜体\SubItem\").DataValue("Value"), "斜体")
                    aTemplate.AddData(.ThreadOfPath("\取り消し線\SubItem\").DataValue("Value"), "取り消し線")
                    aTemplate.AddData(.ThreadOfPath("\下線\SubItem\").DataValue("Value"), "下線")
                    aTemplate.AddData(.ThreadOfPath("\文字セット\SubItem\").DataValue("Value"), "文字セット")
                End If
            End With

        End With

    End Sub

    ''' <summary>
    ''' Copies the QR-code annotation step; all twelve settings are read unconditionally, with no
    ''' optional keys.
    ''' </summary>
    Private Sub PasteAnnoQrProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboPasteAnnoQrOpenReference").DataValue("Text"), "cboPasteAnnoQrOpenReference")
            aTemplate.AddData(.Thread("txtPasteAnnoQrPage").DataValue("Text"), "txtPasteAnnoQrPage")
            aTemplate.AddData(.Thread("txtPasteAnnoQrText").DataValue("Text"), "txtPasteAnnoQrText")
            aTemplate.AddData(.Thread("txtPasteAnnoQrX").DataValue("Text"), "txtPasteAnnoQrX")
            aTemplate.AddData(.Thread("txtPasteAnnoQrY").DataValue("Text"), "txtPasteAnnoQrY")
            aTemplate.AddData(.Thread("txtPasteAnnoQrCellSize").DataValue("Text"), "txtPasteAnnoQrCellSize")
            aTemplate.AddData(.Thread("cboPasteAnnoQrLevel").DataValue("Text"), "cboPasteAnnoQrLevel")
            aTemplate.AddData(.Thread("txtPasteAnnoQrMargin").DataValue("Text"), "txtPasteAnnoQrMargin")

            aTemplate.AddData(.Thread("txtPasteAnnoQrDpi").DataValue("Text"), "txtPasteAnnoQrDpi")

            aTemplate.AddData(.Thread("cboPasteAnnoQrBasePoint").DataValue("Text"), "cboPasteAnnoQrBasePoint")
            aTemplate.AddData(.Thread("chkPasteAnnoQrHold").DataValue("Checked"), "chkPasteAnnoQrHold")
            aTemplate.AddData(.Thread("chkPasteAnnoQrInside").DataValue("Checked"), "chkPasteAnnoQrInside")
        End With

    End Sub

    ''' <summary>
    ''' Copies the image annotation step: reference, page, file, position, base point and
    ''' hold/inside flags, followed by an optional group of size and DPI settings.
    ''' </summary>
    Private Sub PasteAnnoImageProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboPasteAnnoImageOpenReference").DataValue("Text"), "cboPasteAnnoImageOpenReference")
            aTemplate.AddData(.Thread("txtPasteAnnoImagePage").DataValue("Text"), "txtPasteAnnoImagePage")
            aTemplate.AddData(.Thread("txtPasteAnnoImageFile").DataValue("Text"), "txtPasteAnnoImageFile")
            aTemplate.AddData(.Thread("txtPasteAnnoImageX").DataValue("Text"), "txtPasteAnnoImageX")
            aTemplate.AddData(.Thread("txtPasteAnnoImageY").DataValue("Text"), "txtPasteAnnoImageY")
            aTemplate.AddData(.Thread("cboPasteAnnoImageBasePoint").DataValue("Text"), "cboPasteAnnoImageBasePoint")
            aTemplate.AddData(.Thread("chkPasteAnnoImageHold").DataValue("Checked"), "chkPasteAnnoImageHold")
            aTemplate.AddData(.Thread("chkPasteAnnoImageInside").DataValue("Checked"), "chkPasteAnnoImageInside")

            ' Height serves as the marker for a group of four. When it exists, Width, Dpi and
            ' DpiHandling are read too, without their own checks; when it does not, none of the
            ' four is added.
            If .Exists("txtPasteAnnoImageHeight") Then
                aTemplate.AddData(.Thread("txtPasteAnnoImageHeight").DataValue("Text"), "txtPasteAnnoImageHeight")
                aTemplate.AddData(.Thread("txtPasteAnnoImageWidth").DataValue("Text"), "txtPasteAnnoImageWidth")
                aTemplate.AddData(.Thread("txtPasteAnnoImageDpi").DataValue("Text"), "txtPasteAnnoImageDpi")
                aTemplate.AddData(.Thread("cboPasteAnnoImageDpiHandling").DataValue("Text"), "cboPasteAnnoImageDpiHandling")
            End If
        End With

    End Sub

    ''' <summary>
    ''' Copies the rectangle annotation step; the border and fill colours and widths are copied
    ''' regardless of whether chkPasteAnnoRectBorder or chkPasteAnnoRectFill is checked.
    ''' </summary>
    Private Sub PasteAnnoRectProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboPasteAnnoRectOpenReference").DataValue("Text"), "cboPasteAnnoRectOpenReference")
            aTemplate.AddData(.Thread("txtPasteAnnoRectPage").DataValue("Text"), "txtPasteAnnoRectPage")
            aTemplate.AddData(.Thread("txtPasteAnnoRectX").DataValue("Text"), "txtPasteAnnoRectX")
            aTemplate.AddData(.Thread("txtPasteAnnoRectY").DataValue("Text"), "txtPasteAnnoRectY")
            aTemplate.AddData(.Thread("cboPasteAnnoRectBasePoint").DataValue("Text"), "cboPasteAnnoRectBasePoint")
            aTemplate.AddData(.Thread("chkPasteAnnoRectHold").DataValue("Checked"), "chkPasteAnnoRectHold")
            aTemplate.AddData(.Thread("chkPasteAnnoRectInside").DataValue("Checked"), "chkPasteAnnoRectInside")
            aTemplate.AddData(.Thread("txtPasteAnnoRectWidth").DataValue("Text"), "txtPasteAnnoRectWidth")
            aTemplate.AddData(.Thread("txtPasteAnnoRectHeight").DataValue("Text"), "txtPasteAnnoRectHeight")
            aTemplate.AddData(.Thread("chkPasteAnnoRectBorder").DataValue("Checked"), "chkPasteAnnoRectBorder")
            aTemplate.AddData(.Thread("cboPasteAnnoRectBorderColor").DataValue("Text"), "cboPasteAnnoRectBorderColor")
            aTemplate.AddData(.Thread("txtPasteAnnoRectBorderWidth").DataValue("Text"), "txtPasteAnnoRectBorderWidth")
            aTemplate.AddData(.Thread("chkPasteAnnoRectFill").DataValue("Checked"), "chkPasteAnnoRectFill")
            aTemplate.AddData(.Thread("cboPasteAnnoRectFillColor").DataValue("Text"), "cboPasteAnnoRectFillColor")
            aTemplate.AddData(.Thread("chkPasteAnnoRectFillTransparent").DataValue("Checked"), "chkPasteAnnoRectFillTransparent")
        End With

    End Sub

    ''' <summary>
    ''' Copies the straight-line annotation step: position and base point, the horizontal and
    ''' vertical vectors, line width, type and colour, transparency, and the arrowhead settings, all
    ''' read unconditionally.
    ''' </summary>
    Private Sub PasteAnnoStraightLineProc(aTemplate As DataClass, aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineOpenReference").DataValue("Text"), "cboPasteAnnoStraightLineOpenReference")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLinePage").DataValue("Text"), "txtPasteAnnoStraightLinePage")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLineX").DataValue("Text"), "txtPasteAnnoStraightLineX")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLineY").DataValue("Text"), "txtPasteAnnoStraightLineY")
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineBasePoint").DataValue("Text"), "cboPasteAnnoStraightLineBasePoint")
            aTemplate.AddData(.Thread("chkPasteAnnoStraightLineHold").DataValue("Checked"), "chkPasteAnnoStraightLineHold")
            aTemplate.AddData(.Thread("chkPasteAnnoStraightLineInside").DataValue("Checked"), "chkPasteAnnoStraightLineInside")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLineHorVec").DataValue("Text"), "txtPasteAnnoStraightLineHorVec")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLineVerVec").DataValue("Text"), "txtPasteAnnoStraightLineVerVec")
            aTemplate.AddData(.Thread("txtPasteAnnoStraightLineBorderWidth").DataValue("Text"), "txtPasteAnnoStraightLineBorderWidth")
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineBorderType").DataValue("Text"), "cboPasteAnnoStraightLineBorderType")
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineBorderColor").DataValue("Text"), "cboPasteAnnoStraightLineBorderColor")
            aTemplate.AddData(.Thread("chkPasteAnnoStraightLineBorderTransparent").DataValue("Checked"), "chkPasteAnnoStraightLineBorderTransparent")
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineArrowheadType").DataValue("Text"), "cboPasteAnnoStraightLineArrowheadType")
            aTemplate.AddData(.Thread("cboPasteAnnoStraightLineArrowheadStyle").DataValue("Text"), "cboPasteAnnoStraightLineArrowheadStyle")
        End With

    End Sub

    ''' <summary>
    ''' Copies the single input-file setting of the print step.
    ''' </summary>
    Private Sub PrintXdwProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("txtPrintXdwInputFile").DataValue("Text"), "txtPrintXdwInputFile")
        End With

    End Sub

    ''' <summary>
    ''' Copies the imaging step. Two parallel sets of colour, DPI and DPI-type settings are copied,
    ''' one suffixed ForImageXdw and one ForAppXdw, each to its own key.
    ''' </summary>
    Private Sub ImagingXdwProc(ByVal aTemplate As DataClass, ByVal aSetting As TreeDBClass)

        With aSetting
            aTemplate.AddData(.Thread("txtImagingXdwInputFile").DataValue("Text"), "txtImagingXdwInputFile")
            aTemplate.AddData(.Thread("cboImagingXdwColorForImageXdw").DataValue("Text"), "cboImagingXdwColorForImageXdw")
            aTemplate.AddData(.Thread("txtImagingXdwDpiForImageXdw").DataValue("Text"), "txtImagingXdwDpiForImageXdw")
            aTemplate.AddData(.Thread("cboImagingXdwColorForAppXdw").DataValue("Text"), "cboImagingXdwColorForAppXdw")
            aTemplate.AddData(.Thread("txtImagingXdwDpiForAppXdw").DataValue("Text"), "txtImagingXdwDpiForAppXdw")
            aTemplate.AddData(.Thread("cboImagingXdwDpiTypeForAppXdw").DataValue("Text"), "cboImagingXdwDpiTypeForAppXdw")
            aTemplate.AddData(.Thread("cboImagingXdwDpiTypeForImageXdw").DataValue("Text"), "cboImagingXdwDpiTypeForImageXdw")
        End With

    End Sub

End Class
