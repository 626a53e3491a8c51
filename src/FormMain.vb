' Builds an HTML report from a settings input, which is either an .ini file or a database file
' with one specific name, and runs either from this window or from the command line. In the
' window, dropping a file fills the input and default output paths, and the button runs
' WriteReportMain on a worker thread. Form and control values are kept in a per-user settings
' file, read on Load and written on close. RunCli builds a hidden form with mHeadless set, fills
' its controls from the arguments, runs the same WriteReportMain, and pumps messages until it
' ends. It then judges success from the status label and the output file. WriteReportMain checks
' the output path on the UI thread, fills the DataClass or TreeDBClass fields for the input's
' kind, and then calls the matching write routine.
Imports System.IO
Imports DocumentToolOfeDocArrangement.BelvoRo.VB
Imports System.Threading

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    Private mIniFilePath As String
    ''' <summary>
    ''' Holds the saved form and control values under the section "Setting"; LoadSetting and
    ''' SaveSetting both pass through it.
    ''' </summary>
    Private mSetting As New DataClass
    ''' <summary>
    ''' Opened for each database run and disconnected in WriteReportMain's Finally; the schedule
    ''' connection is Nothing when its file is absent.
    ''' </summary>
    Private mA2Setting As TreeDBClass
    Private mA2ScheduleSetting As TreeDBClass
    ''' <summary>
    ''' Each .ini run replaces these with new sets, and four of them are loaded from the section of
    ''' the same name; mDataFolderTree is only created here.
    ''' </summary>
    Private mDataBasicSet As DataClass
    Private mDataProcSet As DataClass
    Private mDataProcPropertySet As DataClass
    Private mDataDetailSet As DataClass
    Private mDataFolderTree As DataClass
    ''' <summary>
    ''' Set only by RunCli; when True, Load returns at once and reads no saved settings.
    ''' </summary>
    Private mHeadless As Boolean = False

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel1 As Panel
    Friend WithEvents txtIniFilePath As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents txtOutputFilePath As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Panel3 As Panel
    Friend WithEvents txtTopFolderPath As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents btnWriteReport As Button
    Friend WithEvents chkFolder As CheckBox
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents lblStatus As ToolStripStatusLabel

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "ドラッグドロップ"
    Private Sub txtIniFilePath_DragDrop(sender As Object, e As DragEventArgs) Handles txtIniFilePath.DragDrop
        Try
            ' DragEnter allows only file drops, so the data is a path array; when several files
            ' are dropped, only the first one is used.
            Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
            If files.Length >= 1 Then
                Me.txtIniFilePath.Text = Path.GetFullPath(files(0))
                ' Any output path typed earlier is replaced by a default file beside the dropped
                ' input.
                Me.txtOutputFilePath.Text = Path.Combine(Path.GetDirectoryName(Me.txtIniFilePath.Text), "eDocArrangement仕様書.html")
            End If
        Catch ex As Exception
            Me.Invoke(Sub()
                          MessageBoxEx.Show(Me, ex.Message, "DocumentToolOfeDocArrangement", ex)
                      End Sub)
        End Try
    End Sub

    Private Sub txtIniFilePath_DragEnter(sender As Object, e As DragEventArgs) Handles txtIniFilePath.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
#End Region

#Region "設定保存"
    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If mHeadless Then
            Return
        End If

        ' The folder is created on every start, which does nothing if it exists; without a saved
        ' file, the controls keep their designer values.
        mIniFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BelvoRo\eDocArrangementTool\DocumentToolOfeDocArrangement.txt"
        Directory.CreateDirectory(Path.GetDirectoryName(mIniFilePath))
        If File.Exists(mIniFilePath) = True Then
            LoadSetting()
        End If
    End Sub

    Private Sub FormMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        SaveSetting()
    End Sub

    Private Sub LoadSetting()
        Try
            Dim dataSaveLoal As New DataSaveLoadClass
            Dim ctrlSaveLoad As New CtrlSaveLoadClass(Me)

            ' The file is read into mSetting before the controls pull their values, because
            ' ctrlSaveLoad.Load reads from mSetting.
            dataSaveLoal.Load(mSetting, mIniFilePath, "Setting")

            ' These names must match the list in SaveSetting, so the same keys are written and
            ' read back.
            With ctrlSaveLoad.Group("DefaultGroup")
                .AddControlName("FormMain")
                .AddControlName("txtTopFolderPath")
                .AddControlName("txtOutputFilePath")
                .AddControlName("txtIniFilePath")
                .AddControlName("chkFolder")
            End With
            ctrlSaveLoad.Load(mSetting, "", Nothing)
        Catch ex As Exception
            Me.Invoke(Sub()
                          MessageBoxEx.Show(Me, ex.Message, "DocumentToolOfeDocArrangement", ex)
                      End Sub)
        End Try
    End Sub


    Private Sub SaveSetting()
        Try
            Dim dataSaveLoal As New DataSaveLoadClass
            Dim ctrlSaveLoad As New CtrlSaveLoadClass(Me)

            With ctrlSaveLoad.Group("DefaultGroup")
                .AddControlName("FormMain")
                .AddControlName("txtTopFolderPath")
                .AddControlName("txtOutputFilePath")
                .AddControlName("txtIniFilePath")
                .AddControlName("chkFolder")
            End With
            ' This runs in the reverse order to LoadSetting: the controls are written into
            ' mSetting first, then mSetting is written to the file.
            ctrlSaveLoad.Save(mSetting, "", Nothing)

            dataSaveLoal.Save(mSetting, mIniFilePath, "Setting")
        Catch ex As Exception
            Me.Invoke(Sub()
                          MessageBoxEx.Show(Me, ex.Message, "DocumentToolOfeDocArrangement", ex)
                      End Sub)
        End Try
    End Sub

#End Region

#Region "書き込み"
    Private Sub btnWriteReport_Click(sender As Object, e As EventArgs) Handles btnWriteReport.Click
        ' The report runs off the UI thread so the window stays responsive. Dialogs are marshalled
        ' back through Invoke. The button stays disabled until the run ends, so no second run
        ' starts beside it.
        btnWriteReport.Enabled = False
        Task.Run(Sub()
                     WriteReportMain()
                     Me.Invoke(Sub() btnWriteReport.Enabled = True)
                 End Sub)
    End Sub

    ''' <summary>
    ''' コマンドライン実行（無人・単一スレッド）。終了コードを返す。
    ''' </summary>
    Public Shared Function RunCli(args As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Integer
        ' "/nofolder" may stand anywhere and matches in any case; the other arguments keep their
        ' order. For example, "a.db /NOFOLDER out.html" gives input a.db, output out.html and
        ' noFolder True. Positionals after the second are ignored.
        Dim noFolder As Boolean = False
        Dim positional As New List(Of String)
        For Each arg In args
            If String.Equals(arg, "/nofolder", StringComparison.OrdinalIgnoreCase) Then
                noFolder = True
            Else
                positional.Add(arg)
            End If
        Next

        If positional.Count < 1 Then
            Console.Error.WriteLine("使い方: DocumentToolOfeDocArrangement.exe <入力(.db|.ini)> [出力(.html)] [/nofolder]")
            ' Exit codes are 2 for a usage error or a missing input, 1 for a failed write, and 0
            ' for success.
            Return 2
        End If

        Dim inputPath As String = positional(0)
        If Not File.Exists(inputPath) Then
            Console.Error.WriteLine(inputPath & " が見つかりません。")
            Return 2
        End If

        Dim outputPath As String
        If positional.Count >= 2 Then
            outputPath = positional(1)
        Else
            ' The input is made full first, so a bare name such as "x.ini" yields the current
            ' folder rather than an empty directory.
            outputPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(inputPath)), "eDocArrangement仕様書.html")
        End If

        ' 出力フォルダが無ければ作成
        Dim outDir As String = Path.GetDirectoryName(Path.GetFullPath(outputPath))
        ' The empty check skips creation when the path has no parent folder, such as a drive root.
        If outDir <> "" AndAlso Not Directory.Exists(outDir) Then
            Directory.CreateDirectory(outDir)
        End If

        ' 無人運転の設定
        MessageBoxEx.Suppress = True
        Control.CheckForIllegalCrossThreadCalls = False   ' バックグラウンドスレッドからのUI更新を許容
        Dim frm As New FormMain
        frm.mHeadless = True          ' ロード時の設定読込をスキップ
        Dim h As IntPtr = frm.Handle  ' ハンドルを作っておく（Task.Run内のInvokeが必要なため）
        frm.txtIniFilePath.Text = inputPath
        ' A bare file name is made full, so the output folder check finds its folder.
        frm.txtOutputFilePath.Text = Path.GetFullPath(outputPath)
        frm.chkFolder.Checked = noFolder

        ' バックグラウンドスレッドで処理し、メインスレッドをメッセージループに空回しする
        Dim finished As Boolean = False
        ' finished is set by the worker and polled here; DoEvents lets the worker's Me.Invoke
        ' calls run on this thread, and without it the first Invoke would wait forever.
        Task.Run(Sub()
                     frm.WriteReportMain()
                     finished = True
                 End Sub)

        Console.Out.WriteLine("出力中: " & outputPath)
        While Not finished
            Application.DoEvents()
            Thread.Sleep(20)
        End While

        ' 成否判定: 出力ファイルの存在・サイズ
        ' The status line tells this run's success apart from a file left by an earlier run.
        Dim ok As Boolean = frm.lblStatus.Text = frm.txtOutputFilePath.Text & "に出力しました。" AndAlso File.Exists(outputPath) AndAlso New FileInfo(outputPath).Length > 0
        Try
            ' An error during disposal is ignored, so it cannot change the exit code.
            frm.Dispose()
        Catch
        End Try

        If ok Then
            Console.Out.WriteLine("完了: " & outputPath & " (" & New FileInfo(outputPath).Length.ToString("#,0") & " bytes)")
            Return 0
        Else
            ' Any text MessageBoxEx recorded while suppressed is echoed to standard error, so the
            ' cause is not lost.
            If MessageBoxEx.LastMessage IsNot Nothing Then
                Console.Error.WriteLine("エラー: " & MessageBoxEx.LastMessage)
            End If
            Console.Error.WriteLine("出力に失敗しました。")
            Return 1
        End If
    End Function

    Private Sub WriteReportMain()
        Dim iniFilePath As String = Me.txtIniFilePath.Text
        Try
            Dim canWrite As Boolean = False
            ' The checks run through Invoke because they read and write controls. Return only
            ' leaves the lambda, so canWrite carries the result out.
            Me.Invoke(Sub()
                          If Directory.Exists(Path.GetDirectoryName(Me.txtOutputFilePath.Text)) = False Then
                              MessageBoxEx.Show(Me, "出力ファイルのフォルダが存在しません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                              Me.lblStatus.Text = ""
                              Return
                          End If

                          ' GetFileName is empty when the path ends in a separator, as in
                          ' "C:\out\".
                          If Path.GetFileName(Me.txtOutputFilePath.Text) = "" Then
                              MessageBoxEx.Show(Me, "出力ファイルが指定されていません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                              Me.lblStatus.Text = ""
                              Return
                          End If

                          Me.lblStatus.Text = "出力中..."
                          canWrite = True
                      End Sub)
            If canWrite = False Then
                Return
            End If

            ' Inputs that match neither branch write nothing and leave the status at "出力中...", so
            ' RunCli reports failure.
            If Path.GetExtension(iniFilePath).ToLower = ".ini" Then
                Dim datasaveLoad As New DataSaveLoadClass
                mDataBasicSet = New DataClass
                mDataProcSet = New DataClass
                mDataProcPropertySet = New DataClass
                mDataDetailSet = New DataClass
                mDataFolderTree = New DataClass

                datasaveLoad.Load(mDataBasicSet, iniFilePath, "BasicSet")
                datasaveLoad.Load(mDataProcSet, iniFilePath, "ProcSet")
                datasaveLoad.Load(mDataProcPropertySet, iniFilePath, "ProcPropertySet")
                datasaveLoad.Load(mDataDetailSet, iniFilePath, "DetailSet")

                writeHtml()

            ElseIf Path.GetFileName(iniFilePath).ToLower = "edocarrangement2.db" Then
                If File.Exists(iniFilePath) = False Then
                    Me.Invoke(Sub()
                                  MessageBoxEx.Show(Me, iniFilePath & " が見つかりません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                              End Sub)
                    Return
                End If

                Dim a2ParentFolderPath As String = Path.GetDirectoryName(iniFilePath)

                ' A missing schedule file only warns, and the report is still written without the
                ' schedule settings; under RunCli the dialog is suppressed.
                If File.Exists(Path.Combine(a2ParentFolderPath, "eDocArrangement2Schedule.db")) = False Then
                    Me.Invoke(Sub()
                                  MessageBoxEx.Show(Me, "eDocArrangement2Schedule.dbが見つかりません。" & Environment.NewLine &
                                                    "eDocArrangement2.dbと同じフォルダに配置してください。" & Environment.NewLine &
                                                    "配置せず出力した場合はスケジュール設定が出力されません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                              End Sub)
                    mA2ScheduleSetting = Nothing
                Else
                    mA2ScheduleSetting = New TreeDBClass(Path.Combine(a2ParentFolderPath, "eDocArrangement2Schedule.db"), 10000)
                End If

                ' Both connections are closed even when opening the input fails; mA2Setting is
                ' Nothing then on a first run.
                Try
                    mA2Setting = New TreeDBClass(iniFilePath, 10000)
                    writeHtmlA2()
                Finally
                    If mA2ScheduleSetting IsNot Nothing Then
                        mA2ScheduleSetting.Disconnect()
                    End If

                    mA2Setting?.Disconnect()
                End Try
            End If
        Catch ex As Exception
            ' Clearing the status makes RunCli's success check fail even if an older output file
            ' exists.
            Me.Invoke(Sub()
                          MessageBoxEx.Show(Me, ex.Message, "DocumentToolOfeDocArrangement", ex)
                          Me.lblStatus.Text = ""
                      End Sub)
        End Try
    End Sub
#End Region
End Class
