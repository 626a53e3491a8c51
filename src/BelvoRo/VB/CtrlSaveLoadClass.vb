' Saves the state of a form's controls into a DataClass tree and restores it, one branch per group
' name, with DefaultGroup used when no name is given. Save first settles which controls belong to
' the group: either names registered through Grouping or, when the group is unknown, every
' supported control found anywhere on the form. It then walks the container tree and writes a Type
' tag plus the control's values under the control's name. Load walks the same tree but restores
' any control whose name is present in the stored branch, without consulting the group list.
' Per-name option objects change how ListView, DataGridView and ComboBox contents are saved, and
' two helpers emit VB source text listing a form's controls.
Option Explicit On
Option Infer Off

Imports System.Text.RegularExpressions

Namespace BelvoRo.VB

	Public Class CtrlSaveLoadClass
		''' <summary>
		''' The form whose Controls are the default root for Load, Save and automatic group
		''' registration; its bounds are stored only when its name is in the group.
		''' </summary>
		Private mForm As Form
		''' <summary>
		''' Backing store for Data; Load and Save assign the tree they are given, so after either
		''' call it refers to that tree.
		''' </summary>
		Private mData As DataClass
		''' <summary>
		''' Group name to control names: each group branch holds one child per control that Save may
		''' write, and Save only tests whether a name exists there.
		''' </summary>
		Private mGroupData As New DataClass
		''' <summary>
		''' Option objects keyed by control name. The three Add...Option methods share this one
		''' table, so a later call for a name replaces an earlier option of any kind. The save
		''' routines cast the entry to the type they expect, and a mismatch makes that cast throw.
		''' </summary>
		Private mControlOption As New Hashtable

		''' <summary>
		''' Raised at the end of a Load that found a non-empty group, after built-in controls are
		''' restored; vContainer is passed as given and may be Nothing even though the form's
		''' controls were used.
		''' </summary>
		Public Event eCustomLoad(vCtrlSaveLoad As CtrlSaveLoadClass, vData As DataClass, vGroupName As String, vContainer As Control.ControlCollection)
		''' <summary>
		''' Raised at the end of every Save, after the form entry is written; as with eCustomLoad,
		''' the container argument is the caller's and may be Nothing.
		''' </summary>
		Public Event eCustomSave(vCtrlSaveLoad As CtrlSaveLoadClass, vData As DataClass, vGroupName As String, vContainer As Control.ControlCollection)

		''' <summary>
		''' Created on first read when nothing is assigned, so Save(Nothing) writes into a new
		''' internal tree that callers can then fetch through this property.
		''' </summary>
		Public Property Data As DataClass
			Get
				If mData Is Nothing Then mData = New DataClass
				Return mData
			End Get

			Set(value As DataClass)
				mData = value
			End Set

		End Property

		Sub New(vForm As Form)
			mForm = vForm
		End Sub

		''' <summary>
		''' グループ化する
		''' </summary>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vControlName">コントロール名</param>
		Public Sub Grouping(vGroupName As String,
							vControlName As String)

			' Registering any control for a group switches off the all-controls registration Save
			' would otherwise do for it, so only names added here are written. The form's own name
			' must be registered this way for its position and size to be saved.
			mGroupData.CreateThread(vGroupName).CreateThread(vControlName)

		End Sub

		''' <summary>
		''' グループを選択する
		''' </summary>
		''' <param name="vGroupName">グループ名</param>
		Public Function Group(vGroupName As String) As CtrlSaveLoadGroupClass
			' Uses CreateThread, the same call Save uses to add a group branch, so the wrapper
			' works on the branch Save consults.
			Return New CtrlSaveLoadGroupClass(mGroupData.CreateThread(vGroupName))
		End Function

		''' <summary>
		''' Each call returns a fresh option with default settings that replaces any earlier option
		''' for this name; the caller configures the returned instance. SaveListView reads its
		''' HeaderOnly.
		''' </summary>
		Public Function AddListViewOption(vName As String) As ListViewOptionClass
			Dim xOption As New ListViewOptionClass
			With mControlOption
				If .ContainsKey(vName) Then
					.Item(vName) = xOption
				Else
					.Add(vName, xOption)
				End If
			End With
			Return xOption
		End Function

		''' <summary>
		''' SaveDataGridView reads ListOnly and HeaderOnly from the returned object; setting both
		''' leaves only the Type entry for the grid.
		''' </summary>
		Public Function AddDataGridViewOption(vName As String) As DataGridViewOptionClass
			Dim xOption As New DataGridViewOptionClass
			With mControlOption
				If .ContainsKey(vName) Then
					.Item(vName) = xOption
				Else
					.Add(vName, xOption)
				End If
			End With
			Return xOption
		End Function

		''' <summary>
		''' Only SaveListItems is read, by SaveComboAndListBox; without this option a ComboBox's
		''' item list is never saved, only its selection.
		''' </summary>
		Public Function AddComboBoxOption(vName As String) As ComboBoxOptionClass
			Dim xOption As New ComboBoxOptionClass
			With mControlOption
				If .ContainsKey(vName) Then
					.Item(vName) = xOption
				Else
					.Add(vName, xOption)
				End If
			End With
			Return xOption
		End Function

		''' <summary>
		''' コントロールデータをロードします。
		''' </summary>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vContainer">コンテナ</param>
		Public Sub Load(vData As DataClass, Optional vGroupName As String = "", Optional vContainer As Control.ControlCollection = Nothing)
			Dim xGroupName As String

			' An empty name, omitted or passed explicitly, maps to DefaultGroup exactly as in
			' Save, so data saved without a name loads without one.
			If vGroupName = "" Then
				xGroupName = "DefaultGroup"
			Else
				xGroupName = vGroupName
			End If

			Me.Data = vData

			If Me.Data.Exists(xGroupName) Then
				' An empty group branch returns early, leaving the form and controls untouched and
				' raising no eCustomLoad.
				If Me.Data.Thread(xGroupName).Count = 0 Then Exit Sub

				' The form's bounds are set before its controls, so values such as
				' SplitterDistance are applied after the form has its stored size.
				LoadForm(Me.Data.Thread(xGroupName), mForm)

				' A given container limits the control restore to that subtree; the form bounds
				' are still restored.
				If vContainer Is Nothing Then
					LoadControl(Me.Data.Thread(xGroupName), mForm.Controls)
				Else
					LoadControl(Me.Data.Thread(xGroupName), vContainer)
				End If

				RaiseEvent eCustomLoad(Me, vData, xGroupName, vContainer)
			End If
		End Sub

		''' <summary>
		''' コントロールデータをロードします。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vContainer">コンテナ</param>
		Public Sub LoadControl(vThread As DataClass, vContainer As Control.ControlCollection)
			Dim xData As DataClass

			With vThread
				' Unlike Save, this checks no group list: any supported control whose name has a
				' child in vThread is restored, and others keep their values. Panels,
				' SplitterPanels and GroupBoxes are only searched, never restored themselves.
				For Each xControl As Control In vContainer
					If TypeOf xControl Is Panel Or
				TypeOf xControl Is SplitterPanel Or
				TypeOf xControl Is GroupBox Then
						LoadControl(vThread, xControl.Controls)
					ElseIf TypeOf xControl Is SplitContainer Then
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							Try
								' The empty Catch means a distance the current layout rejects
								' leaves the splitter where it is, and the walk still continues
								' into its panels.
								CType(xControl, SplitContainer).SplitterDistance = xData.DataValue("SplitterDistance")
							Catch ex As Exception
							End Try
						End If
						LoadControl(vThread, xControl.Controls)
					ElseIf TypeOf xControl Is TabControl Then
						If TypeOf xControl Is TabControl Then
							For Each xTabPage As TabPage In CType(xControl, TabControl).TabPages
								LoadControl(vThread, xTabPage.Controls)
							Next
						End If
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							' IsNumeric skips a missing or non-numeric entry. The pages were
							' visited first, so controls on every page are restored regardless of
							' which page ends up selected.
							If IsNumeric(xData.DataValue("SelectedIndex")) Then
								CType(xControl, TabControl).SelectedIndex = xData.DataValue("SelectedIndex")
							End If
						End If
					ElseIf TypeOf xControl Is DataGridView Then
						LoadDataGridView(vThread, xControl)
					ElseIf TypeOf xControl Is TextBox Then
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							CType(xControl, TextBox).Text = xData.DataValue("Text")
						End If
					ElseIf TypeOf xControl Is ComboBox Then
						' CheckedListBox derives from ListBox and takes the ListBox branch; its
						' checked state is restored inside LoadComboAndListBox according to the
						' stored Type.
						LoadComboAndListBox(vThread, xControl, "ComboBox")
					ElseIf TypeOf xControl Is ListBox Then
						LoadComboAndListBox(vThread, xControl, "ListBox")
					ElseIf TypeOf xControl Is CheckBox Then
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							CType(xControl, CheckBox).Checked = xData.DataValue("Checked")
						End If
					ElseIf TypeOf xControl Is Label Then
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							CType(xControl, Label).Text = xData.DataValue("Text")
						End If
					ElseIf TypeOf xControl Is RadioButton Then
						If .Exists(xControl.Name) Then
							xData = .Thread(xControl.Name)
							CType(xControl, RadioButton).Checked = xData.DataValue("Checked")
						End If
					ElseIf TypeOf xControl Is ListView Then
						LoadListView(vThread, xControl)
					End If
				Next
			End With

		End Sub

		''' <summary>
		''' コントロールデータを保存します。
		''' </summary>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vContainer">コンテナ</param>
		Public Sub Save(vData As DataClass, Optional vGroupName As String = "", Optional vContainer As Control.ControlCollection = Nothing)
			Dim xGroupName As String

			If vGroupName = "" Then
				xGroupName = "DefaultGroup"
			Else
				xGroupName = vGroupName
			End If

			Me.Data = vData

			' The first Save of an unregistered group records every supported control on the whole
			' form, whatever vContainer is, and later saves reuse that list. SplitContainers and
			' the form itself are not added, so their values are saved only when registered
			' through Grouping.
			If Not mGroupData.Exists(xGroupName) Then
				SetGroupAllControlList(mGroupData.CreateThread(xGroupName), mForm.Controls)
			End If

			If vContainer Is Nothing Then
				' CreateThread makes the group branch in the data tree; SaveForm below reaches it
				' with Thread, so it has to exist by then.
				SaveControl(Me.Data.CreateThread(xGroupName), xGroupName, mForm.Controls)
			Else
				SaveControl(Me.Data.CreateThread(xGroupName), xGroupName, vContainer)
			End If
			SaveForm(Me.Data.Thread(xGroupName), xGroupName, mForm)

			RaiseEvent eCustomSave(Me, vData, xGroupName, vContainer)
		End Sub

		''' <summary>
		''' エディター含むコントロールデータを保存します。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vContainer">コンテナ</param>
		Private Sub SaveControl(vThread As DataClass,
								vGroupName As String,
								vContainer As Control.ControlCollection)

			With vThread
				For Each xControl As Control In vContainer
					' Containers are always searched whatever the group holds, so a grouped
					' control nested in panels, splitters or tab pages is still found. TabControl
					' and SplitContainer values are written only when their own names are grouped.
					If TypeOf xControl Is Panel OrElse
				TypeOf xControl Is SplitterPanel OrElse
				TypeOf xControl Is GroupBox Then
						SaveControl(vThread, vGroupName, xControl.Controls)
					ElseIf TypeOf xControl Is SplitContainer Then
						If mGroupData.Thread(vGroupName).Exists(xControl.Name) Then
							Call PropertySet(vThread, vGroupName, xControl, "SplitContainer")
							.CreateThread(xControl.Name).AddData(CType(xControl, SplitContainer).SplitterDistance, "SplitterDistance")
						End If
						SaveControl(vThread, vGroupName, xControl.Controls)
					ElseIf TypeOf xControl Is TabControl Then
						For Each xTabPage As TabPage In CType(xControl, TabControl).TabPages
							SaveControl(vThread, vGroupName, xTabPage.Controls)
						Next
						If mGroupData.Thread(vGroupName).Exists(xControl.Name) Then
							Call PropertySet(vThread, vGroupName, xControl, "Tab")
							.CreateThread(xControl.Name).AddData(CType(xControl, TabControl).SelectedIndex, "SelectedIndex")
						End If
					End If

					' A separate test from the container chain above; the types below include no
					' containers, so a grouped container writes nothing more here. CheckedListBox
					' reaches SaveComboAndListBox through the ListBox branch.
					If mGroupData.Thread(vGroupName).Exists(xControl.Name) Then

						If TypeOf xControl Is Label Then
							With CType(xControl, Label)
								Call PropertySet(vThread, vGroupName, xControl, "Label")
								vThread.CreateThread(.Name).AddData(.Text, "Text")
							End With
						ElseIf TypeOf xControl Is TextBox Then
							With CType(xControl, TextBox)
								Call PropertySet(vThread, vGroupName, xControl, "TextBox")
								vThread.CreateThread(.Name).AddData(.Text, "Text")
							End With
						ElseIf TypeOf xControl Is ComboBox Then
							SaveComboAndListBox(vThread, vGroupName, xControl, "ComboBox")
						ElseIf TypeOf xControl Is ListBox Then
							SaveComboAndListBox(vThread, vGroupName, xControl, "ListBox")
						ElseIf TypeOf xControl Is CheckBox Then
							With CType(xControl, CheckBox)
								Call PropertySet(vThread, vGroupName, xControl, "CheckBox")
								vThread.CreateThread(.Name).AddData(.Checked, "Checked")
							End With
						ElseIf TypeOf xControl Is RadioButton Then
							With CType(xControl, RadioButton)
								Call PropertySet(vThread, vGroupName, xControl, "RadioButton")
								vThread.CreateThread(.Name).AddData(.Checked, "Checked")
							End With
						ElseIf TypeOf xControl Is ListView Then
							SaveListView(vThread, vGroupName, xControl, "ListView")
						ElseIf TypeOf xControl Is DataGridView Then
							SaveDataGridView(vThread, vGroupName, xControl, "DataGridView")
						End If

					End If
				Next
			End With
		End Sub

		''' <summary>
		''' Both stored lists use integer keys, as SaveDataGridView writes them: ColumnHeaders
		''' children are column indexes holding Width, and List children are row indexes whose
		''' entries are keyed by column index. A column index beyond the grid's current columns
		''' makes the Columns lookup throw.
		''' </summary>
		Private Sub LoadDataGridView(vThread As DataClass, vControl As Object)
			Dim xData, xSubData As DataClass

			With vThread
				If .Exists(vControl.Name) Then
					'カラムヘッダー
					If .Thread(vControl.Name).Exists("ColumnHeaders") Then
						xData = .Thread(vControl.Name).Thread("ColumnHeaders")

						For Each xItemKey As String In xData.Key
							CType(vControl, DataGridView).Columns(CInt(xItemKey)).Width = xData.Thread(xItemKey).DataValue("Width")
						Next

					End If
					'リスト内容
					If .Thread(vControl.Name).Exists("List") Then
						xData = .Thread(vControl.Name).Thread("List")

						' The stored rows replace the current ones rather than being appended.
						CType(vControl, DataGridView).Rows.Clear()

						For Each xItemKey As String In xData.Key
							xSubData = xData.Thread(xItemKey)

							' Each row is added before its cells are set, and cells are addressed
							' by the row key used as an index, so keys must run 0, 1, 2 in
							' enumeration order. With saved rows 0 and 1, the second Add creates
							' row 1 and its cells are written there.
							CType(vControl, DataGridView).Rows.Add()
							For Each xSubItemKey As String In xSubData.Key
								Dim xColumn As Object = CType(vControl, DataGridView).Columns(CInt(xSubItemKey))
								' Only text box and check box columns are filled; cells of other
								' column types keep their defaults.
								Select Case True
									Case TypeOf xColumn Is DataGridViewTextBoxColumn
										CType(vControl, DataGridView).Item(CInt(xSubItemKey), CInt(xItemKey)).Value = xData.Thread(xItemKey).DataValue(xSubItemKey)
									Case TypeOf xColumn Is DataGridViewCheckBoxColumn
										' A check box cell that was Nothing when saved was stored
										' as an empty string and comes back as False.
										If xData.Thread(xItemKey).DataValue(xSubItemKey) = "" Then
											CType(vControl, DataGridView).Item(CInt(xSubItemKey), CInt(xItemKey)).Value = False
										Else
											CType(vControl, DataGridView).Item(CInt(xSubItemKey), CInt(xItemKey)).Value = xData.Thread(xItemKey).DataValue(xSubItemKey)
										End If
								End Select
							Next
						Next
					End If
				End If
			End With
		End Sub

		''' <summary>
		''' コントロールデータをロードします。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vControl">ListViewコントロール</param>
		Private Sub LoadListView(vThread As DataClass, vControl As Object)
			Dim xData, xSubData As DataClass

			With vThread
				If .Exists(vControl.Name) Then
					'カラムヘッダー
					xData = .Thread(vControl.Name).Thread("ColumnHeader")

					For Each xItemKey As String In xData.Key
						xSubData = xData.Thread(xItemKey)

						If Not ExistsListViewColumnHeaderText(vControl, xSubData.DataValue("Text")) Then
							Dim xColumnHeader As ColumnHeader = CType(vControl, ListView).Columns.Add(xSubData.DataValue("Text"))
							xColumnHeader.Name = xSubData.DataValue("Name")
							xColumnHeader.Width = xSubData.DataValue("Width")
							xColumnHeader.TextAlign = xSubData.DataValue("TextAlign")
							xColumnHeader.ImageIndex = xSubData.DataValue("ImageIndex")
						Else
							If CType(vControl, ListView).Columns.ContainsKey(xSubData.DataValue("Name")) Then
								Dim xColumnHeader As ColumnHeader = CType(vControl, ListView).Columns.Item(xSubData.DataValue("Name"))
								xColumnHeader.Name = xSubData.DataValue("Name")
								xColumnHeader.Width = xSubData.DataValue("Width")
								xColumnHeader.TextAlign = xSubData.DataValue("TextAlign")
								xColumnHeader.ImageIndex = xSubData.DataValue("ImageIndex")
							End If
						End If
					Next
					'リスト内容
					If .Thread(vControl.Name).Exists("ListViewItem") Then
						xData = .Thread(vControl.Name).Thread("ListViewItem")

						' Items are replaced, and each item's Name is set from its saved key, so
						' the next save writes it under the same key.
						CType(vControl, ListView).Items.Clear()

						For Each xItemKey As String In xData.Key
							xSubData = xData.Thread(xItemKey)
							Dim xListViewItem As ListViewItem = CType(vControl, ListView).Items.Add(xSubData.DataValue("Text"))
							xListViewItem.Name = xItemKey
							xListViewItem.Checked = xSubData.DataValue("Checked")

							xSubData = xSubData.Thread("SubItem")
							For Each xSubItemKey As String In xSubData.Key
								' Skips the entry keyed like the item, which is sub-item 0,
								' already set as the item text by Items.Add; the rest are appended
								' in stored order with their saved names.
								If xItemKey <> xSubItemKey Then
									xListViewItem.SubItems.Add(xSubData.DataValue(xSubItemKey)).Name = xSubItemKey
								End If
							Next

						Next
					End If
				End If
			End With
		End Sub

		''' <summary>
		''' コントロールデータをロードします。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vControl">コントロール</param>
		''' <param name="vType">コントロールタイプ</param>
		Private Sub LoadComboAndListBox(vThread As DataClass, vControl As Object, vType As String)
			Dim xData, xSubData As DataClass

			With vThread
				If .Exists(vControl.Name) Then
					xData = .Thread(vControl.Name)
					' The stored Type decides the clearing. List boxes are always emptied, while
					' combo boxes are emptied only when a List was saved, so a ComboBox saved
					' without SaveListItems keeps its items and only its selection is restored.
					' DataSource is detached first because Items cannot be changed while a data
					' source is bound.
					If xData.DataValue("Type") = "ListBox" OrElse xData.DataValue("Type") = "CheckedListBox" Then
						If TypeOf vControl Is ListBox Then
							If CType(vControl, ListBox).DataSource IsNot Nothing Then CType(vControl, ListBox).DataSource = Nothing
						End If
						vControl.Items.Clear()
					ElseIf xData.DataValue("Type") = "ComboBox" Then
						If xData.Exists("List") Then
							If TypeOf vControl Is ComboBox Then
								If CType(vControl, ComboBox).DataSource IsNot Nothing Then CType(vControl, ComboBox).DataSource = Nothing
							End If
							vControl.Items.Clear()
						End If
					End If
					' A stored SelectedValue means the control was bound when saved. The List
					' entries are rebuilt as KeyValuePair(Of String, String) items displayed by
					' Value and selected by Key; without a List, the value is applied to the items
					' already present. Selection is tried only when items exist.
					If xData.Exists("SelectedValue") Then
						Dim xSource As New ArrayList
						If xData.Exists("List") Then
							For Each xValue As String In xData.Thread("List").Key
								xSource.Add(New KeyValuePair(Of String, String)(xValue, xData.Thread("List").DataValue(xValue)))
							Next

							With vControl
								.DataSource = xSource
								.DisplayMember = "Value"
								.ValueMember = "Key"
							End With

						End If

						If vControl.Items.Count > 0 Then vControl.SelectedValue = xData.DataValue("SelectedValue")
					Else

						If xData.Exists("List") Then
							For Each xValue As String In xData.Thread("List").Key
								vControl.Items.Add(xData.Thread("List").DataValue(xValue))
							Next
						End If

						' Otherwise items are plain strings added in stored order and the
						' selection is restored by position; a saved SelectedIndex of -1, meaning
						' nothing selected, clears the selection.
						If vControl.Items.Count > 0 Then vControl.SelectedIndex = CInt(xData.DataValue("SelectedIndex"))
					End If

					If xData.DataValue("Type") = "ListBox" Then
						vControl.SelectionMode = xData.DataValue("SelectionMode")
						' 2 and 3 are the numeric values of SelectionMode.MultiSimple and
						' MultiExtended. Selected keys are item keys for bound lists, each applied
						' through SelectedValue, and item indexes otherwise, each passed to
						' SetSelected.
						If (xData.DataValue("SelectionMode") = "2") Or
					(xData.DataValue("SelectionMode") = "3") Then
							xSubData = xData.Thread("Selected")
							If xData.Exists("SelectedValue") Then
								For Each xValue As String In xSubData.Key
									CType(vControl, ListBox).SelectedValue = xValue
								Next
							Else
								For Each xValue As String In xSubData.Key
									vControl.SetSelected(CInt(xValue), True)
								Next
							End If
						End If

					End If

					' Checked keys are item indexes holding Booleans, applied after the items were
					' reloaded above, so they refer to the restored list.
					If xData.DataValue("Type") = "CheckedListBox" Then
						xSubData = xData.Thread("Checked")
						For Each xValue As String In xSubData.Key
							vControl.SetItemChecked(CInt(xValue), xSubData.DataValue(xValue))
						Next
					End If

				End If
			End With
		End Sub

		''' <summary>
		''' コントロールデータを保存します。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vControl">コントロール</param>
		''' <param name="vType">コントロールタイプ</param>
		Private Sub SaveComboAndListBox(vThread As DataClass, vGroupName As String, vControl As Control, vType As String)
			Dim xData As DataClass

			With vThread
				' PropertySet stores vType as Type; for a CheckedListBox a CheckedListBox Type is
				' written further down, which is how Load tells the two apart.
				Call PropertySet(vThread, vGroupName, vControl, vType)
				xData = .CreateThread(vControl.Name)
				If TypeOf vControl Is ComboBox Then
					With CType(vControl, ComboBox)
						' SelectedValue is Nothing when there is no DataSource or nothing is
						' selected, so unbound controls store a position and bound ones a value;
						' Load chooses its restore path by which entry exists.
						If .SelectedValue Is Nothing Then
							xData.AddData(.SelectedIndex, "SelectedIndex")
						Else
							xData.AddData(.SelectedValue, "SelectedValue")
						End If

						If mControlOption.ContainsKey(vControl.Name) Then
							If CType(mControlOption.Item(vControl.Name), ComboBoxOptionClass).SaveListItems Then
								xData.CreateThread("List").Clear()

								' KeyValuePair(Of String, String) items are keyed by their Key
								' with Value as data, matching the pairs LoadComboAndListBox
								' builds; any other item is stored under its index. A pair ("K1",
								' "First") becomes List entry K1 = First.
								For xValue As Short = 0 To .Items.Count - 1
									If TypeOf .Items.Item(xValue) Is KeyValuePair(Of String, String) Then
										xData.Thread("List").AddData(CType(.Items.Item(xValue), KeyValuePair(Of String, String)).Value, CType(.Items.Item(xValue), KeyValuePair(Of String, String)).Key)
									Else
										xData.Thread("List").AddData(.Items.Item(xValue), xValue)
									End If
								Next

							End If
						End If

					End With
				End If

				' List boxes always save their full item list, unlike combo boxes, which need
				' SaveListItems.
				If TypeOf vControl Is ListBox Then
					With CType(vControl, ListBox)
						xData.CreateThread("List").Clear()

						For xValue As Short = 0 To .Items.Count - 1
							If TypeOf .Items.Item(xValue) Is KeyValuePair(Of String, String) Then
								xData.Thread("List").AddData(CType(.Items.Item(xValue), KeyValuePair(Of String, String)).Value, CType(.Items.Item(xValue), KeyValuePair(Of String, String)).Key)
							Else
								xData.Thread("List").AddData(.Items.Item(xValue), xValue)
							End If
						Next

						If .SelectedValue Is Nothing Then
							xData.AddData(.SelectedIndex, "SelectedIndex")
						Else
							xData.AddData(.SelectedValue, "SelectedValue")
						End If

						xData.AddData(.SelectionMode, "SelectionMode")

						xData.CreateThread("Selected").Clear()

						' Selected is keyed the way Load reads it: by item index for unbound
						' lists, and by pair Key for bound ones, where every selected item is cast
						' to KeyValuePair(Of String, String).
						If .SelectedValue Is Nothing Then
							For Each xValue As String In .SelectedIndices
								xData.Thread("Selected").AddData(CType(.Items.Item(CType(xValue, Integer)), String), xValue)
							Next
						Else
							For Each xTempValue As Object In .SelectedItems
								Dim xValue As KeyValuePair(Of String, String) = xTempValue
								xData.Thread("Selected").AddData(xValue.Value, xValue.Key)
							Next
						End If

					End With
				End If

				' A CheckedListBox has already passed the ListBox block above, so it stores list,
				' selection and SelectionMode as well as one Boolean per item index.
				If TypeOf vControl Is CheckedListBox Then
					xData.AddData("CheckedListBox", "Type")
					With CType(vControl, CheckedListBox)
						xData.CreateThread("Checked").Clear()
						For xValue As Short = 0 To .Items.Count - 1
							xData.Thread("Checked").AddData(.GetItemChecked(xValue), xValue)
						Next
					End With
				End If

			End With
		End Sub

		''' <summary>
		''' コントロールデータを保存します。
		''' </summary>
		''' <param name="vThread">地域データ</param>
		''' <param name="vGroupName">グループ名</param>
		''' <param name="vControl">コントロール</param>
		''' <param name="vType">コントロールタイプ</param>
		Private Sub SaveListView(vThread As DataClass, vGroupName As String, vControl As ListView, vType As String)
			Dim xData, xSubData As DataClass

			With vThread
				Call PropertySet(vThread, vGroupName, vControl, vType)
				xData = .CreateThread(vControl.Name)
				' Columns are keyed by their current index, and the branch is cleared before being
				' rewritten.
				xData.CreateThread("ColumnHeader").Clear()
				For Each xColumnHeader As ColumnHeader In vControl.Columns
					xSubData = xData.Thread("ColumnHeader").CreateThread(xColumnHeader.Index)
					xSubData.AddData(xColumnHeader.Name, "Name")
					xSubData.AddData(xColumnHeader.Text, "Text")
					xSubData.AddData(xColumnHeader.Width, "Width")
					xSubData.AddData(xColumnHeader.TextAlign, "TextAlign")
					xSubData.AddData(xColumnHeader.ImageIndex, "ImageIndex")
				Next

				' With HeaderOnly set, the Clear below is skipped, so any ListViewItem branch from
				' an earlier save stays as it was.
				If mControlOption.ContainsKey(vControl.Name) Then
					If CType(mControlOption.Item(vControl.Name), ListViewOptionClass).HeaderOnly Then Exit Sub
				End If

				xData.CreateThread("ListViewItem").Clear()
				For Each xItem As ListViewItem In vControl.Items
					' Keyed by item Name, which LoadListView assigns from the stored key, so names
					' carry over from a load to the next save.
					xSubData = xData.Thread("ListViewItem").CreateThread(xItem.Name)
					xSubData.AddData(xItem.Text, "Text")
					xSubData.AddData(xItem.Checked, "Checked")
					For Each xSubItem As ListViewItem.ListViewSubItem In xItem.SubItems
						' An unnamed item or sub-item gets a generated key. The first sub-item, the
						' item's own text, takes the item's key, which load skips.
						xSubData.CreateThread("SubItem").AddData(xSubItem.Text, If(xSubItem Is xItem.SubItems(0), xSubData.Name, xSubItem.Name))
					Next
				Next
			End With
		End Sub

		Private Sub SaveDataGridView(vThread As DataClass,
									 vGroupName As String,
									 vControl As Control,
									 vType As String)
			Dim xData As DataClass

			With vThread
				Call PropertySet(vThread, vGroupName, vControl, vType)

				' ListOnly skips the widths and leaves any stored ColumnHeaders as they were;
				' HeaderOnly below stops after the widths and likewise leaves the stored List
				' untouched.
				If Not mControlOption.ContainsKey(vControl.Name) OrElse
					Not CType(mControlOption.Item(vControl.Name), DataGridViewOptionClass).ListOnly Then
					xData = .CreateThread(vControl.Name).CreateThread("ColumnHeaders")
					xData.Clear()

					For xColumn As Integer = 0 To CType(vControl, DataGridView).ColumnCount - 1
						xData.CreateThread(xColumn).AddData(CType(vControl, DataGridView).Columns.Item(xColumn).Width, "Width")
					Next
					xData = Nothing
				End If

				'ヘッダーだけ保存の場合
				If mControlOption.ContainsKey(vControl.Name) Then
					If CType(mControlOption.Item(vControl.Name), DataGridViewOptionClass).HeaderOnly = True Then Exit Sub
				End If
				xData = .CreateThread(vControl.Name).CreateThread("List")
				xData.Clear()

				' When users may add rows, stops one short of RowCount, skipping the final row, which
				' is the uncommitted new-row line.
				For xRow As Integer = 0 To CType(vControl, DataGridView).RowCount - If(CType(vControl, DataGridView).AllowUserToAddRows, 2, 1)
					Dim xDataRow As DataClass = xData.CreateThread(xRow)

					For xColumn As Integer = 0 To CType(vControl, DataGridView).ColumnCount - 1
						' Empty cells are stored as an empty string, which LoadDataGridView turns
						' into False for check box columns and writes unchanged to text box
						' columns.
						If CType(vControl, DataGridView).Item(xColumn, xRow).Value Is Nothing Then
							xDataRow.AddData("", xColumn)
						Else
							xDataRow.AddData(CType(vControl, DataGridView).Item(xColumn, xRow).Value, xColumn)
						End If
					Next

					xDataRow = Nothing
				Next

				xData = Nothing

			End With
		End Sub

		Private Sub SaveForm(vThread As DataClass,
							 vGroupName As String,
							 vForm As Form)
			Dim xData As DataClass

			With vThread
				' Only a form whose Name was registered through Grouping is saved; the automatic
				' registration in Save never adds it.
				If mGroupData.Thread(vGroupName).Exists(vForm.Name) Then
					Call PropertySet(vThread, vGroupName, vForm, "Form")
					xData = .CreateThread(vForm.Name)
					xData.AddData(vForm.Top, "Top")
					xData.AddData(vForm.Left, "Left")
					xData.AddData(vForm.Height, "Height")
					xData.AddData(vForm.Width, "Width")
				End If
			End With
		End Sub

		Private Sub LoadForm(vThread As DataClass,
							 vForm As Form)
			Dim xData As DataClass

			With vThread
				If .Exists(vForm.Name) Then
					xData = .Thread(vForm.Name)

					' Each value is applied only when greater than zero, so a stored Top or Left
					' of 0, or a negative coordinate such as Left = -1200 for a window left of the
					' primary screen, keeps the form's current value.
					If xData.DataValue("Top") > 0 Then vForm.Top = xData.DataValue("Top")
					If xData.DataValue("Left") > 0 Then vForm.Left = xData.DataValue("Left")
					If xData.DataValue("Height") > 0 Then vForm.Height = xData.DataValue("Height")
					If xData.DataValue("Width") > 0 Then vForm.Width = xData.DataValue("Width")
				End If
			End With
		End Sub

		Private Sub SetGroupAllControlList(vData As DataClass,
											vContainer As Control.ControlCollection)

			For Each xControl As Control In vContainer

				' Leaf controls and TabControls are registered under their names with
				' Control.ToString as Type, which is the full type name, for some controls
				' followed by their text; CreateInitializeSource matches type names against it.
				If TypeOf xControl Is TabControl Or
				TypeOf xControl Is Label Or
				TypeOf xControl Is TextBox Or
				TypeOf xControl Is ComboBox Or
				TypeOf xControl Is ListBox Or
				TypeOf xControl Is CheckBox Or
				TypeOf xControl Is RadioButton Or
				TypeOf xControl Is ListView Or
				TypeOf xControl Is DataGridView Then
					vData.CreateThread(xControl.Name).AddData(xControl.ToString, "Type")
				End If

				' SplitContainers are only searched, never registered; TabControls are registered
				' above and searched through their pages below.
				If TypeOf xControl Is GroupBox Or
				TypeOf xControl Is SplitterPanel Or
				TypeOf xControl Is SplitContainer Or
				TypeOf xControl Is Panel Then
					SetGroupAllControlList(vData, xControl.Controls)
				End If

				If TypeOf xControl Is TabControl Then
					For Each xTabPage As TabPage In CType(xControl, TabControl).TabPages
						SetGroupAllControlList(vData, xTabPage.Controls)
					Next
				End If

			Next
		End Sub

		''' <summary>
		''' Writes the short type tag, such as TextBox or ListView, into the control's entry; of the
		''' loaders only LoadComboAndListBox reads it back.
		''' </summary>
		Private Sub PropertySet(vThread As DataClass,
								vGroupName As String,
								vControl As Object,
								vType As String)

			vThread.CreateThread(vControl.Name).AddData(vType, "Type")

		End Sub

		''' <summary>
		''' 指定されたフォームにあるコントロールのグループソースを作成します。
		''' </summary>
		''' <param name="vContainer">コンテナ(フォーム)</param>
		''' <param name="vFileName">出力ファイル名</param>
		''' <param name="vGroupName">出力グループ名</param>
		''' <param name="vObjectName">出力オブジェクト名</param>
		Public Sub CreateGrupingSource(vContainer As Control.ControlCollection,
									   vFileName As String,
									   vGroupName As String,
									   vObjectName As String)
			' Produces VB text that registers every supported control of the container with a
			' group. For group Main, object xSL and controls txtName and lstItems the file holds
			' With xSL.Group("Main"), one tab-indented .AddControlName line per control, then End
			' With.
			Dim xData As New DataClass
			SetGroupAllControlList(xData, vContainer)

			Dim xFileStream As New FileStreamClass

			With xData
				xFileStream.Data.Add("With " & vObjectName & ".Group(""" & vGroupName & """)")
				For Each xControlName As String In .Key
					xFileStream.Data.Add(vbTab & ".AddControlName(""" & xControlName & """)")
				Next
				xFileStream.Data.Add("End With")
			End With

			xFileStream.Write(vFileName, True)
		End Sub

		''' <summary>
		''' 指定されたフォームにあるコントロールの初期化ソースを作成します。
		''' </summary>
		''' <param name="vContainer">コンテナ(フォーム)</param>
		''' <param name="vFileName">出力ファイル名</param>
		Public Sub CreateInitializeSource(vContainer As Control.ControlCollection,
										  vFileName As String,
										  vGroupName As String,
										  Optional vLastFlag As Boolean = False)
			' Static keeps this list across calls for the life of the instance: each call appends
			' its group name, and the call with vLastFlag emits a Select Case over every name
			' gathered so far. Calls for A and B, then C with vLastFlag, give Case lines A, B and
			' C. The list is never emptied, so a group passed twice gets two Case lines.
			Static xGroupNames As ArrayList
			Dim xData As New DataClass
			If xGroupNames Is Nothing Then xGroupNames = New ArrayList
			SetGroupAllControlList(xData, vContainer)

			Dim xFileStream As New FileStreamClass

			With xData
				xFileStream.Data.Add("Private Sub InitializeControlOn" & vGroupName & "(ByVal vNode As TreeNode)")
				xGroupNames.Add(vGroupName)
				For Each xControlName As String In .Key
					' Each pattern is tested on its own against the stored ToString text, and the
					' dots in the patterns match any character; TabControls and DataGridViews,
					' though registered, get no line.
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.Label").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Text = """"")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.TextBox").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Text = """"")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.ComboBox").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Text = """"")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.ListBox").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Items.Clear")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.CheckBox").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Checked = False")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.RadioButton").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Checked = False")
					End If
					If Regex.Match(.Thread(xControlName).DataValue("Type"), "System.Windows.Forms.ListView").Success Then
						xFileStream.Data.Add(vbTab & xControlName & ".Clear")
					End If
				Next
				xFileStream.Data.Add("End Sub")

				'最終書き出し時に作成されていたInitializeControlOnハンドラをすべて抽出する
				'グループ毎の処理の分岐コードを書き出す
				If vLastFlag Then

					xFileStream.Data.Add("'以下をeInitializePanelイベントに貼り付ける")
					xFileStream.Data.Add("Select Case vName")

					For Each xGroupName As String In xGroupNames
						xFileStream.Data.Add(vbTab & "Case """ & xGroupName & """")
						xFileStream.Data.Add(vbTab & vbTab & "InitializeControlOn" & xGroupName & "(vNode)")
					Next

					xFileStream.Data.Add("End Select")
				End If
			End With

			xFileStream.Write(vFileName, True)
		End Sub

		''' <summary>
		''' ListViewのカラムヘッダーが存在するか？
		''' </summary>
		''' <param name="vListView">対象ListView</param>
		''' <param name="vText">カラムヘッダーテキスト</param>
		Private Function ExistsListViewColumnHeaderText(vListView As ListView, vText As String) As Boolean
			' Compares header Text only, so LoadListView treats any column with the same caption
			' as already present, whatever its Name.
			With vListView
				For Each xColumnHeader As ColumnHeader In .Columns
					If xColumnHeader.Text = vText Then Return True
				Next
			End With

			Return False
		End Function
	End Class

End Namespace
