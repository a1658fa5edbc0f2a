' Shows one modal dialog in one of three modes and returns the entered value, or Nothing: free
' text, a pick list, or a path or file field with a browse button. Each shared function creates
' the form and hides the controls of the other modes. It then takes the button captions from the
' shared translation table, shows the form modally and reads the active control back only when the
' result is OK. When cancelling is not allowed, the Cancel button and control box are hidden and
' OnClosing refuses any close that is not OK.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class InputBox
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Used only by the path and file modes, as the description or title of the browse picker; it
	''' stays Nothing when the caller gave no title, while the window caption falls back to the
	''' product name.
	''' </summary>
	Dim Title As String
	' Texts for the captions, from <language>.txt in the program's folder.
	Shared trans As New TranslationClass(Application.StartupPath)
	''' <summary>
	''' Chooses which picker ActionButton_Click opens; any value other than ActionTypePath gets the
	''' file picker.
	''' </summary>
	Const ActionTypePath As Integer = 0, ActionTypeFile As Integer = 1
	''' <summary>
	''' Defaults to the folder picker, so only InputFileName has to set it.
	''' </summary>
	Dim _ActionType As Integer = ActionTypePath

	''' <summary>
	''' Returns the text box contents on OK, including an empty string, and Nothing on any other
	''' result, so callers can tell a blank entry from a cancel.
	''' </summary>
	Public Shared Function EingabeText(Prompt As String, MayCancel As Boolean, Optional Title As String = Nothing, Optional DefaultValue As String = "") As String
		Using eb As New InputBox

			eb.OK.Text = trans.late(14, "Ok")
			eb.Cancel.Text = trans.late(15, "Abbrechen")
			eb.EingabeTextBox.Visible = True
			eb.AuswahlListeBox.Visible = False
			eb.TextBox2.Visible = False
			eb.ActionButton.Visible = False
			eb.Label1.Text = Prompt
			eb.EingabeTextBox.Text = DefaultValue
			eb.Cancel.Visible = MayCancel
			' Hiding the control box together with Cancel removes the close button; OnClosing
			' blocks the remaining ways of closing.
			eb.ControlBox = MayCancel
			If Title Is Nothing Then
				eb.Text = Application.ProductName
			Else
				eb.Text = Title
			End If

			Dim Result As DialogResult = eb.ShowDialog
			Select Case Result
				Case Windows.Forms.DialogResult.OK
					Return eb.EingabeTextBox.Text
				Case Else
					Return Nothing
			End Select
		End Using
	End Function

	''' <summary>
	''' With Style DropDown the user may type a value that is not in the list; the result then comes
	''' from the box text.
	''' </summary>
	Public Shared Function AuswahlListe(Prompt As String, MayCancel As Boolean, SelectionList As List(Of String), Optional Style As ComboBoxStyle = ComboBoxStyle.DropDownList,
	Optional Title As String = Nothing, Optional DefaultValue As String = Nothing) As String
		Using eb As New InputBox
			With eb
				.OK.Text = trans.late(14, "Ok")
				.Cancel.Text = trans.late(15, "Abbrechen")
				.EingabeTextBox.Visible = False
				.TextBox2.Visible = False
				.ActionButton.Visible = False
				.AuswahlListeBox.DropDownStyle = Style
				.AuswahlListeBox.Visible = True
				.Label1.Text = Prompt
				' Bound as DataSource, so SelectedItem is always one of the caller's strings.
				.AuswahlListeBox.DataSource = SelectionList
				If DefaultValue Is Nothing Then
					' With no default the first entry is preselected; an empty list leaves nothing
					' selected.
					If SelectionList.Count >= 1 Then
						.AuswahlListeBox.SelectedItem = SelectionList(0)
					End If
				Else
					.AuswahlListeBox.SelectedItem = DefaultValue
				End If
				.Cancel.Visible = MayCancel
				.ControlBox = MayCancel
				If Title Is Nothing Then
					.Text = Application.ProductName
				Else
					.Text = Title
				End If

				Dim Result As DialogResult = .ShowDialog
				Select Case Result
					Case Windows.Forms.DialogResult.OK
						' Falls back to the box text when nothing is selected, for example with an
						' empty list.
						If .AuswahlListeBox.SelectedItem Is Nothing = False Then
							Return .AuswahlListeBox.SelectedItem.ToString
						Else
							Return .AuswahlListeBox.Text
						End If
					Case Else
						Return Nothing
				End Select
			End With
		End Using
	End Function

	''' <summary>
	''' The browse button opens a folder picker here because _ActionType keeps its default.
	''' </summary>
	Public Shared Function InputPath(Prompt As String, MayCancel As Boolean, Optional Title As String = Nothing, Optional DefaultValue As String = "") As String
		Using eb As New InputBox

			eb.OK.Text = trans.late(14, "Ok")
			eb.Cancel.Text = trans.late(15, "Abbrechen")
			eb.EingabeTextBox.Visible = False
			eb.AuswahlListeBox.Visible = False
			eb.TextBox2.Visible = True
			eb.ActionButton.Visible = True
			eb.Label1.Text = Prompt
			eb.TextBox2.Text = DefaultValue
			eb.Cancel.Visible = MayCancel
			eb.ControlBox = MayCancel
			If Title Is Nothing Then
				eb.Text = Application.ProductName
			Else
				eb.Text = Title
			End If
			' Stores the caller's title, possibly Nothing, for the picker opened by
			' ActionButton_Click.
			eb.Title = Title

			Dim dr As DialogResult = eb.ShowDialog
			Select Case dr
				Case Windows.Forms.DialogResult.OK
					Return eb.TextBox2.Text
				Case Else
					Return Nothing
			End Select
		End Using
	End Function

	Public Shared Function InputFileName(Prompt As String, MayCancel As Boolean, Optional Title As String = Nothing, Optional DefaultValue As String = "") As String
		Using eb As New InputBox

			' Must be set before ShowDialog so that the browse button opens the file picker.
			eb.ActionType = ActionTypeFile

			eb.OK.Text = trans.late(14, "Ok")
			eb.Cancel.Text = trans.late(15, "Abbrechen")
			eb.EingabeTextBox.Visible = False
			eb.AuswahlListeBox.Visible = False
			eb.TextBox2.Visible = True
			eb.ActionButton.Visible = True
			eb.Label1.Text = Prompt
			eb.TextBox2.Text = DefaultValue
			eb.Cancel.Visible = MayCancel
			eb.ControlBox = MayCancel
			If Title Is Nothing Then
				eb.Text = Application.ProductName
			Else
				eb.Text = Title
			End If
			eb.Title = Title

			Dim dr As DialogResult = eb.ShowDialog
			Select Case dr
				Case Windows.Forms.DialogResult.OK
					Return eb.TextBox2.Text
				Case Else
					Return Nothing
			End Select
		End Using
	End Function

	Public Sub New()
		MyBase.new()
		InitializeComponent()
		' A fixed dialog border stops the user from resizing the form.
		FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
	End Sub

	''' <summary>
	''' Write-only; ActionButton_Click reads the value through _ActionType.
	''' </summary>
	Friend WriteOnly Property ActionType As Integer
		Set(value As Integer)
			_ActionType = value
		End Set
	End Property

	''' <summary>
	''' While Cancel is hidden, every close is cancelled unless DialogResult is OK, so the user has
	''' to confirm with OK.
	''' </summary>
	Protected Overrides Sub OnClosing(e As CancelEventArgs)
		If Cancel.Visible = False Then
			If DialogResult <> Windows.Forms.DialogResult.OK Then
				e.Cancel = True
			End If
		End If
	End Sub

	Private Sub ActionButton_Click(sender As System.Object, e As System.EventArgs) Handles ActionButton.Click
		Select Case _ActionType
			Case ActionTypePath
				Dim fld As New FolderBrowserDialog
				With fld
					.RootFolder = Environment.SpecialFolder.Desktop
					.Description = Title
					.ShowNewFolderButton = True
					' Starts the folder picker at the current text, so browsing again resumes from
					' the last choice.
					.SelectedPath = TextBox2.Text
				End With
				If fld.ShowDialog <> Windows.Forms.DialogResult.OK Then Return
				TextBox2.Text = fld.SelectedPath
			Case Else

				Dim ofd As New OpenFileDialog
				With ofd
					.Reset()
					.CheckFileExists = True
					' Opens in the folder of the current file when that file exists, otherwise on
					' the desktop.
					If IO.File.Exists(TextBox2.Text) Then
						.InitialDirectory = IO.Path.GetDirectoryName(TextBox2.Text)
					Else
						.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
					End If


					.Multiselect = False
					.SupportMultiDottedExtensions = True
					' The first filter matches the extension of the current text, for example
					' "C:\a\b.jpg" gives "(*.jpg)|*.jpg" and an empty text gives "(*)|*"; the
					' translated all-files entry must keep its leading pipe to join on.
					Dim extension As String = IO.Path.GetExtension(TextBox2.Text)
					.Filter = "(*" & extension & ")|*" & extension
					.Filter &= trans.late(16, "|All|*.*")

					.Title = Title
					' Preselects the current file name in the picker.
					.FileName = IO.Path.GetFileName(TextBox2.Text)
				End With
				If ofd.ShowDialog <> Windows.Forms.DialogResult.OK Then Return
				TextBox2.Text = ofd.FileName
		End Select
	End Sub
End Class
