' Splits an HTML template string into tokens. It recognises case-insensitive "<ht@if", "<ht@loop",
' "<ht@hashdata", "<ht@refblock" and "<ht@block" openings, their quoted attributes, the closers
' "</ht@if>", "</ht@loop>" and "</ht@block>", and "{-" … "-}" item markers; everything else comes
' back as plain text. Callers drive it with MoveNext and read Current, and each MoveNext produces
' one token from GetToken. Characters come from GetChar, which drains a pushback stack before
' reading the buffer, so UnGetChar and UnGetString let GetToken look ahead and give characters
' back. State between calls is kept in flags: one per open tag kind while its attributes are read,
' one while inside a quoted value, and a stack of open items.
Option Strict On

Imports System.Text
Namespace BelvoRo.VB
    Public Class StringTokenizerOfHtmlTemplateClass
        ''' <summary>
        ''' Every token produced so far, in order; Current reads it at mTokenIndex.
        ''' </summary>
        Private mTokens As ArrayList
        ''' <summary>
        ''' The whole input text; mIndex is the position of the next unread character in it.
        ''' </summary>
        Private mSt As StringBuilder
        Private mIndex As Integer = 0
        ''' <summary>
        ''' Stays -1 until the first MoveNext, so reading Current before that is out of range.
        ''' </summary>
        Private mTokenIndex As Integer = -1
        Private mChar As Char
        ''' <summary>
        ''' Characters given back for re-reading, popped by GetChar before the buffer is touched;
        ''' strings are pushed in reverse so they come out in their original order.
        ''' </summary>
        Private mPushBack As Stack
        ''' <summary>
        ''' Lines start at 1 and columns at 0; a CR, an LF or a CRLF pair each count as one line
        ''' break.
        ''' </summary>
        Private mLineCount As Integer = 1
        Private mColumnCount As Integer = 0
        Private mPreviousChar As Char
        Private mSkipSpace As Boolean = True
        ''' <summary>
        ''' Set after an opening tag's closing &gt; and after the if and loop end tags, so the next
        ''' GetToken skips spaces and newlines instead of returning them as text.
        ''' </summary>
        Private mTemplateTagSkip As Boolean 'テンプレート用タグのスキップに使用する。
        '開始タグを確認するためのフラグ  *****Start*****
        Dim mStackItem As Stack '<-{  と -}>が入る
        Private mIfFlag As Boolean = False  '<if>で使用
        Private mLoopFlag As Boolean = False '<loop>で使用
        Private mHashDataFlag As Boolean = False '<hashdata>で使用
        Private mRefBlockFlag As Boolean = False '<refblock>で使用
        Private mBlockFlag As Boolean = False '<block>
        '開始タグを確認するためのフラグ  *****End*****
        Private mAttributeValueFlag As Boolean = False  '属性値がtrueになっている（""で囲まれた文字列）場合は {} の識別を行わない

        '範囲制御タグ用
        Private mTemplateTagStartIndex As Integer

        ''' <summary>
        ''' TOP kinds mark a tag name, BOTTOM kinds the &gt; or /&gt; closing its attribute list,
        ''' and KEY, VALUE and END the pieces of one quoted attribute.
        ''' </summary>
        Enum TokenDef
            'テンプレート用タグ
            eLOOP_START_TOP
            eLOOP_START_BOTTOM
            eLOOP_END
            eIF_START_TOP
            eIF_START_BOTTOM
            eIF_END
            eHASHDATA_TOP
            eHASHDATA_BOTTOM
            eBLOCK_START_TOP
            eBLOCK_START_BOTTOM
            eBLOCK_END
            eREFBLOCK_TOP
            eREFBLOCK_BOTTOM

            '属性
            eATTRIBUTE_KEY
            eATTRIBUTE_VALUE
            eATTRIBUTE_END

            'Item
            eITEM_START
            eITEM_IN
            eITEM_END

            '基本
            eOTHER
            eEOF

        End Enum

        Public Property PushBack() As Stack
            Get
                Return mPushBack
            End Get
            Set(ByVal Value As Stack)
                mPushBack = Value
            End Set
        End Property

        ''' <summary>
        ''' Throws if TokenIndex lies outside the token list, including before the first MoveNext.
        ''' </summary>
        Public ReadOnly Property Current() As Token
            Get
                Return CType(mTokens(mTokenIndex), Token)
            End Get
        End Property

        Public ReadOnly Property LineCount() As Integer
            Get
                Return mLineCount
            End Get
        End Property

        Public Property TokenIndex() As Integer
            Get
                Return mTokenIndex
            End Get
            Set(ByVal Value As Integer)
                mTokenIndex = Value
            End Set
        End Property

        Public Property SkipSpace() As Boolean
            Get
                Return mSkipSpace
            End Get
            Set(ByVal Value As Boolean)
                mSkipSpace = Value
            End Set
        End Property

        ''' <summary>
        ''' Setting this moves only the read position; pushed-back characters are still returned
        ''' first, and line and column counts are not recalculated.
        ''' </summary>
        Public Property Index() As Integer
            Get
                Return mIndex
            End Get
            Set(ByVal Value As Integer)
                mIndex = Value
            End Set
        End Property

        Public Sub New(ByVal vText As String)
            mPushBack = New Stack
            mTokens = New ArrayList
            mSt = New StringBuilder(vText)
            mIndex = 0
            mStackItem = New Stack
        End Sub

        ''' <summary>
        ''' Returns vbNullChar once the buffer is exhausted, and every loop in this class treats
        ''' that character as end of input. Pushed-back characters do not touch the line or column
        ''' counts, since they were counted when first read.
        ''' </summary>
        Private Function GetChar() As Char
            Dim vChar As String
            If (mPushBack.Count = 0) Then
                If (mSt.Length > mIndex) Then
                    vChar = mSt.Chars(mIndex)
                    mIndex = mIndex + 1
                    mColumnCount = mColumnCount + 1
                    If vChar = vbCr Then
                        mLineCount = mLineCount + 1
                        mColumnCount = 0
                    End If
                    If vChar = vbLf Then
                        ' With CRLF the CR has already counted the line, so the LF only resets the
                        ' column.
                        If mPreviousChar <> vbCr Then mLineCount = mLineCount + 1
                        mColumnCount = 0
                    End If
                    mPreviousChar = CChar(vChar)
                    Return CChar(vChar)
                Else
                    mPreviousChar = CChar(vbNullChar)
                    Return CChar(vbNullChar)
                End If
            Else
                vChar = CStr(mPushBack.Pop)
                mPreviousChar = CChar(vChar)
                Return CChar(vChar)
            End If
        End Function
        ''' <summary>
        ''' Reads as many characters as the pattern has and compares them case-insensitively. On the
        ''' first mismatch it pushes back everything read, including the mismatched character, and
        ''' returns "", so callers test Length. Example: after "&lt;", "ht@Loop" matches "ht@"; "if"
        ''' reads "L", fails and returns it; "loop" then matches "Loop".
        ''' </summary>
        Private Function GetString(ByVal vString As String) As String
            Dim vSt As New StringBuilder(vString)
            Dim vChar As Char
            Dim vGetStringSt As New StringBuilder
            For vIndex As Integer = 0 To vSt.Length - 1
                vChar = GetChar()
                vGetStringSt.Append(vChar)
                If Char.ToUpper(vChar) <> Char.ToUpper(vSt.Chars(vIndex)) Then
                    UnGetString(vGetStringSt.ToString)
                    Return ""
                End If
            Next
            Return vGetStringSt.ToString
        End Function

        Private Sub UnGetChar(ByVal vChar As Char)
            mPushBack.Push(vChar)
        End Sub

        Private Sub UnGetString(ByVal vString As String)
            Dim vSt As New StringBuilder(vString)
            For vIndex As Integer = vSt.Length - 1 To 0 Step -1
                UnGetChar(vSt.Chars(vIndex))
            Next
        End Sub
        ''' <summary>
        ''' Checks in a fixed order: optional whitespace skip, raw item content while items are
        ''' open, attribute parsing while a tag is open, then "&lt;", end of input, and plain text.
        ''' </summary>
        Private Function GetToken() As Token

            Dim vToken As New Token
            Dim vSt As New StringBuilder
            Dim vNextChar As Char
            mChar = GetChar()

            SetPosition(vToken)

            '{}のスタック対応用の部分  **********Start***********
            If mTemplateTagSkip Then
                While isWhiteSpace(mChar) Or isReturn(mChar)
                    mChar = GetChar()
                End While
            End If
            ' Uses two-character lookahead so that neither "{-" nor "-}" is split between text and
            ' marker.
            If mStackItem.Count > 0 Then
                vNextChar = GetChar()
                ' And binds tighter than Or, so this stops on "{" then "-", on "-" then "}", or at
                ' end of input.
                While Not (CStr(mChar) = "{" And CStr(vNextChar) = "-" Or CStr(mChar) = "-" And CStr(vNextChar) = "}" Or CStr(mChar) = vbNullChar)
                    vSt.Append(mChar)
                    mChar = vNextChar
                    vNextChar = GetChar()
                End While

                If vSt.Length > 0 Then
                    ' The lookahead is pushed before mChar so that mChar pops first and the next
                    ' call starts exactly at the marker.
                    UnGetChar(vNextChar)
                    UnGetChar(mChar)
                    vToken.Str = vSt.ToString
                    vToken.Def = TokenDef.eITEM_IN
                    Return vToken
                Else
                    ' A nested "{-" adds a level and "-}" removes one. At end of input with no
                    ' pending text, neither branch matches and the checks below run.
                    If CStr(mChar) = "{" Then
                        mStackItem.Push("")
                        vToken.Str = "{-"
                        vToken.Def = TokenDef.eITEM_START
                        Return vToken
                    ElseIf CStr(mChar) = "-" Then
                        mStackItem.Pop()
                        vToken.Str = "-}"
                        vToken.Def = TokenDef.eITEM_END
                        Return vToken
                    End If
                End If
            End If
            '{}のスタック対応用の部分  ********End********

            If mLoopFlag Or mIfFlag Or mHashDataFlag Or mRefBlockFlag Or mBlockFlag Then
                ' Inside an opening tag, > or / ends its attribute list.
                If CStr(mChar) = ">" Or CStr(mChar) = "/" Then
                    '属性の継続か>か／>かの判定をする。
                    If CStr(mChar) = "/" Then
                        '／の場合
                        mChar = GetChar()
                        If CStr(mChar) = ">" Then
                            '／＞の場合 <REFBLOCK...../> <HASHDATA........./>の時。
                            If mHashDataFlag Then
                                mHashDataFlag = False
                                vToken.Def = TokenDef.eHASHDATA_BOTTOM
                            ElseIf mRefBlockFlag Then
                                mRefBlockFlag = False
                                vToken.Def = TokenDef.eREFBLOCK_BOTTOM
                                ' mIndex already points past the >, and EndPoint is set one beyond
                                ' it.
                                vToken.EndPoint = mIndex + 1
                            End If
                        End If
                    Else
                        '１つ目の属性終了の場合の処理
                        vToken.Str = ""
                        ' Each TOP token sets exactly one flag and returns, so normally only one
                        ' of these is set.
                        If mLoopFlag Then
                            mLoopFlag = False
                            vToken.Def = TokenDef.eLOOP_START_BOTTOM
                        ElseIf mIfFlag Then
                            mIfFlag = False
                            vToken.Def = TokenDef.eIF_START_BOTTOM
                        ElseIf mHashDataFlag Then
                            mHashDataFlag = False
                            vToken.Def = TokenDef.eHASHDATA_BOTTOM
                        ElseIf mRefBlockFlag Then
                            mRefBlockFlag = False
                            vToken.Def = TokenDef.eREFBLOCK_BOTTOM
                            vToken.EndPoint = mIndex + 1
                        Else
                            mBlockFlag = False
                            vToken.Def = TokenDef.eBLOCK_START_BOTTOM
                            vToken.EndPoint = mIndex + 1
                        End If
                    End If
                    mTemplateTagSkip = True
                    Return vToken    '１つ目の > もしくは ／> ならば return する。
                ElseIf mAttributeValueFlag Then
                    ' A quoted value is split at "{" so that items inside it become their own
                    ' tokens, and the closing quote gives a separate ATTRIBUTE_END token.
                    SetPosition(vToken)
                    If ItemProc(vToken, vSt) Then
                        Return vToken
                    Else
                        ' A lone "{" was already added to vSt by ItemProc, so this loop does not
                        ' stop again on the same brace.
                        While Not (CStr(mChar) = """" Or CStr(mChar) = "{" Or CStr(mChar) = vbNullChar)
                            vSt.Append(mChar)
                            mChar = GetChar()
                        End While
                    End If
                    If CStr(mChar) = """" Then
                        ' Text before the quote is returned first and the quote is pushed back;
                        ' the next call meets the quote with an empty buffer and ends the
                        ' attribute. Example: value a{-x-}b" gives VALUE "a", ITEM_START, ITEM_IN
                        ' "x", ITEM_END, VALUE "b", then END.
                        If vSt.Length > 0 Then
                            UnGetChar(mChar)
                            vToken.Def = TokenDef.eATTRIBUTE_VALUE
                        Else
                            mAttributeValueFlag = False
                            vToken.Def = TokenDef.eATTRIBUTE_END
                            ' Whitespace after the closing quote is dropped so the next call
                            ' starts at the next key or at >.
                            mChar = GetChar()
                            While isWhiteSpace(mChar)
                                mChar = GetChar()
                            End While
                            UnGetChar(mChar)
                        End If
                    ElseIf CStr(mChar) = "{" Then
                        ' A later "{" is given back so the next call can test it for "{-".
                        UnGetChar(mChar)
                        vToken.Def = TokenDef.eATTRIBUTE_VALUE
                    Else
                        ' End of input inside quotes returns an EOF token carrying the text
                        ' gathered so far.
                        vToken.Def = TokenDef.eEOF
                    End If
                    vToken.Str = vSt.ToString
                    Return vToken
                Else
                    ' The key is everything up to "=", including any leading spaces. If no quote
                    ' follows "=", nothing is returned here and the checks below see the character
                    ' after "=".
                    While Not (CStr(mChar) = "=" Or CStr(mChar) = vbNullChar)
                        vSt.Append(mChar)
                        mChar = GetChar()
                    End While
                    mChar = GetChar()
                    If CStr(mChar) = """" Then
                        mAttributeValueFlag = True
                        vToken.Str = vSt.ToString
                        vToken.Def = TokenDef.eATTRIBUTE_KEY
                        Return vToken
                    End If
                End If
                'テンプレート用タグの属性取得処理を記入する部分  ********End********
            End If

            If CStr(mChar) = "<" Then
                ' mIndex is already past "<", so this points at the character after it.
                mTemplateTagStartIndex = mIndex
                SetPosition(vToken)
                ' A failed match pushes its characters back, so the ordinary-text path below still
                ' sees them.
                If GetString("ht@").Length <> 0 Then
                    'ここにhtmlTemplate用の処理を記す  ********Start********
                    If GetString("if").Length <> 0 Then
                        ' Spaces and tabs after the tag name are skipped and the first other
                        ' character is given back, so attribute parsing starts at the key.
                        mChar = GetChar()
                        While isWhiteSpace(mChar)
                            mChar = GetChar()
                        End While
                        UnGetChar(mChar)
                        mIfFlag = True
                        vToken.Str = ""
                        vToken.Def = TokenDef.eIF_START_TOP
                        Return vToken
                    ElseIf GetString("loop").Length <> 0 Then
                        mChar = GetChar()
                        While isWhiteSpace(mChar)
                            mChar = GetChar()
                        End While
                        UnGetChar(mChar)
                        mLoopFlag = True
                        vToken.Str = ""
                        vToken.Def = TokenDef.eLOOP_START_TOP
                        vToken.StartPoint = mTemplateTagStartIndex
                        Return vToken
                    ElseIf GetString("hashdata").Length <> 0 Then
                        mChar = GetChar()
                        While isWhiteSpace(mChar)
                            mChar = GetChar()
                        End While
                        UnGetChar(mChar)
                        mHashDataFlag = True
                        vToken.Str = ""
                        vToken.Def = TokenDef.eHASHDATA_TOP
                        Return vToken
                    ElseIf GetString("refblock").Length <> 0 Then
                        mChar = GetChar()
                        While isWhiteSpace(mChar)
                            mChar = GetChar()
                        End While
                        UnGetChar(mChar)
                        mRefBlockFlag = True
                        vToken.Str = ""
                        vToken.Def = TokenDef.eREFBLOCK_TOP
                        Return vToken
                    ElseIf GetString("block").Length <> 0 Then
                        mChar = GetChar()
                        While isWhiteSpace(mChar)
                            mChar = GetChar()
                        End While
                        UnGetChar(mChar)
                        mBlockFlag = True
                        vToken.Str = ""
                        vToken.Def = TokenDef.eBLOCK_START_TOP
                        Return vToken
                    Else
                        ' Any other name after "<ht@" is a syntax error reported with the tag's
                        ' line and column.
                        Throw New Exception(GetErrorString("識別できないテンプレート用タグです。", vToken))
                    End If
                    'ここにhtmlTemplate用の処理を記す  ********End********
                Else
                    SetPosition(vToken)

                    ' End tags must be written exactly, with > right after the name; hashdata and
                    ' refblock have no end tag here.
                    If GetString("/ht@").Length <> 0 Then
                        If GetString("if>").Length <> 0 Then
                            mTemplateTagSkip = True
                            vToken.Str = ""
                            vToken.Def = TokenDef.eIF_END
                            vToken.EndPoint = mIndex + 1
                            Return vToken
                        ElseIf GetString("loop>").Length <> 0 Then
                            mTemplateTagSkip = True
                            vToken.Str = ""
                            vToken.Def = TokenDef.eLOOP_END
                            vToken.EndPoint = mIndex + 1
                            Return vToken
                        ElseIf GetString("block>").Length <> 0 Then
                            vToken.Str = ""
                            vToken.Def = TokenDef.eBLOCK_END
                            vToken.EndPoint = mIndex + 1
                            Return vToken
                        Else
                            Throw New Exception(GetErrorString("識別できないテンプレート用タグです。", vToken))
                        End If
                    Else
                        ' A "<" that starts no template tag is plain HTML, collected with the text
                        ' after it up to the next "<", "{" or end of input.
                        mTemplateTagSkip = False
                        vSt.Append(mChar)
                        mChar = GetChar()
                        While Not (CStr(mChar) = "<" Or CStr(mChar) = "{" Or CStr(mChar) = vbNullChar)
                            vSt.Append(mChar)
                            mChar = GetChar()
                        End While
                        ' The stopping character is given back so the next call can classify it.
                        UnGetChar(mChar)
                        vToken.Str = vSt.ToString
                        vToken.Def = TokenDef.eOTHER
                        Return vToken
                    End If
                End If
            ElseIf CStr(mChar) = vbNullChar Then
                SetPosition(vToken)
                vToken.Str = vSt.ToString
                vToken.Def = TokenDef.eEOF
                Return vToken
            Else
                mTemplateTagSkip = False '### コメント :テンプレート用タグの識別子ブロック内に存在していない場合に設定
                SetPosition(vToken)
                ' If a "{-" item starts here, ItemProc returns that token; otherwise the text runs
                ' to the next "<", "{" or end of input.
                If ItemProc(vToken, vSt) Then
                    Return vToken
                Else
                    SetPosition(vToken)
                    While (Not (CStr(mChar) = "<" Or CStr(mChar) = "{" Or CStr(mChar) = vbNullChar))
                        vSt.Append(mChar)
                        mChar = GetChar()
                    End While
                    UnGetChar(mChar)
                    vToken.Str = vSt.ToString
                    vToken.Def = TokenDef.eOTHER
                    Return vToken
                End If
            End If
        End Function

        ''' <summary>
        ''' Recognises "{-" outside quotes, pushing a level and filling vToken. A "{" followed by
        ''' anything else is given back through its next character, appended as text, and the read
        ''' moves past it; the result is False and vToken is left unchanged.
        ''' </summary>
        Private Function ItemProc(ByVal vToken As Token, ByVal vSt As StringBuilder) As Boolean
            '文字列リテラル外での { } の識別
            If CStr(mChar) = "{" Then
                Dim vNextChar As Char = GetChar()
                If CStr(vNextChar) = "-" Then
                    mStackItem.Push("")
                    vToken.Str = "{-"
                    vToken.Def = TokenDef.eITEM_START
                    Return True
                Else
                    UnGetChar(vNextChar)
                    vSt.Append(mChar)
                    mChar = GetChar()
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Records where the token starts; callers call this again after skipping so that the
        ''' position points at the token's own first character.
        ''' </summary>
        Private Sub SetPosition(ByRef vToken As Token)
            With vToken
                .StartPoint = mIndex
                .LineCount = mLineCount
                .ColumnCount = mColumnCount
            End With
        End Sub

        ''' <summary>
        ''' Only space and tab count; newlines are tested separately by isReturn.
        ''' </summary>
        Private Function isWhiteSpace(ByRef vChar As Char) As Boolean
            If CStr(vChar) = " " Or CStr(vChar) = vbTab Then
                Return True
            End If
            Return False
        End Function

        Private Function isReturn(ByRef vChar As Char) As Boolean
            If CStr(vChar) = Chr(10) Or CStr(vChar) = Chr(13) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Always reads one more token and appends it. As long as TokenIndex is left alone the
        ''' result is True, even after the EOF token, so callers must stop when Current.Def is eEOF.
        ''' If TokenIndex was moved back, the index only advances by one while the list still grows.
        ''' </summary>
        Public Function MoveNext() As Boolean
            mTokens.Add(GetToken())
            If mTokenIndex < mTokens.Count - 1 Then
                MoveNext = True
                mTokenIndex += 1
            Else
                MoveNext = False
            End If
        End Function

        ''' <summary>
        ''' Truncates the token text to 200 characters and adds the token's line and column to the
        ''' message.
        ''' </summary>
        Private Function GetErrorString(ByVal vMeassage As String, ByRef vToken As Token) As String
            Dim vStr As String
            If vToken.Str.Length > 200 Then
                vStr = Left(vToken.Str, 200)
            Else
                vStr = vToken.Str
            End If
            Return "文法エラー:" + vMeassage + "対象:" + vStr + " 行:" + CStr(vToken.LineCount) + " 列:" + CStr(vToken.ColumnCount)
        End Function

        ''' <summary>
        ''' StartPoint and EndPoint are mIndex offsets into the input text. Def holds the enum's
        ''' first value, eLOOP_START_TOP, until it is assigned.
        ''' </summary>
        Public Class Token

            Public Def As TokenDef
            Public Str As String = ""
            Public Attribute As DataClass
            Public StartPoint As Integer
            Public EndPoint As Integer
            Public LineCount As Integer
            Public ColumnCount As Integer
        End Class
    End Class
End Namespace
