' Renders an HTML template by walking the tokens of a StringTokenizerOfHtmlTemplateClass and
' writing text, item values and control-tag results into a stack of StringBuilders. Element
' dispatches on the current token. Loop, if and block tags move the tokenizer's Index to repeat or
' skip token ranges. Attribute tokens collect in mAttribute for the next tag that reads them, and
' item tokens are resolved against Data or HashData through EventItem, FilterProc and GetItem.
' EventCon evaluates a condition and leaves one True or False on a stack, which the caller pops at
' once. Data should be filled before Entry is called, because values are read as each token is
' met, while HashData is also added to during the run by hashdata tags.
Imports System.Text.RegularExpressions

Namespace BelvoRo.VB
Public Class ParseOfHtmlTemplateClass
    Private mStringTokenizer As StringTokenizerOfHtmlTemplateClass
    ''' <summary>
    ''' The token being handled. Only Entry and MoveNext assign it, so after Element changes the
    ''' tokenizer's Index it still holds the old token until the next MoveNext.
    ''' </summary>
    Private mToken As StringTokenizerOfHtmlTemplateClass.Token
    Private mData As DataClass
    Private mHashData As DataClass
    ''' <summary>
    ''' Highest pass number a loop may run. With the default of 10000, pass 10001 is evaluated as
    ''' False and the loop ends.
    ''' </summary>
    Private mLoopLimiter As Integer = 10000

    ''' <summary>
    ''' Data path for each open loop pass or refblock, read by #PATH_CURRENT. Condition loops push
    ''' an empty entry so that pushes and pops stay paired.
    ''' </summary>
    Private mStLoopPath As Stack
    ''' <summary>
    ''' Text of attribute values being built. An item inside a value appends its result here.
    ''' </summary>
    Private mStAttributeValue As Stack
    ''' <summary>
    ''' LoopStackData for each open loop and refblock; its counts feed #LC and #LS.
    ''' </summary>
    Private mStLoopStack As Stack
    ''' <summary>
    ''' Block name mapped to the tokenizer position just after its start tag. Only the first
    ''' definition of a name is kept.
    ''' </summary>
    Private mBlockStartIndex As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Tokenizer positions to return to when a block reached through a refblock ends.
    ''' </summary>
    Private mStRefBlockEndIndex As Stack
    ''' <summary>
    ''' Output buffers. Each loop start pushes one, each loop end merges the top into the one below,
    ''' and all that remain are written out in order at the end.
    ''' </summary>
    Private mStTotalString As Stack(Of System.Text.StringBuilder)
    Private mStCondition As Stack
    ''' <summary>
    ''' Text of items being read. Nesting lets an inner item's result become part of the enclosing
    ''' item's key.
    ''' </summary>
    Private mStItemString As Stack

    Private mAttributeKey As String
    Private mAttribute As DataClass

    Public Property StringTokenizer As StringTokenizerOfHtmlTemplateClass
        Get
            Return mStringTokenizer
        End Get
        Set(ByVal value As StringTokenizerOfHtmlTemplateClass)
            mStringTokenizer = value
        End Set
    End Property

    ''' <summary>
    ''' Values read by items without an H suffix, by @ paths, and by the each and current
    ''' attributes.
    ''' </summary>
    Public Property Data As DataClass
        Get
            Return mData
        End Get
        Set(ByVal value As DataClass)
            mData = value
        End Set
    End Property

    ''' <summary>
    ''' Values read by the $HTH, $INH and $__H suffixes and by the #LS choices.
    ''' </summary>
    Public Property HashData As DataClass
        Get
            Return mHashData
        End Get
        Set(ByVal value As DataClass)
            mHashData = value
        End Set
    End Property

    Public Property LoopLimiter As Integer
        Get
            Return mLoopLimiter
        End Get
        Set(ByVal value As Integer)
            mLoopLimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Per-level loop state. count starts at 1 and rises at each LOOP_END, and condition is the
    ''' expression evaluated on each pass. startIndex is the start point of the tag that opened the
    ''' level; it is used both to rewind and to tell a repeat pass from a new loop.
    ''' </summary>
    Private Class LoopStackData
        Public condition As String
        Public count As Integer
        Public startIndex As Integer
    End Class

    ''' <summary>
    ''' Selects whether GetItem reads a plain key or an @ path.
    ''' </summary>
    Private Enum FilterProcDataType
        Item
        Path
    End Enum

    ''' <summary>
    ''' Creates empty data stores and pushes the first output buffer, so text before any loop has
    ''' somewhere to go.
    ''' </summary>
    Public Sub New(ByVal vStringTokens As StringTokenizerOfHtmlTemplateClass)
        mStringTokenizer = vStringTokens
        mData = New DataClass
        mHashData = New DataClass
        mStTotalString = New Stack(Of System.Text.StringBuilder)
        mStCondition = New Stack
        mStItemString = New Stack
        mStAttributeValue = New Stack
        mStLoopPath = New Stack
        mStLoopStack = New Stack
        mStRefBlockEndIndex = New Stack
        mBlockStartIndex = New Dictionary(Of String, Integer)

        mAttribute = New DataClass
        mStTotalString.Push(New System.Text.StringBuilder())

    End Sub

    ''' <summary>
    ''' Renders into a StringWriter and returns the collected text.
    ''' </summary>
    Public Function Entry() As String
        Using vWriter As New System.IO.StringWriter
            Entry(vWriter)
            Return vWriter.ToString
        End Using
    End Function

    Public Sub Entry(ByVal vWriter As System.IO.TextWriter)
        Try
            ' The first MoveNext primes mToken. Each pass of the loop handles one token and then
            ' advances, while Element may move Index to repeat or skip ranges.
            mStringTokenizer.MoveNext()
            mToken = mStringTokenizer.Current
            While Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eEOF) = False
                Element()
                MoveNext()
            End While
            FlushStackTo(vWriter)
        Catch ex As Exception
            ' Any failure is rethrown as one exception whose message also carries the original
            ' message and stack trace.
            Throw New Exception("実行エラー" & " (" & ex.Message & ")" & ex.StackTrace & vbCrLf)
        End Try
    End Sub
    Private Sub FlushStackTo(ByVal vWriter As System.IO.TextWriter)
        ' Stack.ToArray lists the top first, so the loop runs backwards and writes the oldest
        ' buffer first, which keeps document order.
        Dim arr As System.Text.StringBuilder() = mStTotalString.ToArray
        For i As Integer = arr.Length - 1 To 0 Step -1
            WriteBuilder(vWriter, arr(i))
        Next
    End Sub
    Private Sub WriteBuilder(ByVal vWriter As System.IO.TextWriter, ByVal vSb As System.Text.StringBuilder)
        If vSb Is Nothing OrElse vSb.Length = 0 Then Return

        Dim total As Integer = vSb.Length
        Dim pos As Integer = 0
        While pos < total
            ' Copying in slices of at most 65536 chars avoids turning the whole buffer into one
            ' string.
            Dim chunk As Integer = Math.Min(65536, total - pos)
            vWriter.Write(vSb.ToString(pos, chunk))
            pos += chunk
        End While
    End Sub

    ''' <summary>
    ''' Uses the same slicing as WriteBuilder, but appends into dest instead of a writer.
    ''' </summary>
    Private Sub AppendBuilder(ByVal dest As System.Text.StringBuilder, ByVal src As System.Text.StringBuilder)
        If src Is Nothing OrElse src.Length = 0 Then Return

        Dim total As Integer = src.Length
        Dim pos As Integer = 0
        While pos < total
            Dim chunk As Integer = Math.Min(65536, total - pos)
            dest.Append(src.ToString(pos, chunk))
            pos += chunk
        End While
    End Sub

    ''' <summary>
    ''' Handles the current token and returns, after which Entry advances. Branches that change the
    ''' tokenizer's Index rely on that following MoveNext to read from the new position.
    ''' </summary>
    Private Sub Element()
        If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eBLOCK_START_BOTTOM) = True Then
            '  同じblock名があると、そのブロックを飛ばして指定ブロックを上書きする
            If Not mAttribute.Exists("name") Then Throw New Exception(GetErrorString("blockタグにname属性がありません。"))
            ' EndPoint is stored so that a later refblock jump resumes with the first token inside
            ' the block.
            If mAttribute.Exists("name") AndAlso Not mBlockStartIndex.ContainsKey(mAttribute.DataValue("name")) Then mBlockStartIndex.Add(mAttribute.DataValue("name"), mToken.EndPoint)
            mAttribute.Clear()
            ' Outside a refblock, the definition is not rendered. Tokens are skipped up to the
            ' first BLOCK_END, with no counting of nested blocks, and Entry's MoveNext then steps
            ' past it. Inside a refblock, the body is rendered in place.
            If mStRefBlockEndIndex.Count = 0 Then
                While Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eEOF) = False
                    If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eBLOCK_END) = True Then Exit While
                    MoveNext()
                End While
            End If
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eBLOCK_END) = True Then
            ' Only a block entered through a refblock has a return point. These steps undo the
            ' path, return index and loop entry pushed there, and Index goes back to the end of
            ' the refblock tag.
            If mStRefBlockEndIndex.Count > 0 Then
                mStLoopPath.Pop()
                mStringTokenizer.Index = mStRefBlockEndIndex.Pop
                mStLoopStack.Pop()
            End If
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eREFBLOCK_BOTTOM) = True Then
            If Not mAttribute.Exists("ref") Then Throw New Exception(GetErrorString("refblockタグにref属性がありません。"))
            If Not mAttribute.Exists("current") Then Throw New Exception(GetErrorString("refblockタグにcurrent属性がありません。"))
            If Not (mBlockStartIndex.ContainsKey(mAttribute.DataValue("ref"))) Then Throw New Exception(GetErrorString("refblockタグのref属性で指定されたblockタグ(name=" & Chr(34) & mAttribute.DataValue("ref") & Chr(34) & ")が未定義です。"))
            ' When the current path is absent, the refblock outputs nothing. Otherwise it acts as
            ' a one-pass loop level: the path becomes #PATH_CURRENT inside the block, and #LC
            ' reports count 1 for it.
            If mData.ExistsOfPath(FileSystemClass.AddYen(mAttribute.DataValue("current"))) Then
                mStLoopPath.Push(FileSystemClass.DelYen(mAttribute.DataValue("current")))
                mStRefBlockEndIndex.Push(mToken.EndPoint)
                mStringTokenizer.Index = mBlockStartIndex(mAttribute.DataValue("ref"))
                Dim lStackData As LoopStackData = New LoopStackData
                lStackData.startIndex = mToken.StartPoint
                lStackData.count = 1
                mStLoopStack.Push(lStackData)
            End If
            mAttribute.Clear()
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eLOOP_START_TOP) = True Then
            ' A rewind from LOOP_END reads this same start tag again. An equal startIndex marks a
            ' repeat pass, so the count is kept instead of a new level being opened.
            If mStLoopStack.Count > 0 Then
                If CType(mStLoopStack.Peek, LoopStackData).startIndex <> mToken.StartPoint Then
                    Dim lStackData As LoopStackData = New LoopStackData
                    lStackData.startIndex = mToken.StartPoint
                    lStackData.count = 1
                    mStLoopStack.Push(lStackData)
                End If
            Else
                Dim lStackData As LoopStackData = New LoopStackData
                lStackData.startIndex = mToken.StartPoint
                lStackData.count = 1
                mStLoopStack.Push(lStackData)
            End If
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eLOOP_START_BOTTOM) = True Then
            '  条件式がtrueなら、条件構文をfalseになるまで繰り返す。
            '  条件式がfalseなら、endまでスキップする。
            If Not mAttribute.Exists("condition") AndAlso Not mAttribute.Exists("each") Then Throw New Exception(GetErrorString("LOOPタグにcondition又はeach属性がありません。"))
            If mAttribute.Exists("condition") Then
                CType(mStLoopStack.Peek, LoopStackData).condition = mAttribute.DataValue("condition")
                mStLoopPath.Push("")
            ElseIf mAttribute.Exists("each") Then
                If mData.ExistsOfPath(FileSystemClass.AddYen(mAttribute.DataValue("each"))) Then
                    ' Example: a thread of 3 entries gives condition 3, 2 and 1 on passes 1 to 3,
                    ' each True, and 0 on pass 4, which is False and ends the loop.
                    Dim lPassCount As Integer = CType(mStLoopStack.Peek, LoopStackData).count
                    CType(mStLoopStack.Peek, LoopStackData).condition = mData.ThreadOfPath(mAttribute.DataValue("each")).Count + 1 - lPassCount
                    ' Every pass pushes one path, the last pass an empty one, which LOOP_END or the
                    ' skip below pops.
                    If mData.ThreadOfPath(mAttribute.DataValue("each")).Count >= lPassCount Then
                        mStLoopPath.Push(FileSystemClass.DelYen(mData.ThreadOfPath(mAttribute.DataValue("each")).ThreadOfNumber(lPassCount).GetPathOfKey("")))
                    Else
                        mStLoopPath.Push("")
                    End If
                Else
                    ' A missing each path runs zero passes. The message pushed as its path is
                    ' popped again by the skip below.
                    CType(mStLoopStack.Peek, LoopStackData).condition = CStr(0)
                    mStLoopPath.Push("""" & mAttribute.DataValue("each") & """はデータに存在しません。")
                End If
            End If
            mAttribute.Clear()

            If CType(mStLoopStack.Peek, LoopStackData).count > mLoopLimiter Then
                ConditionPush("False")
            Else
                EventCon(CType(mStLoopStack.Peek, LoopStackData).condition)
            End If
            If ConditionPop() = "False" Then
                Dim blockStack As Stack = New Stack
                While Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eEOF) = False
                    If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eLOOP_START_TOP) Then
                        blockStack.Push("")
                    End If
                    If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eLOOP_END) Then
                        If blockStack.Count > 0 Then
                            blockStack.Pop()
                        Else
                            ' The loop's own entry and this pass's path are dropped here because
                            ' the LOOP_END branch will not see this end tag.
                            mStLoopStack.Pop()
                            mStLoopPath.Pop()
                            Exit While
                        End If
                    End If
                    MoveNext()
                End While
            End If
            ' A fresh buffer takes the text that follows, and the next LOOP_END merges it into the
            ' buffer below.
            mStTotalString.Push(New System.Text.StringBuilder())
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eLOOP_END) = True Then
            ' Ends a pass. The pass's buffer is merged down and a new one pushed, and Index is set
            ' one below the loop's start point. The start tag is then read again and the condition
            ' evaluated with the higher count.
            CType(mStLoopStack.Peek, LoopStackData).count += 1

            Dim lSb As System.Text.StringBuilder = mStTotalString.Pop
            AppendBuilder(mStTotalString.Peek(), lSb)
            mStTotalString.Push(New System.Text.StringBuilder())
            mStringTokenizer.Index = CType(mStLoopStack.Peek, LoopStackData).startIndex - 1

            ' Pops the path this pass pushed at the loop start.
            mStLoopPath.Pop()

        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eIF_START_TOP) Then
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eIF_START_BOTTOM) Then
            If Not mAttribute.Exists("condition") Then Throw New Exception(GetErrorString("IFタグにcondition属性がありません。"))
            '  条件式がtrueなら、endまでを構文とする。
            '  条件式がfalseなら、endを飛ばして次のタグへ移る。
            Dim str As String = mAttribute.DataValue("condition")
            mAttribute.Clear()
            EventCon(str)

            ' Anything but "True" skips to the matching end tag; nested IF starts are counted.
            If ConditionPop() <> "True" Then
                Dim blockStack As Stack = New Stack
                While Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eEOF) = False
                    If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eIF_START_TOP) Then
                        blockStack.Push("")
                    End If
                    If Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eIF_END) = True Then
                        If blockStack.Count > 0 Then
                            blockStack.Pop()
                        Else
                            Exit While
                        End If
                    End If
                    MoveNext()
                End While
            End If
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eIF_END) Then

        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eATTRIBUTE_KEY) Then
            ' A value may arrive as several value tokens and item results, so it is built on
            ' mStAttributeValue until ATTRIBUTE_END stores it under the last key seen.
            mAttributeKey = mToken.Str
            mStAttributeValue.Push("")
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eATTRIBUTE_VALUE) Then
            mStAttributeValue.Push(mStAttributeValue.Pop & mToken.Str)
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eATTRIBUTE_END) Then
            mAttribute.AddData(mStAttributeValue.Pop, mAttributeKey)
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eHASHDATA_TOP) Then
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eHASHDATA_BOTTOM) Then
            EventHashData()
            mAttribute.Clear()
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eITEM_START) Then
            mStItemString.Push("")
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eITEM_IN) Then
            mStItemString.Push(mStItemString.Pop & mToken.Str)
        ElseIf Match(StringTokenizerOfHtmlTemplateClass.TokenDef.eITEM_END) Then
            ' The resolved value goes to the innermost open context: first an enclosing item, then
            ' an attribute value being built, then the output.
            Dim str As String = EventItem(mStItemString.Pop)
            If mStItemString.Count > 0 Then
                mStItemString.Push(mStItemString.Pop & str)
            ElseIf mStAttributeValue.Count > 0 Then
                mStAttributeValue.Push(mStAttributeValue.Pop & str)
            Else
                mStTotalString.Peek().Append(str)
            End If
        Else
            If mStTotalString.Count > 0 Then
                mStTotalString.Peek().Append(mToken.Str)
            Else
                '  フッタ部分などはここに来る。
                Dim lSb As New System.Text.StringBuilder
                lSb.Append(mToken.Str)
                mStTotalString.Push(lSb)
            End If
        End If
        '  ESCAPEはそのまま残す
    End Sub
    ''' <summary>
    ''' Maps an item's text to output. A leading # selects loop counters, alternating choices or the
    ''' current path, and a leading @ reads by path. Anything else is a key, with an optional $
    ''' suffix that FilterProc handles.
    ''' </summary>
    Private Function EventItem(ByVal vString As String) As String
        Dim lString As String = vString
        Select Case Left(lString, 1)
            Case "#"
                Select Case lString.Split("_"c)(0)
                    Case "#LC"
                        Dim countOfT As String = lString.Split("_"c)(1)
                        If IsNumeric(countOfT) Then
                            '  何世代上去っているか指定するのならばぬく。
                            Dim clipLevel As Integer = mStLoopStack.Count - CDbl(countOfT)
                            Dim wkStack As New Stack()
                            For i As Integer = 0 To clipLevel - 1
                                wkStack.Push(mStLoopStack.Pop)
                            Next
                            lString = CType(mStLoopStack.Peek, LoopStackData).count
                            While wkStack.Count > 0
                                mStLoopStack.Push(wkStack.Pop)
                            End While
                            '  現世代のループカウントを取得
                            Return lString
                        ElseIf countOfT = "CURRENT" Then
                            ' #LC_CURRENT reads the innermost level; any other suffix returns the
                            ' item text unchanged.
                            lString = CType(mStLoopStack.Peek, LoopStackData).count
                        End If
                        Return lString
                    Case "#LS"
                        Dim countOfT As String = CommonLibClass.GetStringWithRegEx(lString, "#LS_(\d+)", RegexOptions.None)
                        If IsNumeric(countOfT) Then
                            '  何世代上去っているか指定するのならばぬく。
                            Dim clipLevel As Integer = mStLoopStack.Count - CDbl(countOfT)
                            Dim wkStack As New Stack()
                            For i As Integer = 0 To clipLevel - 1
                                wkStack.Push(mStLoopStack.Pop)
                            Next
                            '  現世代のループカウントを取得
                            Dim hitCount As Integer = CType(mStLoopStack.Peek, LoopStackData).count
                            '  スタック情報を元に戻す
                            While wkStack.Count > 0
                                mStLoopStack.Push(wkStack.Pop)
                            End While
                            ' Even counts take the key after the bar and odd counts the key before
                            ' it, both from HashData. For #LS_1(a|b), pass 1 returns HashData a
                            ' and pass 2 returns HashData b.
                            If hitCount Mod 2 = 0 Then Return GetItem(CommonLibClass.GetStringWithRegEx(lString, "\|(.+)\)", RegexOptions.None), mHashData, FilterProcDataType.Item)
                            Return GetItem(CommonLibClass.GetStringWithRegEx(lString, "\((.+)\|", RegexOptions.None), mHashData, FilterProcDataType.Item)

                        End If
                        ' When no numeric level can be extracted, the item text is returned as it
                        ' is.
                        Return lString

                    Case "#PATH"
                        ' Only #PATH_CURRENT yields a value. With no open level it gives an empty
                        ' string, as does every other #PATH form.
                        If lString.Split("_"c)(1) = "CURRENT" Then
                            If mStLoopPath.Count > 0 Then
                                lString = mStLoopPath.Peek
                                Return lString
                            Else
                                Return ""
                            End If
                        End If
                        Return ""
                    Case Else
                        Return lString
                End Select

            Case "@"
                Return FilterProc(lString, FilterProcDataType.Path)
        End Select
        Return FilterProc(lString, FilterProcDataType.Item)
    End Function
    ''' <summary>
    ''' Copies every attribute of the current tag into HashData under the same key; Element clears
    ''' the attributes afterwards.
    ''' </summary>
    Private Sub EventHashData()
        With mAttribute
            For Each key As String In .Key
                mHashData.AddData(.DataValue(key), key)
            Next
        End With
    End Sub
    ''' <summary>
    ''' Pushes exactly one True or False onto mStCondition on every path. A number is True when its
    ''' integer part is above 0, so 2 is True while 0 and -1 are False. Any other text is split at
    ''' its first comparison operator and handed to Compare.
    ''' </summary>
    Private Function EventCon(ByVal vCondition As String) As Boolean
        Dim op As String = ""
        Dim lLeftString As String = ""
        Dim lRightString As String = ""
        Dim lCondition As String = ""
        If vCondition IsNot Nothing Then
            lCondition = vCondition
            ' Templates carry < and > as entities, so these are decoded before the operator is
            ' searched for.
            lCondition = lCondition.Replace("&lt;", "<")
            lCondition = lCondition.Replace("&gt;", ">")
        End If
        If IsNumeric(vCondition) Then
            If Int(vCondition) > 0 Then
                ConditionPush("True")
                Return True
            End If
            ConditionPush("False")
            Return False
        Else
            ' The lazy left group stops at the first operator position, and two-char operators are
            ' listed first. So a>=3 splits as a, >=, 3 rather than a, >, =3.
            Dim lMatch As Match = Regex.Match(lCondition, "(^.*?)(>=|<=|=>|=<|=|<|>|!=)(.*$?)")
            If lMatch.Success Then
                With lMatch.Groups
                    If .Count >= 4 Then
                        lLeftString = .Item(1).Value
                        op = .Item(2).Value
                        lRightString = .Item(3).Value
                    Else
                        ConditionPush("False")
                        Return False
                    End If
                End With
            Else
                ' Callers ignore the return value and read ConditionPop, so a condition that is
                ' neither a number nor a comparison pushes False too.
                ConditionPush("False")
                Return False
            End If
            If Compare(op, lLeftString, lRightString) Then
                ConditionPush("True")
                Return True
            End If
            ConditionPush("False")
            Return False
        End If

    End Function
    ''' <summary>
    ''' Splits an item at its first $: the part before is the key or path, and the part after picks
    ''' the escaping and the store. name$HT gives HtmlFilter of Data name, and name$HTH does the
    ''' same from HashData. name$IN uses HtmlInputTagFilter, while name$__ and a bare name return
    ''' the raw Data value.
    ''' </summary>
    Private Function FilterProc(ByVal vKeyword As String, ByVal vDataType As FilterProcDataType) As String
        Dim str As String = ""
        Dim lKeyword As String = CommonLibClass.GetStringWithRegEx(vKeyword, "([^\$]+)", RegexOptions.None)
        str = CommonLibClass.GetStringWithRegEx(vKeyword, "\$(.+)", RegexOptions.None)
        Select Case Left(str, 2)
            Case "HT"
                ' Only a three-char suffix ending in H switches the lookup to HashData.
                If str.Length = 3 And Mid(str, 3, 1) = "H" Then
                    Return HtmlFilter(GetItem(lKeyword, mHashData, vDataType))
                End If
                Return HtmlFilter(GetItem(lKeyword, mData, vDataType))

            Case "IN"
                If str.Length = 3 And Mid(str, 3, 1) = "H" Then
                    Return HtmlInputTagFilter(GetItem(lKeyword, mHashData, vDataType))
                End If
                Return HtmlInputTagFilter(GetItem(lKeyword, mData, vDataType))
            Case "__"
                If str.Length = 3 And Mid(str, 3, 1) = "H" Then
                    Return GetItem(lKeyword, mHashData, vDataType)
                End If
                Return GetItem(lKeyword, mData, vDataType)
            Case Else
                Return GetItem(lKeyword, mData, vDataType)
        End Select

    End Function
    ''' <summary>
    ''' Reads a value for FilterProc or #LS. An Item lookup gives an empty string for a missing key.
    ''' </summary>
    Private Function GetItem(ByVal vKey As String, ByVal vData As DataClass, ByVal vDataType As FilterProcDataType) As String

        Select Case vDataType
            Case FilterProcDataType.Item
                If vData.Exists(vKey) Then
                    Return vData.DataValue(vKey)
                Else
                    Return ""
                End If
            Case FilterProcDataType.Path
                Dim lKey As String
                ' @C followed by a path returns the number of entries under it, or 0 when the path
                ' is absent. Any other @ path returns its value through DataValueOfPath.
                If Left(vKey, 2) = "@C" Then
                    lKey = CommonLibClass.GetStringWithRegEx(vKey, "@C(.+)", RegexOptions.None)
                    If vData.ExistsOfPath(FileSystemClass.AddYen(lKey)) Then
                        Return vData.ThreadOfPath(lKey).Count
                    End If
                    Return "0"
                Else
                    lKey = CommonLibClass.GetStringWithRegEx(vKey, "@(.+)", RegexOptions.None)
                    Return vData.DataValueOfPath(lKey)
                End If
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Escapes text for HTML content. &amp; is replaced first so the entities added later are not
    ''' escaped again. Line breaks become &lt;br/&gt; only after &lt; and &gt; are escaped, so the
    ''' tag survives, and CRLF is handled before CR and LF so a pair yields one &lt;br/&gt;.
    ''' </summary>
    Public Function HtmlFilter(ByVal vString As String) As String
        If vString = "" Then Return ""
        Dim lSb = New System.Text.StringBuilder(vString)
        lSb.Replace("&", "&amp;")
        lSb.Replace("<", "&lt;")
        lSb.Replace(">", "&gt;")
        lSb.Replace(Chr(34), "&quot;")
        lSb.Replace("'", "&#39;")
        ' Turning spaces into &nbsp; keeps runs of spaces visible in HTML text.
        lSb.Replace(" ", "&nbsp;")
        lSb.Replace(vbCrLf, "<br/>")
        lSb.Replace(vbCr, "<br/>")
        lSb.Replace(vbLf, "<br/>")
        Return lSb.ToString
    End Function
    ''' <summary>
    ''' Applies the same escaping for attribute values, but leaves spaces and line breaks unchanged.
    ''' </summary>
    Public Function HtmlInputTagFilter(ByVal vString As String) As String
        If vString = "" Then Return ""
        Dim lSb = New System.Text.StringBuilder(vString)
        lSb.Replace("&", "&amp;")
        lSb.Replace("<", "&lt;")
        lSb.Replace(">", "&gt;")
        lSb.Replace(Chr(34), "&quot;")
        lSb.Replace("'", "&#39;")
        Return lSb.ToString
    End Function
    Private Sub ConditionPush(ByRef vString As String)
        mStCondition.Push(vString)
    End Sub
    ''' <summary>
    ''' Returns an empty string when the stack is empty. The IF branch treats that as not True, and
    ''' the LOOP branch as not False.
    ''' </summary>
    Private Function ConditionPop() As String
        With mStCondition
            If .Count = 0 Then Return ""
            Return .Pop()
        End With
    End Function

    ''' <summary>
    ''' Numbers are compared only when both sides are numeric and at most 8 chars long; longer
    ''' numeric values give False. Other operands are compared as strings, so 10&gt;9 is True
    ''' numerically even though the string 10 sorts before the string 9.
    ''' </summary>
    Private Function Compare(ByRef vFugo As String, ByRef vLeftString As String, ByRef vRightString As String) As Boolean
        Dim lWork As Boolean = False
        If IsNumeric(vLeftString) And IsNumeric(vRightString) Then
            If Len(vLeftString) > 8 Or Len(vRightString) > 8 Then
                Return lWork
            End If
            Select Case vFugo
                Case ">"
                    If CInt(vLeftString) > CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "<"
                    If CInt(vLeftString) < CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case ">="
                    If CInt(vLeftString) >= CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "=>"
                    If CInt(vLeftString) >= CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "<="
                    If CInt(vLeftString) <= CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "=<"
                    If CInt(vLeftString) <= CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "="
                    If CInt(vLeftString) = CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
                Case "!="
                    If CInt(vLeftString) <> CInt(vRightString) Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        Else
            Select Case vFugo
                Case ">"
                    If vLeftString > vRightString Then
                        Return True
                    Else
                        Return False
                    End If
                Case "<"
                    If vLeftString < vRightString Then
                        Return True
                    Else
                        Return False
                    End If
                Case ">="
                    If vLeftString >= vRightString Then
                        Return True
                    Else
                        Return False
                    End If
                Case "<="
                    If vLeftString <= vRightString Then
                        Return True
                    Else
                        Return False
                    End If
                Case "="
                    If vLeftString = vRightString Then
                        Return True
                    Else
                        Return False
                    End If
                Case "!="
                    If vLeftString <> vRightString Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End If

    End Function
    Private Function Match(ByVal vTokenDef As StringTokenizerOfHtmlTemplateClass.TokenDef) As Boolean
        If vTokenDef = mToken.Def Then Return True
        Return False
    End Function
    Private Sub MoveNext()
        mStringTokenizer.MoveNext()
        mToken = mStringTokenizer.Current
    End Sub
    ''' <summary>
    ''' Builds a syntax error message naming the current token, cut to 200 chars, with its line and
    ''' column.
    ''' </summary>
    Private Function GetErrorString(ByVal vMeassage As String) As String
        Dim w As String
        If mToken.Str.Length > 200 Then
            w = Left(mToken.Str, 200)
        Else
            w = mToken.Str
        End If
        Return "文法エラー:" & vMeassage & "対象:" & w & " 行:" & CStr(mToken.LineCount) & " 列:" & CStr(mToken.ColumnCount)
    End Function
End Class
End Namespace
