''' <summary>
''' Drives the real dialogs under Xvfb: a timer on the dialog's own message loop types and clicks,
''' one step per tick, on the newest open form.
''' </summary>
Public Class InputBoxTests

	Private Shared Function Drive(show As Func(Of String), ParamArray steps As Action(Of Form)()) As String
		Dim i As Integer = 0
		Dim err As Exception = Nothing
		Dim t As New Timer With {.Interval = 200}
		AddHandler t.Tick, Sub()
			If Application.OpenForms.Count = 0 Then Return
			Dim f As Form = Application.OpenForms(Application.OpenForms.Count - 1)
			If err Is Nothing AndAlso i < steps.Length Then
				i += 1
				Try
					steps(i - 1)(f)
					Return
				Catch ex As Exception
					err = ex
				End Try
			End If
			' Failed or out of steps with a dialog still open: close it, so that the test ends.
			If err Is Nothing Then err = New Exception("The dialog is still open after the last step.")
			f.DialogResult = DialogResult.OK
		End Sub
		t.Start()
		Try
			Dim result As String = show()
			If err IsNot Nothing Then Throw err
			Assert.Equal(steps.Length, i)
			Return result
		Finally
			t.Dispose()
		End Try
	End Function

	Private Shared Sub Click(f As Form, name As String)
		CType(f.Controls(name), Button).PerformClick()
	End Sub

	''' <summary>Clicks a button of a nested dialog, which has no control names, by its text.</summary>
	Private Shared Sub ClickText(f As Form, text As String)
		f.Controls.OfType(Of Button).First(Function(b) b.Text = text).PerformClick()
	End Sub

	''' <summary>Clicks "..." later, so that the next tick can drive the nested dialog it opens.</summary>
	Private Shared Sub ClickActionLater(f As Form)
		f.BeginInvoke(New Action(Sub() Click(f, "ActionButton")))
	End Sub

	<Fact>
	Public Sub EingabeTextReturnsTheTypedTextOnOK()
		Assert.Equal("Hallo", Drive(Function() InputBox.EingabeText("Name?", True, "Test", "vorher"),
			Sub(f)
				f.Controls("EingabeTextBox").Text = "Hallo"
				Click(f, "OK")
			End Sub))
	End Sub

	<Fact>
	Public Sub EingabeTextCancelGivesNothingAndWithoutMayCancelOnlyOKCloses()
		Assert.Null(Drive(Function() InputBox.EingabeText("Name?", True), Sub(f) Click(f, "Cancel")))

		Assert.Equal("fertig", Drive(Function() InputBox.EingabeText("Name?", False),
			Sub(f)
				Assert.False(f.Controls("Cancel").Visible)
				Assert.False(f.ControlBox)
				f.Close()
			End Sub,
			Sub(f)
				Assert.True(f.Visible)
				f.Controls("EingabeTextBox").Text = "fertig"
				Click(f, "OK")
			End Sub))
	End Sub

	<Fact>
	Public Sub AuswahlListePreselectsAndReturnsTheChoiceOrTypedText()
		Dim list As New List(Of String) From {"eins", "zwei", "drei"}
		Assert.Equal("zwei", Drive(Function() InputBox.AuswahlListe("Wahl?", True, list, DefaultValue:="zwei"), Sub(f) Click(f, "OK")))
		Assert.Equal("eins", Drive(Function() InputBox.AuswahlListe("Wahl?", True, list), Sub(f) Click(f, "OK")))
		Assert.Equal("vier", Drive(Function() InputBox.AuswahlListe("Wahl?", True, list, ComboBoxStyle.DropDown),
			Sub(f)
				Dim box As ComboBox = f.Controls("AuswahlListeBox")
				' Typing a text that is not in the list clears the selection; setting Text from code does not.
				box.SelectedIndex = -1
				box.Text = "vier"
				Click(f, "OK")
			End Sub))
	End Sub

	<Fact>
	Public Sub InputPathReturnsTheFolderChosenInTheBrowser()
		' The browser's tree starts at the desktop, so the folders lie there.
		Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "HintergrdTest" & Guid.NewGuid.ToString("N"))
		Dim chosen As String = IO.Path.Combine(folder, "gewählt")
		IO.Directory.CreateDirectory(chosen)
		Try
			Assert.Equal(chosen, Drive(Function() InputBox.InputPath("Ordner?", True, DefaultValue:=folder),
				AddressOf ClickActionLater,
				Sub(f)
					Dim tree As TreeView = f.Controls.OfType(Of TreeView).First
					Assert.Equal(folder, tree.SelectedNode.Tag)
					tree.SelectedNode.Expand()
					tree.SelectedNode = tree.SelectedNode.Nodes(0)
					ClickText(f, "OK")
				End Sub,
				Sub(f)
					Assert.Equal(chosen, f.Controls("TextBox2").Text)
					Click(f, "OK")
				End Sub))
		Finally
			IO.Directory.Delete(folder, True)
		End Try
	End Sub

	<Fact>
	Public Sub InputFileNameReturnsTheFileChosenInTheDialog()
		Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
		Dim entry As String = IO.Path.Combine(folder, "alt.txt")
		IO.File.WriteAllText(entry, "")
		IO.File.WriteAllText(IO.Path.Combine(folder, "neu.txt"), "")
		Try
			Assert.Equal(IO.Path.Combine(folder, "neu.txt"), Drive(Function() InputBox.InputFileName("Datei?", True, DefaultValue:=entry),
				AddressOf ClickActionLater,
				Sub(f)
					' Mono shows a common dialog in a form whose field owner holds the dialog object.
					Dim dialog As OpenFileDialog = f.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
					Assert.Equal("(*.txt)|*.txt|All|*.*", dialog.Filter)
					Assert.Equal(folder, dialog.InitialDirectory)
					' The file name box shows the current entry's name; the user types another.
					f.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "alt.txt").Text = "neu.txt"
					ClickText(f, "Open")
				End Sub,
				Sub(f) Click(f, "OK")))
		Finally
			IO.Directory.Delete(folder, True)
		End Try
	End Sub
End Class
