' Reads and writes text files in two modes that share one encoding and one line-ending setting. In
' the buffered mode, Read, ReadToEnd and ReadCsv append to the Data list, and Write or WriteToEnd
' later send that list to a file, each method opening and closing its own stream. In the streaming
' mode, the constructor taking a file name opens a writer kept in mWriterHandle, WriteNow and
' WriteLineNow send text to it at once, and CloseWriterHandle or Dispose releases it. The encoding
' is Shift_JIS unless another is given, and a non-empty line-ending setting rewrites CR, LF and
' CRLF inside the text to one chosen form. GetNewLineType and the GetEncodeing functions guess the
' line ending and the encoding of existing text or bytes.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace BelvoRo.VB

    ''' <summary>
    ''' ファイル入出力クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class FileStreamClass
        Implements IDisposable

        ''' <summary>
        ''' Encoding used by every reader and writer here; both constructors start it at Shift_JIS
        ''' and the Encoding setter ignores Nothing, so it is never left unset after construction.
        ''' </summary>
        Private mEncoding As System.Text.Encoding
        ''' <summary>
        ''' Kept only to name the file in the error thrown when the constructor cannot open it.
        ''' </summary>
        Private mFileName As String
        ''' <summary>
        ''' Open writer for the streaming mode; only the constructor that takes a file name sets it,
        ''' so WriteNow and WriteLineNow need that constructor.
        ''' </summary>
        Private mWriterHandle As StreamWriter
        '読み込み用データ
        Private mData As ArrayList
        ''' <summary>
        ''' The getter creates the list on first access, so callers never receive Nothing.
        ''' </summary>
        Public Property Data As ArrayList
            Get
                If (mData Is Nothing) Then
                    mData = New ArrayList
                End If
                Return mData
            End Get
            Set(ByVal value As ArrayList)
                ' The old list is cleared before it is replaced, so any outside reference to the
                ' previous list sees it emptied. The same list given again is kept.
                If (mData IsNot Nothing) AndAlso mData IsNot value Then
                    mData.Clear()
                End If
                mData = value
            End Set
        End Property

        ''' <summary>
        ''' 文字コードの設定、読み出し
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Encoding As System.Text.Encoding
            Get
                Return mEncoding
            End Get
            Set(ByVal value As System.Text.Encoding)
                ' Nothing is ignored and the previous encoding stays in force.
                If (value IsNot Nothing) Then
                    mEncoding = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' 書出し時の改行コードを設定する
        ''' デフォルトでは、変更しない
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Dim mNewLine As String = ""
        Private mBom As Boolean
        ''' <summary>
        ''' Empty means the writer's default terminator is kept and text is written unchanged;
        ''' Nothing is ignored. Set after the file-name constructor, it changes how WriteNow and
        ''' WriteLineNow rewrite endings inside the text, but not the terminator WriteLineNow
        ''' appends, which the writer fixed when it was opened.
        ''' </summary>
        Public WriteOnly Property NewLine() As String
            Set(ByVal value As String)
                If (value IsNot Nothing) Then
                    mNewLine = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' データを読込む
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <remarks></remarks>
        Public Sub Read(ByVal vFileName As String)
            ' Appends each line as one String to Data, with ReadLine stripping its ending; earlier
            ' items are kept, so two calls accumulate both files.
            Dim sr As StreamReader
            Dim fs As FileStream

            If (mData Is Nothing) Then
                mData = New ArrayList
            End If

            ' FileShare.Read lets other readers open the file at the same time but not writers; a
            ' missing file raises an exception from here.
            fs = New FileStream(vFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs, Me.mEncoding)

            Try
                While True
                    Dim strRecord As String = sr.ReadLine
                    If (strRecord Is Nothing) Then
                        Exit While
                    End If
                    mData.Add(strRecord)
                End While
            Finally
                If (sr IsNot Nothing) Then
                    ' Closing the reader also closes the FileStream beneath it.
                    sr.Close()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' ファイル全体を読込む
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <remarks></remarks>
        Public Sub ReadToEnd(ByVal vFileName As String)
            ' Adds the whole file as a single String to Data with its line endings still inside,
            ' so WriteToEnd can later rewrite them; an empty file adds one empty string.
            Dim sr As StreamReader
            Dim fs As FileStream

            If (mData Is Nothing) Then
                mData = New ArrayList
            End If

            fs = New FileStream(vFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            sr = New StreamReader(fs, Me.mEncoding)

            Try
                Dim strFile As String = sr.ReadToEnd()
                If (strFile IsNot Nothing) Then
                    mData.Add(strFile)
                End If
            Finally
                If (sr IsNot Nothing) Then
                    sr.Close()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' カンマ区切りファイルの読込
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <remarks></remarks>
        Public Sub ReadCsv(ByVal vFileName As String)
            ' Appends each record as a String array of its fields, split on commas; TrimWhiteSpace
            ' False keeps spaces around fields, and quoting follows TextFieldParser's defaults.
            Dim TextFieldParser As FileIO.TextFieldParser

            If (mData Is Nothing) Then
                mData = New ArrayList
            End If
            TextFieldParser = New FileIO.TextFieldParser(vFileName, mEncoding)
            TextFieldParser.Delimiters = New String() {","}
            TextFieldParser.TrimWhiteSpace = False

            Try
                While Not TextFieldParser.EndOfData()
                    Dim TextFieldArray() As String = TextFieldParser.ReadFields()
                    mData.Add(TextFieldArray)
                End While
            Finally
                TextFieldParser.Close()
            End Try
        End Sub

        ''' <summary>
        ''' データを書き出し
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <param name="vAppend"></param>
        ''' <remarks></remarks>
        Public Sub Write(ByVal vFileName As String, Optional ByVal vAppend As Boolean = False)
            ' Writes each item of Data, taken as a String, as one line, using the NewLine setting
            ' as terminator when it is set; vAppend True adds to an existing file, False replaces
            ' it. If mData was never created, no file is opened.
            Dim sw As StreamWriter
            If (mData IsNot Nothing) Then
                sw = New StreamWriter(vFileName, vAppend, Me.mEncoding)
                Try
                    If (mNewLine <> "") Then
                        sw.NewLine = mNewLine
                    End If
                    For Each objData As String In mData
                        sw.WriteLine(objData)
                    Next
                Finally
                    If (sw IsNot Nothing) Then sw.Close()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' データを書き出し
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <param name="vAppend"></param>
        ''' <remarks>改行コードを強制置換</remarks>
        Public Sub WriteToEnd(ByVal vFileName As String, Optional ByVal vAppend As Boolean = False)
            ' Writes each item as it stands, with nothing added between items, which suits text
            ' from ReadToEnd that still holds its own line endings; only those embedded endings
            ' are rewritten to the NewLine setting.
            Dim sw As StreamWriter
            If (mData IsNot Nothing) Then
                sw = New StreamWriter(vFileName, vAppend, Me.mEncoding)
                Try
                    If (mNewLine <> "") Then
                        sw.NewLine = mNewLine
                    End If
                    For Each objData As String In mData
                        If (mNewLine <> "") Then
                            If (mNewLine = vbCr) Then
                                'CR,NLCR,CRLF→CR
                                Dim strCR As String = Regex.Replace(objData, "\r\n", vbCr)
                                ' CRLF is replaced first so its two characters yield one CR, not
                                ' two. Example: a, CRLF, b, LF, c becomes a, CR, b, CR, c.
                                sw.Write(Regex.Replace(strCR, "\n", vbCr))
                            ElseIf (mNewLine = vbLf) Then
                                'NL,NLCR,CRLF→NL
                                Dim strNL As String = Regex.Replace(objData, "\r\n", vbLf)
                                ' Same order as the CR case, so a, CRLF, b, CR, c becomes a, LF,
                                ' b, LF, c rather than gaining a doubled LF.
                                sw.Write(Regex.Replace(strNL, "\r", vbLf))
                            ElseIf (mNewLine = vbCrLf) Then
                                'CR,NL,CRLF→CRNL
                                Dim strCRLF As String = Regex.Replace(objData, "\r\n", vbCr)
                                ' Every ending is first collapsed to a lone CR and only then
                                ' widened to CRLF; widening LF directly would turn an existing
                                ' CRLF into CR, CRLF. Example: a, LF, b, CRLF, c gives a, CR, b,
                                ' CR, c and then a, CRLF, b, CRLF, c.
                                strCRLF = Regex.Replace(strCRLF, "\n", vbCr)
                                sw.Write(Regex.Replace(strCRLF, "\r", vbCrLf))
                            Else
                                ' Any other NewLine string leaves the text unchanged.
                                sw.Write(objData)
                            End If
                        Else
                            sw.Write(objData)
                        End If
                    Next
                Finally
                    If (sw IsNot Nothing) Then sw.Close()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' コンストラクタ
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Opens no file, so only the buffered methods can be used after this constructor.
            mEncoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        End Sub

        ''' <summary>
        ''' ファイルオープン
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal vFileName As String, Optional ByVal vAppend As Boolean = False, Optional ByVal vEncoding As System.Text.Encoding = Nothing, Optional ByVal vNewLine As String = "")
            ' Opens the streaming writer, retrying up to 50 times with a 100 ms pause after each
            ' failure, about five seconds in all, so a file held briefly elsewhere can still be
            ' opened; only the last failure's message is kept for the error.
            Dim nCount As Integer
            Dim strErrMsg As String = ""
            If (vEncoding Is Nothing) Then
                mEncoding = System.Text.Encoding.GetEncoding("Shift_JIS")
            Else
                mEncoding = vEncoding
            End If
            mNewLine = vNewLine
            mFileName = vFileName
            ' When every attempt fails, VB leaves nCount at 51; Exit For leaves it at the
            ' successful attempt, 1 to 50. The check after the loop relies on this.
            For nCount = 1 To 50
                Try
                    mWriterHandle = New StreamWriter(vFileName, vAppend, Me.mEncoding)
                    ' An empty vNewLine keeps the StreamWriter's default terminator.
                    If (mNewLine <> "") Then
                        mWriterHandle.NewLine = mNewLine
                    End If
                    Exit For
                Catch ex As Exception
                    strErrMsg = ex.Message
                    System.Threading.Thread.Sleep(100)
                End Try
            Next
            If (nCount > 50) Then
                Throw New Exception("ファイルのオープンに失敗しました。File=" & mFileName & " " & strErrMsg)
            End If
        End Sub

        ''' <summary>
        ''' 書出し
        ''' </summary>
        ''' <param name="vString"></param>
        ''' <remarks></remarks>
        Public Sub WriteNow(ByVal vString As String)
            ' Writes the text with no terminator after rewriting its embedded endings exactly as
            ' WriteToEnd does; the text may stay in the writer's buffer until the writer is closed
            ' or disposed.
            Try
                If (mNewLine <> "") Then
                    If (mNewLine = vbCr) Then
                        'CR,NLCR,CRLF→CR
                        Dim strCR As String = Regex.Replace(vString, "\r\n", vbCr)
                        mWriterHandle.Write(Regex.Replace(strCR, "\n", vbCr))
                    ElseIf (mNewLine = vbLf) Then
                        'NL,NLCR,CRLF→NL
                        Dim strNL As String = Regex.Replace(vString, "\r\n", vbLf)
                        mWriterHandle.Write(Regex.Replace(strNL, "\r", vbLf))
                    ElseIf (mNewLine = vbCrLf) Then
                        'CR,NL,CRLF→CRNL
                        Dim strCRLF As String = Regex.Replace(vString, "\r\n", vbCr)
                        strCRLF = Regex.Replace(strCRLF, "\n", vbCr)
                        mWriterHandle.Write(Regex.Replace(strCRLF, "\r", vbCrLf))
                    Else
                        mWriterHandle.Write(vString)
                    End If
                Else
                    mWriterHandle.Write(vString)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' 書出し
        ''' </summary>
        ''' <param name="vString"></param>
        ''' <remarks></remarks>
        Public Sub WriteLineNow(ByVal vString As String)
            ' Rewrites embedded endings as WriteNow does, then WriteLine appends the writer's
            ' terminator, which the constructor set to the same NewLine, so one call yields a
            ' single ending style.
            Try
                If (mNewLine <> "") Then
                    If (mNewLine = vbCr) Then
                        'CR,NLCR,CRLF→CR
                        Dim strCR As String = Regex.Replace(vString, "\r\n", vbCr)
                        mWriterHandle.WriteLine(Regex.Replace(strCR, "\n", vbCr))
                    ElseIf (mNewLine = vbLf) Then
                        'NL,NLCR,CRLF→NL
                        Dim strNL As String = Regex.Replace(vString, "\r\n", vbLf)
                        mWriterHandle.WriteLine(Regex.Replace(strNL, "\r", vbLf))
                    ElseIf (mNewLine = vbCrLf) Then
                        'CR,NL,CRLF→CRNL
                        Dim strCRLF As String = Regex.Replace(vString, "\r\n", vbCr)
                        strCRLF = Regex.Replace(strCRLF, "\n", vbCr)
                        mWriterHandle.WriteLine(Regex.Replace(strCRLF, "\r", vbCrLf))
                    Else
                        mWriterHandle.WriteLine(vString)
                    End If
                Else
                    mWriterHandle.WriteLine(vString)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' ファイルのクローズ
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub CloseWriterHandle()
            ' Close writes out buffered text and releases the file; mWriterHandle still refers to
            ' the closed writer, so a later WriteNow or WriteLineNow raises an exception.
            If (Me.mWriterHandle IsNot Nothing) Then
                Me.mWriterHandle.Close()
                Me.mWriterHandle.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' 改行コードの判別
        ''' </summary>
        ''' <param name="vString"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNewLineType(ByRef vString As String) As String
            ' CRLF is tested first because any text containing CRLF would also match the lone CR
            ' test; text with no line ending is reported as CRLF. Example: a, CR, b gives CR, and
            ' a, LF, b gives LF.
            Dim strNewLine As String
            If (Regex.Match(vString, "\r\n").Success) Then
                strNewLine = vbCrLf
            ElseIf (Regex.Match(vString, "\r").Success) Then
                strNewLine = vbCr
            ElseIf (Regex.Match(vString, "\n").Success) Then
                strNewLine = vbLf
            Else
                strNewLine = vbCrLf
            End If
            Return strNewLine
        End Function

        ''' <summary>
        ''' ファイルに書き出されている文字コードを判別
        ''' </summary>
        ''' <param name="vFileName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEncodeingFromFile(ByVal vFileName As String) As System.Text.Encoding
            ' Loads the whole file into one array sized by its length and passes it to
            ' GetEncodeingFromByteArray, so the entire file is held in memory.
            Dim fs As New FileStream(vFileName, FileMode.Open, _
                FileAccess.Read, FileShare.Read)
            Dim byts As Byte() = New Byte(fs.Length - 1) {}
            fs.Read(byts, 0, byts.Length)
            fs.Close()
            Return GetEncodeingFromByteArray(byts)
        End Function

        ''' <summary>
        ''' バイト配列に書き出されている文字コードを判別
        ''' </summary>
        ''' <param name="byts"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEncodeingFromByteArray(ByRef byts As Byte()) As System.Text.Encoding
            ' Guesses in three stages. Any byte of 0 to 6, 127 or 255 selects the UTF-16 branch.
            ' Otherwise, a sequence starting with byte 27 returns code page 50220 at once.
            ' Otherwise, three passes score how many bytes fit code page 932 pairs, EUC-JP pairs
            ' or triples, and UTF-8 two- and three-byte forms, and only a strictly highest score
            ' is chosen. Nothing means no guess.
            Dim detectedEncoding As System.Text.Encoding
            Dim length As Integer
            length = byts.Length
            Dim b0count As Integer = 0 '0byteの判断
            Dim nulCount As Integer = 0
            Dim okCount As Integer = 0
            Dim escapeCount As Integer = 0
            '0バイト文字より判定
            For i As Integer = 0 To length - 1
                ' b0count counts these bytes; nulCount counts only zero bytes that are neither
                ' first nor last and follow a byte of 127 or less.
                If (byts(i) <= 6 OrElse byts(i) = 127 OrElse byts(i) = 255) Then
                    b0count += 1
                    If (length - 1 > i AndAlso byts(i) = 0 AndAlso i > 0 AndAlso byts(i - 1) <= 127) Then
                        nulCount += 1
                    End If
                End If
            Next
            'UTF16の判定
            If (b0count > 0) Then
                ' Example: 65, 0, 66, 0 has a zero at index 1 after 65, so nulCount is 1 and
                ' little-endian UTF-16 is returned; 65, 0 alone has its zero in the last position,
                ' nulCount stays 0, and the result is Nothing.
                If (nulCount > 0) Then
                    detectedEncoding = System.Text.Encoding.Unicode
                Else
                    'UTF32?
                    detectedEncoding = Nothing
                End If
                'ISO-2022-JP判定
            Else
                Dim byteValue As Byte
                Dim byteValue2 As Byte
                ' A match here jumps past the scoring passes with GoTo; the length tests keep i +
                ' 2, i + 3 or i + 5 inside the array.
                For i As Integer = 0 To length - 2
                    byteValue = byts(i)
                    byteValue2 = byts(i + 1)
                    If byteValue = 27 Then
                        If byteValue2 >= 128 Then
                            detectedEncoding = System.Text.Encoding.ASCII                 ' US-ASCII
                            GoTo Exit_For
                        End If
                        If length - 2 > i AndAlso byteValue2 = 36 AndAlso byts(i + 2) = 64 Then
                            detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                            GoTo Exit_For
                        End If
                        If length - 2 > i AndAlso byteValue2 = 36 AndAlso byts(i + 2) = 66 Then
                            detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                            GoTo Exit_For
                        End If
                        If length - 5 > i Then
                            If (byteValue2 = 38 AndAlso byts(i + 2) = 64 AndAlso byts(i + 3) = 27 AndAlso byts(i + 4) = 36 AndAlso byts(i + 5) = 66) Then
                                detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                                GoTo Exit_For
                            End If
                        End If
                        If length - 3 > i AndAlso byteValue2 = 36 AndAlso byts(i + 2) = 40 AndAlso byts(i + 3) = 68 Then
                            detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                            GoTo Exit_For
                        End If
                        If length - 2 > i AndAlso byteValue2 = 40 Then
                            If byts(i + 2) = 66 OrElse byts(i + 2) = 74 Then
                                detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                                GoTo Exit_For
                            End If
                        End If
                        If length - 2 > i AndAlso byteValue2 = 40 AndAlso byts(i + 2) = 73 Then
                            detectedEncoding = System.Text.Encoding.GetEncoding(50220)
                            GoTo Exit_For
                        End If
                    End If
                Next
                '機種依存文字の判別
                Dim CP932Count As Integer = 0
                Dim EUCJPCount As Integer = 0
                Dim UTF8Count As Integer = 0
                ' Adding 1 to i inside the For skips the second byte of a counted pair, so no byte
                ' is counted twice in this pass; the EUC-JP and UTF-8 passes skip 1 or 2 bytes the
                ' same way.
                For i As Integer = 0 To length - 2
                    byteValue = byts(i)
                    byteValue2 = byts(i + 1)
                    If ((byteValue >= 129 AndAlso byteValue <= 159) OrElse (byteValue >= 224 AndAlso byteValue <= 252)) AndAlso (((byteValue2 >= 64 AndAlso byteValue2 <= 126) OrElse (byteValue2 >= 128 AndAlso byteValue2 <= 252))) Then
                        CP932Count += 2
                        i += 1
                    End If
                Next
                'EUC_JP判定
                For i As Integer = 0 To length - 2
                    byteValue = byts(i)
                    byteValue2 = byts(i + 1)
                    ' A pair has both bytes in 161 to 254, or 142 followed by 161 to 223; a
                    ' three-byte form starting with 143 is tried only when neither pair form
                    ' matches.
                    If (((byteValue >= 161 AndAlso byteValue <= 254) AndAlso (byteValue2 >= 161 AndAlso byteValue2 <= 254)) OrElse (byteValue = 142 AndAlso byteValue2 >= 161 AndAlso byteValue2 <= 223)) Then
                        EUCJPCount += 2
                        i += 1
                    ElseIf length - 2 > i AndAlso byteValue = 143 AndAlso byteValue2 >= 161 AndAlso byteValue2 <= 254 AndAlso byts(i + 2) >= 161 AndAlso byts(i + 2) <= 254 Then
                        EUCJPCount += 3
                        i += 2
                    End If
                Next
                'UTF8判定
                'UTF8コードの分布
                '第1バイト：0x00～0x7Fは1バイト目 （ASCIIコードと同じ）
                '0xC2～0xDFは2バイトの1バイト目
                '0xE0～0xEFは3バイトの1バイト目
                '0xF0～0xF4は4バイトの1バイト目

                '第2バイト：0x80～0xBF は 第2バイト
                '第3バイト：0x80～0xBF は 第3バイト
                '第4バイト：0x80～0xBF は 第4バイト
                For i As Integer = 0 To length - 2
                    byteValue = byts(i)
                    byteValue2 = byts(i + 1)
                    ' Only lead bytes 192 to 223 and 224 to 239 are scored, so four-byte sequences
                    ' add nothing to UTF8Count.
                    If byteValue >= 192 AndAlso byteValue <= 223 AndAlso byteValue2 >= 128 AndAlso byteValue2 <= 191 Then
                        UTF8Count += 2
                        i += 1
                    ElseIf length - 2 > i AndAlso byteValue >= 224 AndAlso byteValue <= 239 AndAlso byteValue2 >= 128 AndAlso byteValue2 <= 191 AndAlso byts(i + 2) >= 128 AndAlso byts(i + 2) <= 191 Then
                        UTF8Count += 3
                        i += 2
                    End If
                Next
                ' A winner must beat both other scores strictly; any tie at the top, including all
                ' three at zero for pure ASCII, gives Nothing. Example: 227, 129, 130 scores 2 as
                ' a code page 932 pair, 0 as EUC-JP and 3 as UTF-8, so UTF-8 wins; 130, 160 scores
                ' 2 for code page 932 alone, which wins.
                If EUCJPCount > CP932Count AndAlso EUCJPCount > UTF8Count Then
                    detectedEncoding = System.Text.Encoding.GetEncoding(51932)
                ElseIf CP932Count > EUCJPCount AndAlso CP932Count > UTF8Count Then
                    detectedEncoding = System.Text.Encoding.GetEncoding(932)
                ElseIf UTF8Count > EUCJPCount AndAlso UTF8Count > CP932Count Then
                    Dim hasBom As Boolean = False   'BOM
                    ' The flag passed to UTF8Encoding is True when the bytes start with EF, BB,
                    ' BF, so writing with the returned encoding emits a byte order mark only when
                    ' the source had one.
                    If length >= 3 AndAlso (byts(0) = &HEF And byts(1) = &HBB And byts(2) = &HBF) Then hasBom = True
                    detectedEncoding = New System.Text.UTF8Encoding(hasBom)
                Else
                    detectedEncoding = Nothing
                End If
            End If
' Every GoTo in the escape scan lands here with detectedEncoding already set.
Exit_For:
            Return detectedEncoding
        End Function

#Region " IDisposable の実装 "
        ''' <summary>
        ''' Disposes only the writer opened by the file-name constructor, which writes out its
        ''' buffered text; the Data list is left untouched.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If (mWriterHandle IsNot Nothing) Then
                mWriterHandle.Dispose()
            End If
        End Sub
#End Region

    End Class

End Namespace
