' Walks folders and files to collect their paths and optional details in one of two ways: a
' recursive Win32 FindFirstFile/FindNextFile scan that raises an event for each match, or
' Directory.GetFiles and Directory.GetDirectories calls that fill a DataClass. One FindOption bit
' mask decides which details (dates, sizes, attributes) are gathered and whether subfolders are
' searched. In the event scan, the details of the current entry sit in the CreationTime,
' LastWriteTime, Size and Attribute properties only until the next entry, so handlers must read
' them inside the event. Shared helpers retry move, copy and delete for a number of seconds, wait
' for a file's size to settle, strip characters Windows forbids from names and paths, and build
' unused names by adding numbered suffixes. LockFile and UnLockFile share one FileStream field, so
' they must be called in that order on the same instance.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Threading

Namespace BelvoRo.VB
''' <summary>
''' フォルダー内をFor～NextでなくSubFOlderを含めた検索と併用した使い方をすることで変化するメモリー消費を抑える
''' </summary>
Public Class FileSystemClass

    ''' <summary>
    ''' Auto lets marshaling pick ANSI or Unicode to match the structure's CharSet.Auto, so both
    ''' calls fill the same WIN32_FIND_DATA passed ByRef.
    ''' </summary>
    Private Declare Auto Function FindFirstFile Lib "kernel32.dll" Alias "FindFirstFile" (ByVal lpFileName As String, ByRef lpFindData As WIN32_FIND_DATA) As IntPtr
    Private Declare Auto Function FindNextFile Lib "kernel32.dll" Alias "FindNextFile" (ByVal hFindFile As IntPtr, ByRef lpFindData As WIN32_FIND_DATA) As Boolean
    ''' <summary>
    ''' GetFilesWithEvents calls this in its Finally block, so each search handle is released at
    ''' every recursion level, even on cancel or exception.
    ''' </summary>
    Private Declare Function FindClose Lib "kernel32.dll" (ByVal hFindFile As IntPtr) As Boolean

    ''' <summary>
    ''' Sizes the inline fileName buffer of WIN32_FIND_DATA.
    ''' </summary>
    Private Const MAX_PATH As Integer = 260

    'エラーが発生しました
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    ''' <summary>
    ''' Mirrors the FileAttributes values; the underscore is needed because ReadOnly is a VB
    ''' keyword.
    ''' </summary>
    Enum eAttribute As Long
        _ReadOnly = FileAttributes.ReadOnly
        Hidden = FileAttributes.Hidden
        System = FileAttributes.System
        Directory = FileAttributes.Directory
        Archive = FileAttributes.Archive
        Normal = FileAttributes.Normal
    End Enum

    ''' <summary>
    ''' Field order and sizes must match the native layout exactly, because Sequential layout maps
    ''' each field in turn. The FILETIME values are split into low/high Integer pairs and the size
    ''' into high/low halves. Moving or resizing any field shifts fileName and garbles the data.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure WIN32_FIND_DATA
        Public sfileAttributes As Integer
        Public creationTime_lowDateTime As Integer
        Public creationTime_highDateTime As Integer
        Public lastAccessTime_lowDateTime As Integer
        Public lastAccessTime_highDateTime As Integer
        Public lastWriteTime_lowDateTime As Integer
        Public lastWriteTime_highDateTime As Integer
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        ''' <summary>
        ''' Fixed inline buffer of MAX_PATH characters; TrimNull is applied before the name is used,
        ''' to cut it at the first null character if there is one.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Public fileName As String
        ''' <summary>
        ''' The 14-character alternate-name buffer that completes the native layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public alternateFileName As String
    End Structure

    ''' <summary>
    ''' Tags every value added to a row with AddData, so readers can tell the path, sizes,
    ''' attributes and dates apart.
    ''' </summary>
    Enum eProperty
        FullPath
        FileSize
        FolderSize
        Attribute
        CreationTime
        LastWriteTime
    End Enum

    ''' <summary>
    ''' Each value is a separate bit, so options combine with Or and are tested with (mask And bit)
    ''' = bit. Example: SearchSubFolder Or FileSize = 5; 5 And 4 = 4, so file sizes are read, but 5
    ''' And 2 = 0, so folders raise no event.
    ''' </summary>
    Enum eFindOption As Long
        None = 0
        SearchSubFolder = 1
        Folder = 2
        FileSize = 4
        FolderSize = 16
        Attribute = 32
        CreationTime = 64
        LastWriteTime = 256
    End Enum

    ''' <summary>
    ''' Raised for each matched file and, under the Folder option, for each folder; the first
    ''' argument is the bare name and the second is the folder that contains it.
    ''' </summary>
    Public Event eFindFile(ByRef vFileName As String, ByVal vFolderName As String)

    'SubFolder検索時 IncludeSunFolder指定時のみ検索
    'Folder 検索時 Folder指定時のみ検索
    'FileSize
    'FolderSize
    Private mData As DataClass
    ''' <summary>
    ''' Per-entry details for the event scan; ClearProperty resets the dates and size before each
    ''' entry.
    ''' </summary>
    Private mLastWriteTime As Date
    Private mCreationTime As Date
    Private mSize As Long
    Private mFs As FileStream
    Private mFindOption As Long
    Private mAttribute As eAttribute
    ''' <summary>
    ''' A handler sets this to stop the scan. GetFilesWithEvents never clears it, so the caller must
    ''' reset it before starting another scan.
    ''' </summary>
    Private mCancelGetFilesWithEvents As Boolean = False
    ''' <summary>
    ''' When True, the event scan handles folders only and skips every file.
    ''' </summary>
    Private mWithOutFile As Boolean = False

    Public Property WithOutFile() As Boolean

        Get
            Return mWithOutFile
        End Get
        Set(ByVal Value As Boolean)
            mWithOutFile = Value
        End Set

    End Property

    Public Property CreationTime() As Date

        Get
            Return mCreationTime
        End Get
        Set(ByVal Value As Date)
            mCreationTime = Value
        End Set

    End Property

    Public Property LastWriteTime() As Date

        Get
            Return mLastWriteTime
        End Get
        Set(ByVal Value As Date)
            mLastWriteTime = Value
        End Set

    End Property

    Public Property Size() As Long

        Get
            Return mSize
        End Get
        Set(ByVal Value As Long)
            mSize = Value
        End Set

    End Property

    ''' <summary>
    ''' Holds the raw sfileAttributes bits, which may combine several eAttribute values.
    ''' </summary>
    Public Property Attribute As Long

        Get
            Return mAttribute
        End Get
        Set(ByVal Value As Long)
            mAttribute = Value
        End Set

    End Property

    ''' <summary>
    ''' Flag values for FormatMessage; only FromSystem is passed here.
    ''' </summary>
    Public Enum FormatMessageOptions As Integer
        MaxWidthMask = &HFF
        AllocateBuffer = &H100
        IgnoreInserts = &H200
        FromString = &H400
        FromHModule = &H800
        FromSystem = &H1000
        ArgumentArray = &H2000
    End Enum

    ''' <summary>
    ''' Must be set before any search call, because every search method reads it.
    ''' </summary>
    Public Property FindOption() As eFindOption

        Get
            Return mFindOption
        End Get
        Set(ByVal Value As eFindOption)
            mFindOption = Value
        End Set

    End Property

    ''' <summary>
    ''' Returns the same DataClass each time; GetFiles and GetFolders fill it in place, so a later
    ''' call changes what earlier callers hold.
    ''' </summary>
    Public ReadOnly Property Data() As DataClass

        Get
            Return mData
        End Get

    End Property

    Public Property CancelGetFilesWithEvents() As Boolean

        Get
            Return mCancelGetFilesWithEvents
        End Get
        Set(ByVal Value As Boolean)
            mCancelGetFilesWithEvents = Value
        End Set

    End Property

    ' プラットフォーム呼び出し関数
    Private Declare Function FormatMessage Lib "Kernel32.dll" Alias "FormatMessageA" (ByVal dwFlags As FormatMessageOptions, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As StringBuilder, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer

    Public Sub New()

        mData = New DataClass

    End Sub

    ''' <summary>
    ''' Enumerates every entry with "*" and then applies the vFile patterns itself, so folders are
    ''' seen whatever the pattern is. Subfolders are visited depth-first in FindNextFile order, and
    ''' each level opens and closes its own handle.
    ''' </summary>
    Public Sub GetFilesWithEvents(ByRef vFolder As String, ByRef vFile As String)

        Dim wFindFileData As New WIN32_FIND_DATA
        Dim hFindFirstFile As Long : hFindFirstFile = FindFirstFile(Path.Combine(vFolder, "*"), wFindFileData)

        ' On failure, control falls to the Else branch, which builds a message from the system
        ' error.
        If hFindFirstFile <> INVALID_HANDLE_VALUE Then
            Try
                Do
                    ' Clearing first keeps dates and size from the previous entry out of this
                    ' entry's event.
                    ClearProperty()

                    ' Attributes are copied for folders and files alike, before any pattern check.
                    If (mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                        mAttribute = wFindFileData.sfileAttributes
                    End If

                    If (wFindFileData.sfileAttributes And FileAttributes.Directory) = FileAttributes.Directory Then

                        ' Skipping the "." and ".." entries stops the recursion from re-entering
                        ' the same folder or climbing to its parent without end.
                        If wFindFileData.fileName <> "." And wFindFileData.fileName <> ".." Then
                            Dim vFolderName As String = TrimNull(wFindFileData.fileName)
                            SetOptionOfDate(vFolder, vFolderName)

                            ' GetDirectorySize walks the whole subtree before the event is raised,
                            ' so this option can be slow on deep folders.
                            If (mFindOption And eFindOption.FolderSize) = eFindOption.FolderSize Then
                                Dim wDirectoryInfo As New DirectoryInfo(Path.Combine(vFolder, vFolderName))
                                mSize = GetDirectorySize(wDirectoryInfo)
                            End If

                            ' The folder event is raised before its contents are searched, so
                            ' handlers see a parent before its children; a cancel here returns
                            ' before any descent.
                            If (mFindOption And eFindOption.Folder) = eFindOption.Folder Then
                                RaiseEvent eFindFile(vFolderName, vFolder)
                                If mCancelGetFilesWithEvents Then
                                    Exit Sub
                                End If
                            End If

                            ' The descent happens whether or not the Folder option is set.
                            If (mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
                                GetFilesWithEvents(Path.Combine(vFolder, wFindFileData.fileName), vFile)
                                ' A cancel inside the subfolder ends this level too.
                                If mCancelGetFilesWithEvents Then
                                    Exit Sub
                                End If
                            End If
                        End If
                    ElseIf Not mWithOutFile Then
                        Dim vFileName As String = TrimNull(wFindFileData.fileName)
                        ' A list such as "*.txt;*.csv" gives two patterns, and they are tried in
                        ' order.
                        Dim wPatterns As String() = vFile.Split(";")

                        For Each wPattern As String In wPatterns

                            ' Upper-casing both sides makes Like ignore case: "Data.TXT" becomes
                            ' "DATA.TXT", which matches "*.TXT".
                            If vFileName.ToUpper Like wPattern.ToUpper Then

                                SetOptionOfDate(vFolder, vFileName)

                                If (mFindOption And eFindOption.FileSize) = eFindOption.FileSize Then
                                    Dim wFileInfo As New FileInfo(Path.Combine(vFolder, vFileName))
                                    mSize = wFileInfo.Length
                                End If

                                RaiseEvent eFindFile(vFileName, vFolder)
                                If mCancelGetFilesWithEvents Then
                                    Exit Sub
                                Else
                                    ' Stops at the first matching pattern, so a file that matches
                                    ' two patterns raises only one event.
                                    Exit For
                                End If

                            End If
                        Next
                    End If

                Loop While FindNextFile(hFindFirstFile, wFindFileData)
            Catch ex As Exception
                ' Errors from handlers, file access or recursion reach the caller as a plain
                ' Exception that carries only the message.
                Throw New Exception(ex.Message)
            Finally
                ' Runs on normal completion, on a cancel's Exit Sub and on exceptions.
                FindClose(hFindFirstFile)
            End Try
        Else
            '******************************************************
            ' エラーメッセージの作成
            Dim lErrorCode As Integer
            ' エラーメッセージの組み立て
            Dim wErrorMessage As New StringBuilder(255)
            ' VB Declare statements record the last Win32 error, so the code of the failed
            ' FindFirstFile is available here.
            lErrorCode = Marshal.GetLastWin32Error

            'エラーコード
            If lErrorCode <> 0 Then

                ' Writes the system message text into wErrorMessage, up to its 255-character
                ' capacity; when the code is 0 the text stays empty.
                FormatMessage(FormatMessageOptions.FromSystem, IntPtr.Zero, lErrorCode, 0, wErrorMessage, wErrorMessage.Capacity, IntPtr.Zero)
            End If

            ' メッセージの判定
            Throw New Exception("ファイル検索でエラーが発生しました。" + wErrorMessage.ToString + "Path=""" + Path.Combine(vFolder, "*") + """")

        End If

    End Sub

    ''' <summary>
    ''' Used by the event scan: stores the requested dates in the properties the handler reads.
    ''' </summary>
    Private Sub SetOptionOfDate(ByRef vFolderName As String, ByRef vFileName As String)

        If (mFindOption And eFindOption.CreationTime) = eFindOption.CreationTime Then
            mCreationTime = File.GetCreationTime(Path.Combine(vFolderName, vFileName))
        End If

        If (mFindOption And eFindOption.LastWriteTime) = eFindOption.LastWriteTime Then
            mLastWriteTime = File.GetLastWriteTime(Path.Combine(vFolderName, vFileName))
        End If

    End Sub

    ''' <summary>
    ''' Used by the DataClass searches: appends the requested dates to the given row as strings in
    ''' "yyyy/MM/dd HH:mm:ss" form.
    ''' </summary>
    Private Sub SetOptionOfDate2(ByRef vThread As DataClass, ByRef vFullPath As String)

        If (mFindOption And eFindOption.CreationTime) = eFindOption.CreationTime Then
            vThread.AddData(Format((File.GetCreationTime(vFullPath)), "yyyy/MM/dd HH:mm:ss"), eProperty.CreationTime)
        End If

        If (mFindOption And eFindOption.LastWriteTime) = eFindOption.LastWriteTime Then
            vThread.AddData(Format((File.GetLastWriteTime(vFullPath)), "yyyy/MM/dd HH:mm:ss"), eProperty.LastWriteTime)
        End If

    End Sub

    ''' <summary>
    ''' 1900/01/01 marks a date that was not gathered. mAttribute is not reset, so without the
    ''' Attribute option it keeps its last value.
    ''' </summary>
    Private Sub ClearProperty()

        mCreationTime = CDate("1900/01/01")
        mLastWriteTime = CDate("1900/01/01")
        mSize = 0

    End Sub

    ''' <summary>
    ''' Always clears earlier results first.
    ''' </summary>
    Public Function GetFiles(ByVal vFolder As String, ByVal vFile As String) As DataClass

        Return GetFilesSub(vFolder, vFile, True)

    End Function

    ''' <summary>
    ''' Passing vClear = False appends, so results from several folders can build up in one Data.
    ''' </summary>
    Public Function GetFiles(ByVal vFolder As String, ByVal vFile As String, ByVal vClear As Boolean) As DataClass

        Return GetFilesSub(vFolder, vFile, vClear)

    End Function

    ''' <summary>
    ''' Runs one directory search per pattern, so a file that matches two patterns yields two rows.
    ''' Each row holds FullPath first, then dates, size and attributes in that order, as the options
    ''' allow.
    ''' </summary>
    Public Function GetFilesSub(ByVal vFolder As String, ByVal vFile As String, ByVal vClear As Boolean) As DataClass

        If vClear Then
            mData.Clear()
        End If

        Dim wOption As SearchOption

        If (mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
            wOption = SearchOption.AllDirectories
        Else
            wOption = SearchOption.TopDirectoryOnly
        End If

        Dim wPatterns As String() = vFile.Split(";")

        For Each wPattern As String In wPatterns

            ' Directory.GetFiles builds the whole array before the loop starts, so one unreadable
            ' folder throws and ends the call with no rows added for that pattern.
            For Each wPath As String In Directory.GetFiles(vFolder, wPattern, wOption)
                Dim wThread As DataClass = mData.CreateThread("")
                With wThread
                    .AddData(wPath, eProperty.FullPath)

                    SetOptionOfDate2(wThread, wPath)

                    If (mFindOption And eFindOption.FileSize) = eFindOption.FileSize Then
                        Dim wFileInfo As New FileInfo(wPath)
                        .AddData(wFileInfo.Length, eProperty.FileSize)
                    End If

                    If (mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                        Dim wFileInfo As New FileInfo(wPath)
                        .AddData(wFileInfo.Attributes, eProperty.Attribute)
                    End If

                End With
            Next
        Next

        Return mData

    End Function

    ''' <summary>
    ''' Always clears Data first. vFolderName filters only the top level; under AllDirectories,
    ''' every folder below a match is included through "*".
    ''' </summary>
    Public Function GetFolders(ByVal vFolder As String, Optional ByVal vFolderName As String = "*", Optional ByVal vSort As Boolean = False) As DataClass

        mData.Clear()

        Dim wOption As SearchOption

        If (mFindOption And eFindOption.SearchSubFolder) = eFindOption.SearchSubFolder Then
            wOption = SearchOption.AllDirectories
        Else
            wOption = SearchOption.TopDirectoryOnly
        End If

        If vSort Then
            ' A Japanese-culture comparer that ignores case. Sorting happens inside the top list
            ' and inside each subtree list separately, so each top folder is followed by its own
            ' sorted descendants.
            Dim wComparer As StringComparer = StringComparer.Create(New System.Globalization.CultureInfo("ja-JP"), True)
            Dim wResults As New ArrayList(Directory.GetDirectories(vFolder, vFolderName))
            wResults.Sort(wComparer)

            For Each wFolderPath As String In wResults

                GetFoldersSub(wFolderPath)

                ' With AllDirectories, GetDirectories returns the whole subtree below this folder
                ' as one flat list.
                If (wOption = SearchOption.AllDirectories) Then
                    Dim wSubResults As New ArrayList(Directory.GetDirectories(wFolderPath, "*", wOption))
                    wSubResults.Sort(wComparer)

                    For Each wSubFolderPath As String In wSubResults
                        GetFoldersSub(wSubFolderPath)
                    Next

                End If

            Next

        Else
            ' Same walk as above, in the order the file system returns.
            For Each wFolderPath As String In Directory.GetDirectories(vFolder, vFolderName)

                GetFoldersSub(wFolderPath)

                If (wOption = SearchOption.AllDirectories) Then
                    For Each wSubFolderPath As String In Directory.GetDirectories(wFolderPath, "*", wOption)
                        GetFoldersSub(wSubFolderPath)
                    Next
                End If

            Next
        End If

        Return mData

    End Function

    ''' <summary>
    ''' Adds one row per folder: path, dates, then size and attributes as the options allow.
    ''' </summary>
    Private Sub GetFoldersSub(ByVal vPath As String)

        Dim wThread As DataClass = mData.CreateThread("")
        With wThread

            .AddData(vPath, eProperty.FullPath)

            SetOptionOfDate2(wThread, vPath)

            If (mFindOption And eFindOption.FolderSize) = eFindOption.FolderSize Then
                Dim wDirectoryInfo As New DirectoryInfo(vPath)
                .AddData(GetDirectorySize(wDirectoryInfo), eProperty.FolderSize)
            End If

            If (mFindOption And eFindOption.Attribute) = eFindOption.Attribute Then
                Dim wFileInfo As New FileInfo(vPath)
                .AddData(wFileInfo.Attributes, eProperty.Attribute)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Adds the lengths of all files in the tree by recursion; an empty folder gives 0. Example:
    ''' files of 100 and 200 bytes plus a subfolder holding 50 bytes give 350.
    ''' </summary>
    Private Function GetDirectorySize(ByVal vDirInfo As DirectoryInfo) As Long

        Dim wSize As Long = 0

        For Each vFINFO As FileInfo In vDirInfo.GetFiles()
            wSize += vFINFO.Length
        Next

        For Each wSubDirInfo As DirectoryInfo In vDirInfo.GetDirectories()
            wSize += GetDirectorySize(wSubDirInfo)
        Next

        Return wSize

    End Function

    ''' <summary>
    ''' Retries every 100 ms up to vSecond * 10 attempts; the default of 5 allows 50 tries, about 5
    ''' seconds plus the time the calls take. The destination folder is created first. If every try
    ''' fails, error 6800 is raised with the last message and both paths.
    ''' </summary>
    Public Shared Sub MoveFile(ByVal vSource As String, ByVal vDestination As String, Optional ByVal vSecond As Double = 5)

        Dim wSuccess As Boolean = False
        Dim wCount As Integer
        Dim wMessage As String = ""
        Dim wPath As String = Path.GetDirectoryName(vDestination)
        Do
            Try
                If Not Directory.Exists(wPath) Then
                    Directory.CreateDirectory(wPath)
                End If

                File.Move(vSource, vDestination)
                wSuccess = True
            Catch ex As Exception
                ' The count grows only on failure, and a success ends the loop at once.
                wCount += 1
                Thread.Sleep(100)
                wMessage = ex.Message
            End Try
        Loop Until wSuccess Or wCount >= vSecond * 10

        If Not wSuccess Then
            Err.Raise(6800, , "MoveFile( " + wMessage + " )" + _
                  "  SourceFileName = """ + vSource + """" + _
                  " DestinationFileName = """ + vDestination + """")
        End If

    End Sub

    ''' <summary>
    ''' Same retry scheme as MoveFile. File.Copy without overwrite fails while the destination
    ''' exists, so an existing target uses up every retry and then raises the error.
    ''' </summary>
    Public Shared Sub CopyFile(ByVal vSource As String, ByVal vDestination As String, Optional ByVal vSecond As Double = 5)

        Dim wSuccess As Boolean = False
        Dim wCount As Integer
        Dim wMessage As String = ""
        Dim wPath As String = Path.GetDirectoryName(vDestination)
        Do
            Try
                If Not Directory.Exists(wPath) Then
                    Directory.CreateDirectory(wPath)
                End If

                File.Copy(vSource, vDestination)
                wSuccess = True
            Catch ex As Exception
                wCount += 1
                Thread.Sleep(100)
                wMessage = ex.Message
            End Try
        Loop Until wSuccess Or wCount >= vSecond * 10

        If Not wSuccess Then
            Err.Raise(6800, , "CopyFile( " + wMessage + " )" + _
                  "  SourceFileName = """ + vSource + """" + _
                  " DestinationFileName = """ + vDestination + """")
        End If

    End Sub

    ''' <summary>
    ''' File.Delete does not throw for a missing file, so a target that is already gone counts as a
    ''' success on the first try.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal vTarget As String, Optional ByVal vSecond As Double = 5)

        Dim wSuccess As Boolean = False
        Dim wCount As Integer
        Dim wMessage As String = ""
        Do
            Try
                File.Delete(vTarget)
                wSuccess = True
            Catch ex As Exception
                wCount += 1
                Thread.Sleep(100)
                wMessage = ex.Message
            End Try
        Loop Until wSuccess Or wCount >= vSecond * 10

        If Not wSuccess Then
            Err.Raise(6800, , "DeleteFile( " + wMessage + " )")
        End If

    End Sub

    ''' <summary>
    ''' Directory.Delete without recursion removes only empty folders; a folder with contents fails
    ''' on every retry until time runs out.
    ''' </summary>
    Public Shared Sub DeleteFolder(ByVal vTarget As String, Optional ByVal vSecond As Double = 5)

        Dim wSuccess As Boolean = False
        Dim wCount As Integer
        Dim wMessage As String = ""
        Do
            Try
                Directory.Delete(vTarget)
                wSuccess = True
            Catch ex As Exception
                wCount += 1
                Thread.Sleep(100)
                wMessage = ex.Message
            End Try
        Loop Until wSuccess Or wCount >= vSecond * 10

        If Not wSuccess Then
            Err.Raise(6800, , "DeleteFolder( " + wMessage + " )")
        End If

    End Sub

    ''' <summary>
    ''' Removes the folder and everything in it; its error text uses the DeleteFolder label.
    ''' </summary>
    Public Shared Sub DeleteFolderAllContents(ByVal vTarget As String, Optional ByVal vSecond As Double = 5)

        Dim wSuccess As Boolean = False
        Dim wCount As Integer
        Dim wMessage As String = ""
        Do
            Try
                My.Computer.FileSystem.DeleteDirectory(vTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                wSuccess = True
            Catch ex As Exception
                wCount += 1
                Thread.Sleep(100)
                wMessage = ex.Message
            End Try
        Loop Until wSuccess Or wCount >= vSecond * 10

        If Not wSuccess Then
            Err.Raise(6800, , "DeleteFolder( " + wMessage + " )")
        End If

    End Sub

    '5秒間ファイルが更新されていない場合出力されたファイルがあると判断しtrueを返す

    Public Shared Function FileSizeCheck(ByRef vFileName As String, Optional ByRef vSecond As Integer = 5) As Boolean

        ' Reads FileLen every 200 ms for vSecond * 5 samples (25 with the default, about 5
        ' seconds) and returns True only if every sample equals the first. A vSecond of 0 or less
        ' takes no samples and returns True. A missing file makes FileLen throw.
        Dim wCol As New Collection
        Dim vCount As Integer = vSecond * 5

        For wLoop As Integer = 1 To vCount

            wCol.Add(FileLen(vFileName))

            Thread.Sleep(200)

        Next

        With wCol

            For wLoop As Integer = 1 To .Count

                ' Collection items are 1-based; each sample is compared with the first.
                If CLng(.Item(1)) <> CLng(.Item(wLoop)) Then

                    Return False

                End If

            Next

        End With

        Return True

    End Function

    Public Shared Function GetSpecialFolder(ByVal vName As Environment.SpecialFolder) As String

        Return Environment.GetFolderPath(vName)

    End Function

    ''' <summary>
    ''' Removes the characters Windows forbids in file names, plus tabs and line breaks, then trims
    ''' spaces at both ends: "a:b?.txt " becomes "ab.txt".
    ''' </summary>
    Public Shared Function DeleteCanNotUseFileName(ByRef vName As String) As String

        Dim wSB As New StringBuilder(vName)
        wSB.Replace("\", "")
        wSB.Replace("/", "")
        wSB.Replace(":", "")
        wSB.Replace("*", "")
        wSB.Replace("?", "")
        wSB.Replace("""", "")
        wSB.Replace("<", "")
        wSB.Replace(">", "")
        wSB.Replace("|", "")
        wSB.Replace(vbCrLf, "")
        wSB.Replace(vbTab, "")
        wSB.Replace(vbCr, "")
        wSB.Replace(vbLf, "")

        Return Trim(wSB.ToString)

    End Function

    ''' <summary>
    ''' Like DeleteCanNotUseFileName, but it keeps backslashes and sets aside a leading drive prefix
    ''' so its colon survives: "C:\a:b\c?.txt" becomes "C:\ab\c.txt".
    ''' </summary>
    Public Shared Function DeleteCanNotUseFilePath(ByRef vPath As String) As String

        Dim wSB As StringBuilder

        If vPath.Length > 1 AndAlso vPath.Substring(1, 1) = ":" Then
            wSB = New StringBuilder(vPath.Substring(2))
        Else
            wSB = New StringBuilder(vPath)
        End If

        wSB.Replace("/", "")
        wSB.Replace(":", "")
        wSB.Replace("*", "")
        wSB.Replace("?", "")
        wSB.Replace("""", "")
        wSB.Replace("<", "")
        wSB.Replace(">", "")
        wSB.Replace("|", "")
        wSB.Replace(vbCrLf, "")
        wSB.Replace(vbTab, "")
        wSB.Replace(vbCr, "")
        wSB.Replace(vbLf, "")

        ' Puts the saved drive prefix back in front of the cleaned remainder.
        If vPath.Length > 1 AndAlso vPath.Substring(1, 1) = ":" Then
            wSB.Insert(0, vPath.Substring(0, 2))
        End If

        Return Trim(wSB.ToString)

    End Function

    ''' <summary>
    ''' FileShare.None makes other opens of the file fail until UnLockFile runs. Each LockFile must
    ''' be followed by UnLockFile before the next call, because the field holds one stream.
    ''' </summary>
    Public Sub LockFile(ByVal vTarget As String)

        mFs = New FileStream(vTarget, FileMode.Open, FileAccess.ReadWrite, FileShare.None)

    End Sub

    Public Sub UnLockFile()

        ' Calling this before LockFile fails, because mFs is still Nothing.
        mFs.Close()

    End Sub


    ''' <summary>
    ''' Splits the full path, finds an unused name in the same folder, and returns the combined full
    ''' path.
    ''' </summary>
    Public Shared Function CreateFileName(ByVal aFullPath As String) As String

        Dim wPath As String = Path.GetDirectoryName(aFullPath)
        Dim wName As String = Path.GetFileName(aFullPath)

        Return Path.Combine(wPath, CreateFileName(wName, wPath))

    End Function

    ''' <summary>
    ''' ファイル名の変更（重複チェック）
    ''' </summary>
    ''' <param name="aFileName">ファイル名</param>
    ''' <param name="aPathName">パス名</param>
    Public Shared Function CreateFileName(ByVal aFileName As String, _
                                          ByVal aPathName As String) As String

        ' The suffix is always built from the original base name, so suffixes never stack: when
        ' "report.txt" exists it tries "report_0001.txt", then "report_0002.txt", and so on.
        Dim wPathName As String = aPathName
        Dim wFileName As String = aFileName

        Dim wBase As String = Path.GetFileNameWithoutExtension(aFileName)
        Dim wExtension As String = Path.GetExtension(wFileName)

        Dim i As Long = 1

        ' The loop ends at the first name that does not exist; if the name given is free, it is
        ' returned unchanged.
        While File.Exists(Path.Combine(wPathName, wFileName))

            wFileName = wBase + "_" + Format(i, "0000") + wExtension

            i = i + 1

        End While

        Return wFileName

    End Function

    ''' <summary>
    ''' フォルダー名の変更（重複チェック）
    ''' </summary>
    ''' <param name="aFolderName">フォルダー名</param>
    Public Shared Function CreateFolderName(ByRef aFolderName As String) As String

        ' Works like CreateFileName on the whole folder path: "out" becomes "out_0001", then
        ' "out_0002".
        Dim wFolderName As String = aFolderName
        Dim i As Long = 1

        While Directory.Exists(wFolderName)

            wFolderName = aFolderName + "_" + Format(i, "0000")

            i = i + 1

        End While

        Return wFolderName

    End Function

    ''' <summary>
    ''' 末尾に\があるかを確認し、無い場合付ける
    ''' </summary>
    ''' <param name="vPathName">パスの文字列</param>
    Public Shared Function AddYen(ByRef vPathName As String) As String

        ' An empty string becomes "\".
        If Right(vPathName, 1) <> "\" Then
            'フォルダに\がついていない場合
            Return (vPathName + "\")
        Else
            Return vPathName
        End If

    End Function

    ''' <summary>
    ''' 末尾に\を取る
    ''' </summary>
    ''' <param name="vPathName">パスの文字列</param>
    Public Shared Function DelYen(ByRef vPathName As String) As String

        ' Removes every trailing backslash, not just one: "C:\dir\\" becomes "C:\dir", and "\"
        ' becomes "".
        Dim wStr As String = vPathName

        While Right(wStr, 1) = "\"

            wStr = Left(wStr, Len(wStr) - 1)

        End While

        Return wStr

    End Function

    ''' <summary>
    ''' サイズをKB表示に変換（3桁スペラを追加）
    ''' </summary>
    ''' <param name="vSize">ファイルのサイズ</param>
    Public Shared Function ChangeKbSize(ByRef vSize As Integer) As String

        Dim wSize As String

        ' Anything under 1000, including 0, shows as "1KB"; above that, integer division by 1000
        ' truncates: 1999 gives "1KB" and 1234567 gives "1,234KB".
        If vSize < 1000 Then
            wSize = "1KB"
        Else
            wSize = Format(vSize \ 1000, "#,##0") + "KB"
        End If

        Return wSize

    End Function

    Public Function TrimNull(ByVal sFileName As String) As String

        ' InStr is 1-based, so a null at position i leaves i - 1 characters before it: for "abc"
        ' followed by a null, i is 4 and the result is "abc".
        Dim i As Long : i = InStr(1, sFileName, vbNullChar)

        If i = 0 Then
            Return sFileName
        Else
            If i - 1 > sFileName.Length Then
                Return sFileName.Substring(0, sFileName.Length)
            Else
                Return sFileName.Substring(0, i - 1)
            End If
        End If

    End Function

    ''' <summary>
    ''' Limits the length to the text's length, so ("abc", 5) returns "abc"; a negative nLen throws
    ''' from Substring.
    ''' </summary>
    Public Function tLeft(ByVal sText As String, ByVal nLen As Integer) As String
        If nLen > sText.Length Then
            nLen = sText.Length
        End If
        Return sText.Substring(0, nLen)
    End Function

End Class
End Namespace
