Imports System.IO
Imports System.Text.RegularExpressions
Imports DocumentToolOfeDocArrangement.BelvoRo.VB

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fills aData with a tree rooted at the top folder; returns False after telling the user if
    ''' that folder is blank or missing.
    ''' </summary>
    Private Function SetFolderTreeData(aData As DataClass) As Boolean
        ' Each guard below clears lblStatus and returns False before anything is added, so on
        ' failure aData is left as the caller passed it.
        If txtTopFolderPath.Text = "" Then
            ' Invoke runs the dialog on the UI thread so this can be called from a worker; it
            ' waits until the box is closed.
            Invoke(
                Sub()
                    MessageBoxEx.Show(Me, "トップフォルダが指定されていません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                    lblStatus.Text = ""
                End Sub)
            Return False
        End If
        If Not Directory.Exists(txtTopFolderPath.Text) Then
            Invoke(
                Sub()
                    MessageBoxEx.Show(Me, "トップフォルダが見つかりません。", "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                    lblStatus.Text = ""
                End Sub)
            Return False
        End If
        ' Folders and files are gathered into the same lFileSystem.Data. The one sorted pass below
        ' then handles both kinds, telling them apart by the attribute column.
        Dim lFileSystem As New FileSystemClass
        With lFileSystem
            .FindOption = FileSystemClass.eFindOption.Folder + FileSystemClass.eFindOption.Attribute + FileSystemClass.eFindOption.SearchSubFolder
        End With
        With lFileSystem
            .GetFolders(txtTopFolderPath.Text, "*", True)
            .GetFiles(txtTopFolderPath.Text, "*", False)
        End With
        ' Column 0 is the full path. The loop needs a parent registered before any child looks it
        ' up, and sorting puts each folder ahead of its contents.
        lFileSystem.Data.SortExNatural(FileSystemClass.eProperty.FullPath, DataClass.eSortOrder.Ascending, DataClass.eValueType.StringX)
        '設定ファイル
        Dim lDataSaveLoad As New DataSaveLoadClass
        ' lData maps each full path to its node inside aData. A child reaches its parent by path,
        ' and its own node is attached under that parent's "List" thread.
        Dim lData As New DataClass
        ' Root node: aData("List")("1") gets Name set to the top folder text and Type set to
        ' Folder; it has no FullPath or RelativePath entries. Every other node hangs below it
        ' through its parent's "List" thread.
        With aData.CreateThread("List").CreateThread("1")
            .AddData(txtTopFolderPath.Text, "Name")
            .AddData("Folder", "Type")
        End With
        ' The top folder text is the root key, and parent keys are cut from child paths, so that
        ' text must not end with a backslash.
        lData.AddReference(aData("List").CreateThread("1"), txtTopFolderPath.Text)
        ' Keys are walked in the order left by the natural sort above, which is what lets each
        ' parent lookup succeed.
        For Each lKey As String In lFileSystem.Data.Key()
            Dim lFullPath As String = lFileSystem.Data(lKey).DataValue(FileSystemClass.eProperty.FullPath)
            ' E.g. top "C:\Docs" and "C:\Docs\A\b.pdf" give "\A\b.pdf".
            Dim lRelativePath As String = lFullPath.Substring(txtTopFolderPath.Text.Length)
            Dim lAttribute As String = lFileSystem.Data(lKey).DataValue(FileSystemClass.eProperty.Attribute)
            ' Both this value and lRelativePath drop the first Len(top) characters, so they hold
            ' the same tail. For example, "C:\Docs\A\b.pdf" gives "\A\b.pdf" in both.
            Dim lDifference As String = GetDifference(lFullPath, txtTopFolderPath.Text)
            ' A set Directory bit in column 3 marks a folder; anything else is a file.
            If (lAttribute And FileSystemClass.eAttribute.Directory) = FileSystemClass.eAttribute.Directory Then
                ' Dropping the last "\segment" gives the parent key: "C:\Docs\A\B" becomes
                ' "C:\Docs\A".
                lData.AddReference(lData.DataReference(Regex.Replace(lFullPath, "[\\/][^\\/]+$", "")).CreateThread("List").CreateThread(""), lFullPath)
                ' Name is only the last segment: "\A\B" gives "B". FullPath and RelativePath keep
                ' the whole location.
                lData.DataReference(lFullPath).AddData(GetFolder(lDifference), "Name")
                lData.DataReference(lFullPath).AddData("Folder", "Type")
                lData.DataReference(lFullPath).AddData(lFullPath, "FullPath")
                lData.DataReference(lFullPath).AddData(lRelativePath, "RelativePath")
            Else
                'ファイル名
                With lData.DataReference(Path.GetDirectoryName(lFullPath)).CreateThread("List").CreateThread("")
                    ' The parent key comes from Path.GetDirectoryName. For "C:\Docs\A\b.pdf" that
                    ' is "C:\Docs\A", and the node is named "b.pdf". A file directly in the top
                    ' folder resolves to the root key.
                    .AddData(Path.GetFileName(lDifference), "Name")
                    .AddData("File", "Type")
                    .AddData(lFullPath, "FullPath")
                    .AddData(lRelativePath, "RelativePath")
                End With
            End If
        Next
        ' True is also returned for an empty top folder; aData then holds only the root node.
        Return True
    End Function

    Private Function GetLevel(aPath As String)
        ' One leading backslash is dropped, so "\A\B" counts 2 levels; an empty path still counts
        ' 1.
        Dim lPath As String = Regex.Replace(aPath, "^\\", "")
        ' The split uses the backslash only. Forward slashes are not counted as separators here,
        ' whereas the regexes in GetFolder and SetFolderTreeData accept either character.
        Dim lItems() As String = lPath.Split("\"c)
        Return lItems.Length
    End Function

    Private Function GetFolder(aPath As String) As String
        ' Returns the text after the last "\" or "/", e.g. "\A\B" gives "B" and "C:\Docs" gives
        ' "Docs".
        Return CommonLibClass.GetStringWithRegEx(aPath, "([^\\/]+)$", RegexOptions.None)
    End Function

    Private Function GetDifference(aFullPath As String, aBasePath As String) As String
        ' Takes the tail after Len(aBasePath) characters without checking it is a prefix; a shorter
        ' aFullPath gives a negative length and Mid throws.
        Return Mid(aFullPath, Len(aBasePath) + 1, Len(aFullPath) - Len(aBasePath))
    End Function

    Private Function GetSettingName(aName As String) As String
        ' Property-set keys are wrapped in backslashes, so a name of "X" is looked up as "\X\".
        ' The node's "Text" value is returned.
        Return mDataProcPropertySet("\" & aName & "\").DataValue("Text")
    End Function

    Private Function GetDetailSet(aName As String) As DataClass
        Return mDataDetailSet("\" & aName & "\")
    End Function

    ''' <summary>
    ''' Nested form of the key above: name "X" with procedure "P" is looked up as "\X\P\".
    ''' </summary>
    Private Function GetDetailSet(aName As String, aProcName As String) As DataClass
        Return mDataDetailSet("\" & aName & "\" & aProcName & "\")
    End Function

    Function HtmlFilter(vString As String) As String
        If vString = "" Then
            HtmlFilter = ""
        Else
            Dim s As New System.Text.StringBuilder(vString)
            HtmlFilter = s.ToString

        End If
    End Function

    ''' <summary>
    ''' Effect None is set when the drag carries no file list. WinForms then shows the no-drop
    ''' cursor and does not raise DragDrop for that drag.
    ''' </summary>
    Private Sub txtTopFolderPath_DragEnter(sender As Object, e As DragEventArgs) Handles txtTopFolderPath.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub txtTopFolderPath_DragDrop(sender As Object, e As DragEventArgs) Handles txtTopFolderPath.DragDrop
        Try

            ' Only the first dropped item is used; a dropped file is rejected later by the
            ' Directory.Exists check.
            Dim lFileNames() As String = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
            If lFileNames.Length >= 1 Then
                ' GetFullPath turns the dropped item into an absolute path. The text box therefore
                ' holds the same form of path that SetFolderTreeData uses as its root key and cuts
                ' relative paths from.
                txtTopFolderPath.Text = Path.GetFullPath(lFileNames(0))
            End If
        Catch ex As Exception
            ' This handler already runs on the UI thread, so Invoke shows the message box at once
            ' and waits for it to close.
            Invoke(Sub()
                       MessageBoxEx.Show(Me, ex.Message, "DocumentToolOfeDocArrangement", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1)
                   End Sub)
        End Try
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the components container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtIniFilePath = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txtOutputFilePath = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.chkFolder = New System.Windows.Forms.CheckBox()
        Me.txtTopFolderPath = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnWriteReport = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.txtIniFilePath)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(5)
        Me.Panel1.Size = New System.Drawing.Size(573, 36)
        Me.Panel1.TabIndex = 0
        '
        'txtIniFilePath
        '
        Me.txtIniFilePath.AllowDrop = True
        Me.txtIniFilePath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtIniFilePath.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtIniFilePath.Location = New System.Drawing.Point(102, 5)
        Me.txtIniFilePath.Name = "txtIniFilePath"
        Me.txtIniFilePath.Size = New System.Drawing.Size(466, 27)
        Me.txtIniFilePath.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label1.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label1.Location = New System.Drawing.Point(5, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(0, 3, 10, 0)
        Me.Label1.Size = New System.Drawing.Size(97, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "設定ファイル"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtOutputFilePath)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 36)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(5)
        Me.Panel2.Size = New System.Drawing.Size(573, 36)
        Me.Panel2.TabIndex = 1
        '
        'txtOutputFilePath
        '
        Me.txtOutputFilePath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtOutputFilePath.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtOutputFilePath.Location = New System.Drawing.Point(102, 5)
        Me.txtOutputFilePath.Name = "txtOutputFilePath"
        Me.txtOutputFilePath.Size = New System.Drawing.Size(466, 27)
        Me.txtOutputFilePath.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label2.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label2.Location = New System.Drawing.Point(5, 5)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(0, 3, 10, 0)
        Me.Label2.Size = New System.Drawing.Size(97, 23)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "出力ファイル"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.chkFolder)
        Me.Panel3.Controls.Add(Me.txtTopFolderPath)
        Me.Panel3.Controls.Add(Me.Label3)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 72)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Padding = New System.Windows.Forms.Padding(5)
        Me.Panel3.Size = New System.Drawing.Size(573, 67)
        Me.Panel3.TabIndex = 2
        '
        'chkFolder
        '
        Me.chkFolder.AutoSize = True
        Me.chkFolder.Font = New System.Drawing.Font("メイリオ", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.chkFolder.Location = New System.Drawing.Point(14, 38)
        Me.chkFolder.Name = "chkFolder"
        Me.chkFolder.Size = New System.Drawing.Size(171, 22)
        Me.chkFolder.TabIndex = 2
        Me.chkFolder.Text = "フォルダ構成を出力しない"
        Me.chkFolder.UseVisualStyleBackColor = True
        '
        'txtTopFolderPath
        '
        Me.txtTopFolderPath.AllowDrop = True
        Me.txtTopFolderPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTopFolderPath.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtTopFolderPath.Location = New System.Drawing.Point(115, 5)
        Me.txtTopFolderPath.Name = "txtTopFolderPath"
        Me.txtTopFolderPath.Size = New System.Drawing.Size(453, 27)
        Me.txtTopFolderPath.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label3.Font = New System.Drawing.Font("メイリオ", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label3.Location = New System.Drawing.Point(5, 5)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(0, 3, 10, 0)
        Me.Label3.Size = New System.Drawing.Size(110, 23)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "トップフォルダ"
        '
        'btnWriteReport
        '
        Me.btnWriteReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnWriteReport.Location = New System.Drawing.Point(476, 115)
        Me.btnWriteReport.Name = "btnWriteReport"
        Me.btnWriteReport.Size = New System.Drawing.Size(92, 33)
        Me.btnWriteReport.TabIndex = 3
        Me.btnWriteReport.Text = "レポート出力"
        Me.btnWriteReport.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 159)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(573, 22)
        Me.StatusStrip1.TabIndex = 4
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("メイリオ", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(558, 17)
        Me.lblStatus.Spring = True
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(573, 181)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnWriteReport)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(1980, 220)
        Me.MinimumSize = New System.Drawing.Size(400, 220)
        Me.Name = "FormMain"
        Me.Text = "DocumentToolOfeDocArrangement"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
