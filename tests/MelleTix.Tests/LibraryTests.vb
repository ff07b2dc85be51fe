Imports System.Reflection

''' <summary>
''' Drives FrmMain's library features: tree scanning, recovery from a broken index, thumbnail
''' import, export and delete, dropped instructions, and a command-line launch that fails. Private
''' members are reached by reflection, through Invoke for methods and GetField for fields, so
''' renaming one of them breaks these tests at run time rather than at compile time. Dialogs are
''' answered by WhenFormOpens, which must be armed before the call that opens the modal window,
''' because that call returns only after the window closes. Library tests work in folders under the
''' temp path that NewFolder recreates.
''' </summary>
Public Class LibraryTests

    Private Shared Function Invoke(form As MelleTix.FrmMain, name As String, ParamArray args As Object()) As Object
        ' Only non-public instance methods are found. An unknown name makes GetMethod return
        ' Nothing, so the call fails with a NullReferenceException rather than a clear message.
        Return GetType(MelleTix.FrmMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    Private Shared Function NewFolder(name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), name)
        ' Deleting the folder first means files from an earlier run cannot show up in a scan.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' The trailing separator lets callers append file names directly, as in library &
        ' "Game.tap".
        Return folder & Path.DirectorySeparatorChar
    End Function

    ' Runs answer on the next window titled title once it is open, as a user at that window.
    Friend Shared Sub WhenFormOpens(title As String, answer As Action(Of Control.ControlCollection))
        ' A WinForms Timer ticks on the UI thread's message loop, so it still fires while a modal
        ' dialog runs its own loop. It polls every 100 ms.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each dialog As Form In Application.OpenForms
                    If dialog.Text <> title Then Continue For
                    ' The timer stops before answering, so it answers one window only. If no
                    ' window with that title opens, it keeps polling.
                    timer.Stop()
                    answer(dialog.Controls)
                    Return
                Next
            End Sub
        timer.Start()
    End Sub

    ' Answers the next file dialog titled title with fileName, as a user typing it and pressing
    ' Open, or the button given.
    Friend Shared Sub AnswerFileDialog(title As String, fileName As String, Optional button As String = "Open")
        WhenFormOpens(title,
            Sub(controls)
                ' The file name box is taken to be the first control whose exact type is ComboBox
                ' and whose style is DropDown. Subclasses are passed over.
                controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                PressButton(controls, button)
            End Sub)
    End Sub

    Friend Shared Sub PressButton(controls As Control.ControlCollection, text As String)
        ' First throws when no button carries that text, so a changed caption fails the test here.
        controls.OfType(Of Button)().First(Function(c) c.Text = text).PerformClick()
    End Sub

    ' FrmMain loads its tree icons from Application.StartupPath, which under the test host is the
    ' host's folder: the icons built beside the tests are copied there first.
    Private Shared Function NewMainForm() As MelleTix.FrmMain
        Dim icons As String = Path.Combine(Application.StartupPath, "Assets", "TreeIcons")
        Directory.CreateDirectory(icons)
        For Each icon As String In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Assets", "TreeIcons"))
            File.Copy(icon, Path.Combine(icons, Path.GetFileName(icon)), True)
        Next
        Return New MelleTix.FrmMain()
    End Function

    ' Puts Game.tap into library as the 48K folder and makes it the current item, as selecting it
    ' in the tree does.
    Private Shared Sub SelectGame(form As MelleTix.FrmMain, library As String)
        File.WriteAllBytes(library & "Game.tap", {0})
        form.FileDirs.Spec48K = library
        ' sCurrentItem is a private static field. Its RootPath, Name and Tag fields are set as a
        ' tree selection would set them, with Tag holding the full path.
        Dim current As Object = GetType(MelleTix.FrmMain).GetField("sCurrentItem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        current.GetType().GetField("RootPath").SetValue(current, "48K")
        current.GetType().GetField("Name").SetValue(current, "Game")
        current.GetType().GetField("Tag").SetValue(current, library & "Game.tap")
        form.lblFileName.Text = "Game"
    End Sub

    <Fact>
    Public Sub ScanNamesNestedFoldersByTheirNames()
        Dim library As String = NewFolder("library_scan")
        Directory.CreateDirectory(Path.Combine(library, "Arcade", "Classic"))
        File.WriteAllBytes(Path.Combine(library, "Arcade", "Classic", "game.tap"), {0})
        ' This file must not be listed, because ".s" is only the start of ".sna": the scan has to
        ' match whole extensions, which is why Assert.Single expects the one game.
        File.WriteAllText(Path.Combine(library, "Arcade", "Classic", "notes.s"), "")   ' ".s" only begins ".sna"

        Using form As MelleTix.FrmMain = NewMainForm()
            Dim root As New TreeNode("48K")
            Invoke(form, "PopulateTreeView", library, root, "")

            Assert.Equal("Arcade", root.Nodes(0).Text)
            Assert.Equal("Classic", root.Nodes(0).Nodes(0).Text)
            Assert.Equal("game", Assert.Single(root.Nodes(0).Nodes(0).Nodes).Text)
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableLibraryIndexIsRescannedWithItsSearchList()
        Dim library As String = NewFolder("library_index")
        ' The index and tree state sit in the folder above MyDocuments. saved keeps their bytes so
        ' the Finally block can put them back, or delete them if they were not there before.
        Dim index As String = Path.Combine(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)), "MelleTix.dat")
        Dim state As String = Path.Combine(Path.GetDirectoryName(index), "MelleTix.TreeViewState.json")
        Dim saved = {index, state}.Where(AddressOf File.Exists).ToDictionary(Function(f) f, AddressOf File.ReadAllBytes)
        Try
            ' The JSON is cut off, so reading the index must fail and a rescan must rebuild both
            ' the tree and the search list.
            File.WriteAllText(index, "[{""Text"":""48K"",")             ' cut short, as by a crash while saving
            Using form As MelleTix.FrmMain = NewMainForm()
                SelectGame(form, library)
                form.EmulatorSettings = New MelleTix.FrmMain.EmuSettings With {.Enable48K = True}
                form.ReadRomDirs("")                                   ' as the form's Load does

                Assert.Equal("Game", form.TreeView1.Nodes(0).Nodes(0).Text)
                Assert.Contains("Game", form.txtSearch.AutoCompleteCustomSource.Cast(Of String)())
            End Using
        Finally
            ' Later forms in this run would write their tree state there too.
            GetType(MelleTix.FrmMain).GetField("MelleTixDataPath", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
            For Each kept In {index, state}
                If saved.ContainsKey(kept) Then File.WriteAllBytes(kept, saved(kept)) Else File.Delete(kept)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ImportedPictureIsShownExportedInThePickedTypeAndDeleted()
        Dim library As String = NewFolder("library_images")
        Directory.CreateDirectory(library & "Thumbs")

        Using form As MelleTix.FrmMain = NewMainForm()
            form.FileDirs.Thumbnails = "Thumbs" & Path.DirectorySeparatorChar
            form.EmulatorSettings.scrThumbnails = True
            SelectGame(form, library)
            ' The stored mode is set to 1 before ChangePreviewMode(0), so the call starts from a
            ' mode other than the one it asks for.
            GetType(MelleTix.FrmMain).GetField("iPreviewMode", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 1)
            Invoke(form, "ChangePreviewMode", 0)

            For Each format As Imaging.ImageFormat In {Imaging.ImageFormat.Png, Imaging.ImageFormat.Bmp}
                ' ImageFormat.ToString gives "Png" and "Bmp" here, so each format writes its own
                ' file.
                Dim picture As String = Path.Combine(Path.GetTempPath(), "import." & format.ToString())
                Using bmp As New Bitmap(7, 5)
                    bmp.Save(picture, format)
                End Using
                AnswerFileDialog("Select file to import", picture)
                form.tsImagePreviewImport.PerformClick()

                Assert.Equal(New Size(7, 5), form.pbPreview.Image.Size)
                Dim exported As String = Path.Combine(Path.GetTempPath(), "export.gif")   ' the dialog's first type
                ' Deleting the old export makes the GIF check read only this run's output. "GIF8"
                ' is the start of every GIF signature.
                File.Delete(exported)
                AnswerFileDialog("Save As", exported, "Save")
                form.tsImagePreviewExport.PerformClick()
                Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(File.ReadAllBytes(exported), 0, 4))
                form.tsImagePreviewDelete.PerformClick()
                ' Delete must remove the imported picture from Thumbs, leaving the folder empty
                ' for the next format.
                Assert.Empty(Directory.GetFiles(library & "Thumbs"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DroppedInstructionsAreSavedAsRtfAndKeepTheirLines()
        Dim library As String = NewFolder("library_info")
        Directory.CreateDirectory(library & "Info")

        Using form As MelleTix.FrmMain = NewMainForm()
            form.FileDirs.Info = "Info" & Path.DirectorySeparatorChar
            SelectGame(form, library)
            ' The text uses a bare LF, and the last assert checks that this line break survives
            ' the save to RTF and the reload.
            Dim dropped As New DataObject(DataFormats.Text, "Some instructions" & vbLf & "Line 2")
            Invoke(form, "TextBoxDrop_DragDrop", form.txtInfo, New DragEventArgs(dropped, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))

            Assert.StartsWith("{\rtf", File.ReadAllText(library & "Info" & Path.DirectorySeparatorChar & "Game.RTF"))
            ' The same pattern as the preview: the stored mode is set to 1, then the switch to 0
            ' reloads the saved file.
            GetType(MelleTix.FrmMain).GetField("iInfoMode", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 1)
            Invoke(form, "ChangeInfoMode", 0)
            Assert.Equal("Some instructions" & vbLf & "Line 2", form.txtInfo.Text.TrimEnd())
        End Using
    End Sub

    <Fact>
    Public Sub UnsupportedFileFromTheCommandLineEndsInTheLoadError()
        Dim notes As String = Path.Combine(Path.GetTempPath(), "notes.txt")
        File.WriteAllText(notes, "not a tape")
        Dim answered As Boolean = False

        Using form As MelleTix.FrmMain = NewMainForm()
            ' As the command line `MelleTix.exe /machine 48k notes.txt` sets them.
            For Each setting In {("_standaloneMode", CObj(True)), ("_standaloneMachine", "48k"), ("_standaloneFilename", notes)}
                GetType(MelleTix.FrmMain).GetField(setting.Item1, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, setting.Item2)
            Next
            ' The flag records that the error box really opened, and the OK press lets the launch
            ' continue until the form is disposed.
            WhenFormOpens("MelleTix Load Error",
                Sub(controls)
                    answered = True
                    PressButton(controls, "OK")
                End Sub)
            Invoke(form, "LaunchStandaloneMode")

            Assert.True(answered)
            Assert.True(form.IsDisposed)
        End Using
    End Sub

End Class
