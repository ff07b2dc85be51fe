' Launches the built-in Spectrum emulator for the selected library entry, and builds, caches,
' filters and remembers the game library tree. PlayClicked resolves the selected item's path and
' sets up a frmSpectrum from EmulatorSettings. It picks the machine from the item's root node
' ("48K" or "128K"), shows the form, then passes the file to TryLaunchBuiltInFile, which chooses
' tape or snapshot loading by extension. ReadRomDirs either loads the cached tree from
' MelleTix.dat, kept in the parent folder of Documents, or scans the enabled 48K/128K folders with
' PopulateTreeView, skipping asset folders, and writes the cache. Expanded nodes, the selection
' and the scroll position go to a JSON file beside that cache; they are saved on every expand,
' collapse, select and on closing, and restored after each reload.
Imports System.IO
Imports System.Text.Json
Imports System.Drawing.Imaging
Imports System.ComponentModel

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    '^^^^^^^^^^^^^^^^^^^^^
    'Global Variables
    'vvvvvvvvvvvvvvvvvvvvv

    '^^^^^^^^^^^^^^^^^^^^^
    'Launch Emulator
    'vvvvvvvvvvvvvvvvvvvvv
    Private Sub PlayClicked()
        ' An empty Name means no item is selected, so nothing is launched.
        If sCurrentItem.Name = String.Empty Then Return

        ' The tag is wrapped in quotes and then every double quote is stripped, so the result is
        ' the tag's text with all quote characters removed, whether or not it was quoted.
        Dim strFileName As String = ("""" & sCurrentItem.Tag & """").Replace("""", "")
        Dim objSpectrum As frmSpectrum
        ' A blank name skips archive resolution and reaches TryLaunchBuiltInFile as blank, which
        ' starts the machine with no file.
        If Not String.IsNullOrWhiteSpace(strFileName) Then
            Try
                strFileName = ZipFileSupport.ResolveFile(strFileName, Me)
                ' An empty resolved name ends the launch before any emulator form is created.
                If String.IsNullOrEmpty(strFileName) Then Return
            Catch ex As Exception
                MessageBox.Show(Me, "Unable to open the selected game or archive." & Environment.NewLine & Environment.NewLine & ex.Message, "MelleTix Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Returning here also leaves the form creation below undone, so no emulator window
                ' appears after a resolve failure.
                Return
            End Try
        End If

        objSpectrum = New frmSpectrum

        If _standaloneMode Then
            ' Attached before the form is shown, so the handler is in place however quickly the
            ' emulator closes, including the close done by TryLaunchBuiltInFile on a load error.
            AddHandler objSpectrum.FormClosed, AddressOf StandaloneEmulatorClosed
        End If

        With objSpectrum
            'Hide machine selection controls
            Dim sMachine As String = String.Empty

            If Not _standaloneMode Then
                .ConfigureForEmbeddedGameLaunch()
            End If
            .SetStandaloneMode(_standaloneMode)
            ._cmbJoystick.Text = EmulatorSettings.Joystick
            .SetULAPlusSupportEnabled(EmulatorSettings.EnableULAPlus)
            Dim bStartFullScreen As Boolean = EmulatorSettings.SinclairFullScreen
            ' In standalone mode an explicit fullscreen override wins over the saved setting, in
            ' either direction.
            If _standaloneMode AndAlso _standaloneFullscreenOverride.HasValue Then
                bStartFullScreen = _standaloneFullscreenOverride.Value
            End If
            Dim bScanlinesEnabled As Boolean = EmulatorSettings.EnableScanlines
            ._scanlinesEnabled = bScanlinesEnabled
            ._scanlinesMenuItem.Checked = bScanlinesEnabled
            Dim bShowFPS As Boolean = EmulatorSettings.ShowFPS
            ._fpsCounterEnabled = bShowFPS
            ._fpsCounterMenuItem.Checked = bShowFPS
            ' Only these two border names select artwork; any other value, including an empty one,
            ' turns the artwork off.
            Select Case EmulatorSettings.FullscreenBorder
                Case "Loading Screens"
                    .SetFullScreenBorderArtwork("Collage1.png")
                Case "Classic Portable TV"
                    .SetFullScreenBorderArtwork("classic_tv.png")
                Case Else
                    .DisableFullScreenBorderArtwork()
            End Select
            If bStartFullScreen Then
                objSpectrum.StartInFullScreen()
            End If


            Select Case sCurrentItem.RootPath
                Case "48K"
                    ' If Model48K matches none of these cases, sMachine stays empty and AyEnabled
                    ' is not set here.
                    Select Case EmulatorSettings.Model48K
                        Case "48K"
                            sMachine = "ZX Spectrum 48K"
                            .AyEnabled = False
                        Case "48K + AY Sound"
                            sMachine = "ZX Spectrum 48K"
                            .AyEnabled = True
                        Case "48K +SamRam"
                            sMachine = "ZX Spectrum 48K +SamRam"
                            .AyEnabled = False
                    End Select
                    ' The machine is chosen by value, and the picker is hidden because the machine
                    ' is fixed by the library root.
                    ._cmbMachine.SelectedItem = sMachine
                    ._cmbMachine.Visible = False
                    ._lblMachine.Visible = False
                    If _standaloneMode Then
                        ' The form is shown before the file is handed over, so loading happens on
                        ' a visible emulator window.
                        .Show()
                    Else
                        .Show(Me)
                    End If

                    If Not TryLaunchBuiltInFile(objSpectrum, strFileName) Then
                        ' On failure the emulator form has already been closed and disposed, and
                        ' returning here also skips the Hide below, so the main form stays
                        ' visible.
                        Return
                    End If

                Case "128K"
                    ' Every 128K launch has AY sound on, whichever 128K model is chosen.
                    .AyEnabled = True

                    Select Case EmulatorSettings.Model128K
                        Case "128K"
                            sMachine = "ZX Spectrum 128K"
                        Case "128K +2"
                            sMachine = "ZX Spectrum +2"
                    End Select
                    ._cmbMachine.SelectedItem = sMachine
                    ._cmbMachine.Visible = False
                    ._cmbMachine.Visible = False
                    ._lblMachine.Visible = False
                    If _standaloneMode Then
                        objSpectrum.Show()
                    Else
                        objSpectrum.Show(Me)
                    End If

                    If Not TryLaunchBuiltInFile(objSpectrum, strFileName) Then
                        Return
                    End If

                Case Else
                    ' Only "48K" and "128K" roots are handled; this exception is not caught in
                    ' this method and goes to the caller.
                    Throw New Exception("How did you get here?  The built-in emulator only supports 48K and 128K games.  Please report this error to the developer.")
            End Select

            ' Tape loading options are applied after the file has been passed to the emulator.
            .SetTapeLoadingOptions(EmulatorSettings.TZXLoadingSound, EmulatorSettings.TZXTurboLoad, EmulatorSettings.TZXSmartLoad)

        End With
        If _standaloneMode Then
            ' In standalone mode the main form is hidden only after a successful launch.
            Hide()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a blank machine, tape or snapshot was started, and False after showing an
    ''' error and disposing the emulator form. .TAP/.TZX go to LaunchTape and .SNA/.Z80 to
    ''' LaunchSnapshot, matched case-insensitively; any other extension is thrown as
    ''' InvalidDataException so it takes the same error path as a failed load.
    ''' </summary>
    Private Function TryLaunchBuiltInFile(emulatorForm As frmSpectrum, fileName As String) As Boolean
        Try
            Dim selectedPath As String = fileName
            If String.IsNullOrWhiteSpace(selectedPath) Then
                emulatorForm.LaunchBlankMachine()
                Return True
            End If

            If selectedPath.EndsWith(".TAP", StringComparison.OrdinalIgnoreCase) OrElse selectedPath.EndsWith(".TZX", StringComparison.OrdinalIgnoreCase) Then
                emulatorForm.LaunchTape(selectedPath)
            ElseIf selectedPath.EndsWith(".SNA", StringComparison.OrdinalIgnoreCase) OrElse selectedPath.EndsWith(".Z80", StringComparison.OrdinalIgnoreCase) Then
                emulatorForm.LaunchSnapshot(selectedPath)
            Else
                Throw New InvalidDataException("The selected archive entry is not a supported Spectrum file.")
            End If

            Return True
        Catch ex As Exception
            ' The load error message is shown first: in standalone mode closing the emulator form
            ' closes this form too. Errors while closing the form are then swallowed.
            MessageBox.Show(Me, "Unable to load the selected game or snapshot." & Environment.NewLine & Environment.NewLine & ex.Message, "MelleTix Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Try
                ' The form may already be disposed if the load failure closed it, so it is only
                ' closed and disposed when still alive.
                If Not emulatorForm.IsDisposed Then
                    emulatorForm.Close()
                    emulatorForm.Dispose()
                End If
            Catch
            End Try

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the text before the first backslash, e.g. "48K\Arcade\Game" gives "48K". With no
    ''' backslash InStr returns 0, so Left is asked for -1 characters and raises an
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function GetRootPath(Path As String) As String
        Dim i As Integer = InStr(Path, "\")
        Return Strings.Left(Path, i - 1)
    End Function

    '^^^^^^^^^^^^^^^^^^^^^^^^^^
    'Read Roms Into Treeview
    'vvvvvvvvvvvvvvvvvvvvvvvvvv
    Public Sub ReadRomDirs(Optional FilterName As String = "")

        ' The current expansion state is written out before the tree is cleared, so
        ' RestoreTreeViewExpansionState at the end can bring it back onto the reloaded nodes.
        SaveTreeViewExpansionState()

        'disable treeview to prevent user activity while the treeview is reloaded
        TreeView1.Enabled = False

        'ensure the info folders exist, if not create them
        Dim ComputerInfo = My.Computer.FileSystem.Drives
        Dim driveName As String = String.Empty

        With EmulatorSettings

            'create directories even if they do not exist
            If .Enable48K Then
                ' Each asset flag is replaced by the result of creating its folder, so a folder
                ' that cannot be created turns that feature off for the rest of the session.
                ' Because the 128K block tests the same flags, a 48K failure also skips the 128K
                ' folder. Doubled backslashes are collapsed, e.g. "C:\Games\48K\" & "\" & "Info"
                ' becomes "C:\Games\48K\Info".
                If .infInstructions Then .infInstructions = TryCreateFolder((Replace(FileDirs.Spec48K & "\" & FileDirs.Info, "\\", "\")))
                If .scrAdvert Then .scrAdvert = TryCreateFolder((Replace(FileDirs.Spec48K & "\" & FileDirs.Adverts, "\\", "\")))
                If .scrCover Then .scrCover = TryCreateFolder((Replace(FileDirs.Spec48K & "\" & FileDirs.Cover, "\\", "\")))
                If .scrScreens Then .scrScreens = TryCreateFolder((Replace(FileDirs.Spec48K & "\" & FileDirs.Screens, "\\", "\")))
                If .scrThumbnails Then .scrThumbnails = TryCreateFolder((Replace(FileDirs.Spec48K & "\" & FileDirs.Thumbnails, "\\", "\")))
            End If
            If .Enable128K Then
                If .infInstructions Then .infInstructions = TryCreateFolder((Replace(FileDirs.Spec128K & "\" & FileDirs.Info, "\\", "\")))
                If .scrAdvert Then .scrAdvert = TryCreateFolder((Replace(FileDirs.Spec128K & "\" & FileDirs.Adverts, "\\", "\")))
                If .scrCover Then .scrCover = TryCreateFolder((Replace(FileDirs.Spec128K & "\" & FileDirs.Cover, "\\", "\")))
                If .scrScreens Then .scrScreens = TryCreateFolder((Replace(FileDirs.Spec128K & "\" & FileDirs.Screens, "\\", "\")))
                If .scrThumbnails Then .scrThumbnails = TryCreateFolder((Replace(FileDirs.Spec128K & "\" & FileDirs.Thumbnails, "\\", "\")))
            End If

        End With


        'lets not hard code this in... we'll dynamically set the location for later
        MelleTixDataPath = Path.Combine(Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)), "MelleTix.dat")

        'if the treeview has already been saved we can get it from the file
        If My.Computer.FileSystem.FileExists(MelleTixDataPath) Then

            'the treeview has already been saved, get from the file
            'treeview is always empty at this point, clear it to be sure
            TreeView1.Nodes.Clear()

            'populate the treeview with the contents of the file

            Try
                ' Updates are suspended during the load. Asset folders are stripped after loading
                ' because the cache file may still hold them, and icons are applied because they
                ' come from the node data rather than the file.
                TreeView1.BeginUpdate()
                TreeView1.Nodes.Clear()
                LoadTreeViewFromFile(MelleTixDataPath, TreeView1)
                RemoveExcludedAssetFolders(TreeView1.Nodes)
                ApplyLibraryNodeIcons(TreeView1.Nodes)
                TreeView1.EndUpdate()

                'Build autocomplete list
                If BuildAutocompleteList Then
                    ' The autocomplete list is built only while BuildAutocompleteList is set, and
                    ' the flag is then cleared, so later reloads keep the first list.
                    AutocompleteList.Clear()
                    PopulateAutoCompleteList(TreeView1.Nodes)

                    With txtSearch
                        .AutoCompleteMode = AutoCompleteMode.SuggestAppend
                        .AutoCompleteSource = AutoCompleteSource.CustomSource
                        .AutoCompleteCustomSource = AutocompleteList
                    End With
                    BuildAutocompleteList = False
                End If

                ' TvSaved records whether the tree came from the cache file.
                TvSaved = True

            Catch ex As Exception
                TvSaved = False
                ' EndUpdate is repeated here because the exception may have skipped the one in the
                ' try block.
                TreeView1.EndUpdate()

                'the saved treeview could not be read, remove it and rebuild from the folders
                Try
                    ' A failed delete is ignored; the File.Exists check below decides what happens
                    ' next.
                    File.Delete(MelleTixDataPath)
                Catch
                End Try
                'the whole library is rescanned and saved, and any filter is applied below
                If Not File.Exists(MelleTixDataPath) Then
                    ' With the file gone, the recursive call takes the scanning branch, rebuilds
                    ' the whole unfiltered library and writes a fresh cache.
                    ReadRomDirs("")
                Else
                    ' The unreadable file could not be removed, so the user is told and the tree
                    ' is left as loaded so far.
                    MessageBox.Show(Me, "Unable to read the saved game library." & Environment.NewLine & Environment.NewLine & ex.Message, "MelleTix Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

            'Filter nodes
            If FilterName <> "" Then
                ' The cached tree always holds the full library, so a filter is applied by pruning
                ' nodes after loading.
                FilterNodes(Me.TreeView1.Nodes, FilterName)
            End If

        Else

            ' iNode is the index of the root node just added: "48K" is 0 when enabled, and "128K"
            ' is 1 after it or 0 when 48K is disabled.
            Dim iNode As Integer = 0
            TreeView1.BeginUpdate()
            TreeView1.Nodes.Clear()

            With TreeView1
                'Get all directories in collections and add to treeview
                If EmulatorSettings.Enable48K Then
                    .Nodes.Add("48K")
                    ' In this branch the filter is applied while scanning, so only matching files
                    ' are added and then saved to the cache.
                    PopulateTreeView(FileDirs.Spec48K, .Nodes(iNode), FilterName)
                    iNode = iNode + 1
                End If

                If EmulatorSettings.Enable128K Then
                    .Nodes.Add("128K")
                    PopulateTreeView(FileDirs.Spec128K, .Nodes(iNode), FilterName)
                    iNode = iNode + 1
                End If
            End With

            'Filter nodes
            FilterNodes(Me.TreeView1.Nodes, "")
            ' The pruning call above uses an empty filter, which removes nothing.
            ApplyLibraryNodeIcons(TreeView1.Nodes)

            TreeView1.EndUpdate()

            'Save treeview control for future use
            SaveTreeViewToFile(MelleTixDataPath, TreeView1)

            ' Only an unfiltered scan is stored in TvComplete.treeviewComplete.
            If FilterName = "" Then TvComplete.treeviewComplete = Me.TreeView1

            ToolStripStatusLabel1.Text = ""
        End If

        'Build autocomplete list
        If BuildAutocompleteList Then
            ' After a cache load the flag is already cleared, so this mainly builds the list after
            ' a fresh scan.
            AutocompleteList.Clear()
            PopulateAutoCompleteList(TreeView1.Nodes)
            txtSearch.AutoCompleteMode = AutoCompleteMode.SuggestAppend
            txtSearch.AutoCompleteSource = AutoCompleteSource.CustomSource
            txtSearch.AutoCompleteCustomSource = AutocompleteList
            BuildAutocompleteList = False
        End If

        ' Restoring runs after every reload path, filtered or not; paths that no longer exist are
        ' skipped.
        RestoreTreeViewExpansionState()

        'enable treeview
        TreeView1.Enabled = True
    End Sub

    ''' <summary>
    ''' The state file sits in the same folder as MelleTix.dat, so MelleTixDataPath must be set
    ''' before this is called.
    ''' </summary>
    Private Function GetTreeViewStatePath() As String
        Return Path.Combine(Path.GetDirectoryName(MelleTixDataPath), "MelleTix.TreeViewState.json")
    End Function

    ''' <summary>
    ''' Saves expanded node paths, the selected node and the top visible node as JSON. It is skipped
    ''' while a restore is running, because restoring expands and selects nodes, which fires the
    ''' handlers that call this and would overwrite the file half-way through. Any error is ignored.
    ''' </summary>
    Private Sub SaveTreeViewExpansionState()
        If _restoringTreeViewState OrElse TreeView1 Is Nothing OrElse String.IsNullOrEmpty(MelleTixDataPath) Then Return

        Try
            Dim state As New TreeViewPersistedState
            CollectExpandedNodePaths(TreeView1.Nodes, state.ExpandedPaths)

            If TreeView1.SelectedNode IsNot Nothing Then
                state.SelectedPath = TreeView1.SelectedNode.FullPath
            End If

            If TreeView1.TopNode IsNot Nothing Then
                state.TopNodePath = TreeView1.TopNode.FullPath
            End If

            Dim serialized As String = JsonSerializer.Serialize(state)
            File.WriteAllText(GetTreeViewStatePath, serialized)
        Catch ex As Exception
            'if we fail to save this it isn't a show stopper
        End Try
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first and records each expanded node's FullPath, e.g. "48K\Arcade". It
    ''' also descends into collapsed nodes, so expanded nodes under a collapsed parent are kept too.
    ''' </summary>
    Private Sub CollectExpandedNodePaths(nodes As TreeNodeCollection, expandedPaths As List(Of String))
        For Each node As TreeNode In nodes
            If node.IsExpanded Then
                expandedPaths.Add(node.FullPath)
            End If

            If node.Nodes.Count > 0 Then
                CollectExpandedNodePaths(node.Nodes, expandedPaths)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A state file starting with "[" is a plain list of expanded paths and is read as such;
    ''' anything else is read as a TreeViewPersistedState. A missing, unreadable or unparsable file
    ''' leaves the tree unchanged.
    ''' </summary>
    Private Sub RestoreTreeViewExpansionState()
        Dim state As New TreeViewPersistedState

        Try
            Dim statePath As String = GetTreeViewStatePath()
            If Not File.Exists(statePath) Then Return

            Dim raw As String = File.ReadAllText(statePath)
            If raw.TrimStart.StartsWith("[", StringComparison.Ordinal) Then

                'old version, backward compatibility
                Dim legacyPaths = JsonSerializer.Deserialize(Of List(Of String))(raw)
                If legacyPaths IsNot Nothing Then
                    state.ExpandedPaths = legacyPaths
                End If
            Else

                'current version
                Dim parsed = JsonSerializer.Deserialize(Of TreeViewPersistedState)(raw)
                If parsed IsNot Nothing Then
                    state = parsed
                End If

                ' An object without an expanded-paths list deserializes to Nothing here; replacing
                ' it keeps the HashSet constructor below from receiving Nothing.
                If state.ExpandedPaths Is Nothing Then
                    state.ExpandedPaths = New List(Of String)
                End If
            End If
        Catch ex As Exception
            Return
        End Try

        ' The flag stops SaveTreeViewExpansionState while nodes are being expanded and selected,
        ' and Finally clears it even if restoring throws.
        _restoringTreeViewState = True
        TreeView1.BeginUpdate()

        Try
            ' Paths are matched case-insensitively, so a node renamed only in letter case is still
            ' expanded.
            Dim expandedSet As New HashSet(Of String)(state.ExpandedPaths, StringComparer.OrdinalIgnoreCase)
            RestoreExpandedNodes(TreeView1.Nodes, expandedSet)

            If Not String.IsNullOrEmpty(state.SelectedPath) Then
                Dim selectedNode As TreeNode = FindNodeByFullPath(TreeView1.Nodes, state.SelectedPath)
                If selectedNode IsNot Nothing Then
                    TreeView1.SelectedNode = selectedNode
                End If
            End If

            ' The top node is set after expanding and selecting, so the saved scroll position is
            ' applied last to the fully expanded tree.
            If Not String.IsNullOrEmpty(state.TopNodePath) Then
                Dim topNode As TreeNode = FindNodeByFullPath(TreeView1.Nodes, state.TopNodePath)
                If topNode IsNot Nothing Then
                    TreeView1.TopNode = topNode
                End If
            End If
        Finally
            TreeView1.EndUpdate()
            _restoringTreeViewState = False
        End Try
    End Sub

    ''' <summary>
    ''' Parents are visited before their children, so each saved node is expanded in tree order,
    ''' top-down.
    ''' </summary>
    Private Sub RestoreExpandedNodes(nodes As TreeNodeCollection, expandedPaths As HashSet(Of String))
        For Each node As TreeNode In nodes
            If expandedPaths.Contains(node.FullPath) Then
                node.Expand()
            End If

            If node.Nodes.Count > 0 Then
                RestoreExpandedNodes(node.Nodes, expandedPaths)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first node whose FullPath matches case-insensitively, or
    ''' Nothing when none does; every node may be visited.
    ''' </summary>
    Private Function FindNodeByFullPath(nodes As TreeNodeCollection, fullPath As String) As TreeNode
        For Each node As TreeNode In nodes
            If String.Equals(node.FullPath, fullPath, StringComparison.OrdinalIgnoreCase) Then
                Return node
            End If

            Dim childMatch As TreeNode = FindNodeByFullPath(node.Nodes, fullPath)
            If childMatch IsNot Nothing Then Return childMatch
        Next

        Return Nothing
    End Function

    Private Sub TreeView1_StateChanged(sender As Object, e As TreeViewEventArgs) _
        Handles TreeView1.AfterExpand, TreeView1.AfterCollapse, TreeView1.AfterSelect
        SaveTreeViewExpansionState()
    End Sub

    ''' <summary>
    ''' Returns True when the folder already exists or was created, and False only when creating it
    ''' throws.
    ''' </summary>
    Private Function TryCreateFolder(strFolderName As String) As Boolean

        Dim success As Boolean = True

        If Directory.Exists(strFolderName) = False Then
            Try
                Directory.CreateDirectory(strFolderName)
            Catch ex As Exception
                success = False
            End Try
        End If

        Return success
    End Function

    ''' <summary>
    ''' Copies every descendant of parentNode, in pre-order, as flat children of a new detached
    ''' node, keeping only Text and Tag; e.g. A containing B containing C gives B and C as siblings.
    ''' </summary>
    Public Function GetDescendents(parentNode As TreeNode) As TreeNode
        Dim allNodes As New TreeNode
        GetAllDescendents(parentNode, allNodes)
        Return allNodes
    End Function

    Public Sub GetAllDescendents(ByVal parentNode As TreeNode, ByVal nodes As TreeNode)

        Dim childNode As TreeNode

        For Each childNode In parentNode.Nodes
            nodes.Nodes.Add(New TreeNode(childNode.Text) With {.Tag = childNode.Tag})
            GetAllDescendents(childNode, nodes)
        Next

    End Sub

    ''' <summary>
    ''' Compares only the last path segment, case-insensitively and ignoring trailing separators,
    ''' with the last segment of each asset folder name; e.g. "C:\Games\48K\Screens\" is excluded if
    ''' FileDirs.Screens ends in "Screens". Blank input is never excluded, and blank FileDirs
    ''' entries are skipped.
    ''' </summary>
    Private Function IsExcludedAssetFolder(folderPathOrName As String) As Boolean
        If String.IsNullOrWhiteSpace(folderPathOrName) Then Return False

        Dim folderName As String = Path.GetFileName(folderPathOrName.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        Dim excludedFolders As String() = {
            FileDirs.Adverts,
            FileDirs.Cover,
            FileDirs.Info,
            FileDirs.Screens,
            FileDirs.Thumbnails
        }

        For Each excludedFolder As String In excludedFolders
            If String.IsNullOrWhiteSpace(excludedFolder) Then Continue For

            Dim excludedName As String = Path.GetFileName(excludedFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            If String.Equals(folderName, excludedName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub RemoveExcludedAssetFolders(nodes As TreeNodeCollection)
        ' The loop runs backwards so RemoveAt does not shift nodes that are still to be visited.
        For i As Integer = nodes.Count - 1 To 0 Step -1
            Dim node As TreeNode = nodes(i)

            ' Only nodes tagged "folder" can be removed, so a game file whose name matches an
            ' asset folder stays.
            If node.Tag IsNot Nothing AndAlso String.Equals(TryCast(node.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) AndAlso IsExcludedAssetFolder(node.Text) Then
                nodes.RemoveAt(i)
                Continue For
            End If

            If node.Nodes.Count > 0 Then
                RemoveExcludedAssetFolders(node.Nodes)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds matching files of dir first and then one "folder"-tagged node per subfolder, recursing
    ''' into each. File nodes show the name without extension and hold the full path in Tag. The
    ''' filter is a case-insensitive substring test on the file name with its extension, and an
    ''' empty filter matches every file. An exception ends the scan of that directory silently, and
    ''' nodes already added stay.
    ''' </summary>
    Private Sub PopulateTreeView(dir As String, parentNode As TreeNode, Optional FilterName As String = "")

        Dim folder As String
        Dim file As String
        Dim filePaths As String()
        Dim subdirectoryEntries As String()

        Try
            Dim strTvItem As String = String.Empty

            filePaths = Directory.GetFiles(dir)

            'Add files in current directory
            If filePaths.Length <> 0 Then
                Dim dirNode As TreeNode = Nothing
                For Each file In filePaths
                    strTvItem = Path.GetFileName(file)

                    If IsValidExtension(strTvItem) Then
                        If strTvItem.ToUpper.Contains(FilterName.ToUpper) Then
                            dirNode = parentNode.Nodes.Add(StripExtension(strTvItem))
                            ToolStripStatusLabel1.Text = "Adding: " & file
                            dirNode.Tag = file
                            SetLibraryNodeIcon(dirNode)
                        End If
                    End If

                    ' DoEvents lets the status label repaint and the window respond during long
                    ' scans.
                    Application.DoEvents()
                Next
            End If

            'Recurse through subdirectories
            subdirectoryEntries = Directory.GetDirectories(dir)
            If subdirectoryEntries.Length <> 0 Then
                Dim subfolderNode As TreeNode = Nothing
                For Each folder In subdirectoryEntries
                    If IsExcludedAssetFolder(folder) Then
                        Continue For
                    End If

                    ' The node text is the folder path minus the parent path, with separators
                    ' removed; e.g. dir "C:\G\48K" and folder "C:\G\48K\Arcade" give "Arcade".
                    subfolderNode = New TreeNode(Mid(folder, Len(dir) + 1).Replace(Path.DirectorySeparatorChar, "")) With {.Tag = "folder"}
                    parentNode.Nodes.Add(subfolderNode)
                    PopulateTreeView(folder, subfolderNode, FilterName)
                Next
            End If

        Catch ex As Exception

        End Try
        ToolStripStatusLabel1.Text = ""
    End Sub

    ''' <summary>
    ''' Adds the text of every tagged node that is not a folder, at every depth. Root nodes have no
    ''' tag and are left out.
    ''' </summary>
    Public Sub PopulateAutoCompleteList(nc As TreeNodeCollection)

        For i As Integer = nc.Count - 1 To 0 Step -1
            If nc(i).Nodes.Count > 0 Then
                PopulateAutoCompleteList(nc(i).Nodes)
            End If

            Try
                If nc(i).Tag IsNot Nothing AndAlso nc(i).Tag.ToString <> "folder" Then
                    AutocompleteList.Add(nc(i).Text)
                End If

            Catch ex As Exception
                'Do nothing
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Cuts at the last dot: "Manic Miner.tzx" gives "Manic Miner", "a.b.z80" gives "a.b", a name
    ''' without a dot is returned unchanged, and ".tap" gives an empty string.
    ''' </summary>
    Public Shared Function StripExtension(filename As String) As String
        Dim dotPos As Integer
        Dim noDotFileName As String

        noDotFileName = filename
        dotPos = InStrRev(filename, ".")

        If dotPos > 0 Then
            noDotFileName = Strings.Left(filename, dotPos - 1)
        Else
            'Do nothing
        End If

        Return noDotFileName
    End Function

    '^^^^^^^^^^^^^^^^^^^^^^^^^^
    'Filter Treeview
    'vvvvvvvvvvvvvvvvvvvvvvvvvv
    Private Sub FilterNodes(nc As TreeNodeCollection, FilterName As String)

        ' Children are filtered before their parent is checked, so a folder is judged empty only
        ' after its non-matching games have been removed. Game nodes whose text lacks the filter,
        ' case-insensitively, are removed, and so are folders left with no children. Untagged root
        ' nodes and an empty filter leave the tree unchanged. E.g. filter "jet" on folder Arcade
        ' holding "Jet Set Willy" and "Manic Miner" keeps Arcade with only "Jet Set Willy".
        For i As Integer = nc.Count - 1 To 0 Step -1
            If nc(i).Nodes.Count > 0 Then
                'recurse through subfolders/subnodes
                FilterNodes(nc(i).Nodes, FilterName)
            End If

            Try
                If nc(i).Tag IsNot Nothing AndAlso FilterName <> "" Then
                    If nc(i).Tag.ToString <> "folder" Then
                        If Not nc(i).Text.ToUpper.Contains(FilterName.ToUpper) Then
                            nc.RemoveAt(i)
                        End If
                    ElseIf nc(i).Nodes.Count = 0 Then
                        nc.RemoveAt(i)
                    End If
                End If

            Catch ex As Exception
                'Do nothing
            End Try

        Next

    End Sub

    Private Sub ToolsOptions_Click(sender As Object, e As EventArgs) Handles toolsOptions.Click
        'show form
        FrmOptions.ShowDialog()

        'update view with changes
        Try
            ' After the modal options dialog closes, both panels are refreshed with 0 instead of
            ' the -1 and 1 used by the back and forward buttons; errors from the info refresh are
            ' ignored.
            ChangeInfoMode(0)
        Catch ex As Exception
            'Do nothing
        End Try

        ChangePreviewMode(0)
    End Sub

    Private Sub ToolsShowScr_Click(sender As Object, e As EventArgs) Handles toolsViewScr.Click
        FrmViewSCR.ShowScreen(Nothing, Nothing)
    End Sub

    Private Sub TreeView1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TreeView1.KeyPress
        ' Every key press is marked handled, so the tree's own type-to-search does not run.
        e.Handled = True

        If TreeView1.SelectedNode Is Nothing Then Return

        ' Enter launches only file nodes: folder nodes fail the first test, and untagged root
        ' nodes fail the comparison with an empty string.
        If Not TreeView1.SelectedNode.Tag = "folder" AndAlso TreeView1.SelectedNode.Tag > String.Empty Then
            If e.KeyChar = ControlChars.Cr Then
                PlayClicked()
            End If
        End If
    End Sub


    '^^^^^^^^^^^^^^^^^^^^^^
    'TOGGLE EXPAND/COLLAPSE
    'vvvvvvvvvvvvvvvvvvvvvv
    Private Sub BtnExpand_Click(sender As Object, e As EventArgs) Handles btnExpand.Click
        ExpandTree()
    End Sub

    Private Sub ExpandTree()
        TreeView1.ExpandAll()
        ' Each button is disabled after its own action, so only the opposite action is offered.
        btnExpand.Enabled = False
        btnCollapseAll.Enabled = True
    End Sub

    Private Sub BtnCollapseAll_Click(sender As Object, e As EventArgs) Handles btnCollapseAll.Click
        TreeView1.CollapseAll()
        btnExpand.Enabled = True
        btnCollapseAll.Enabled = False
    End Sub

    '^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^
    'MANUALLY CHANGE INFO/PREVIEW MODES
    'vvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
    Private Sub BtnInfoBack_Click(sender As Object, e As EventArgs) Handles BtnInfoBack.Click
        ChangeInfoMode(-1)
    End Sub

    Private Sub BtnInfoFwd_Click(sender As Object, e As EventArgs) Handles BtnInfoFwd.Click
        ChangeInfoMode(1)
    End Sub

    '^^^^^^^^^^^^^^^^^^^^^^^^^^
    'SAVE SCREENSHOT FROM PREVIEW
    'vvvvvvvvvvvvvvvvvvvvvvvvvvvvvv
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' The pieces are joined with no separators added, so the FileDirs values have to carry
        ' them; the preview image must be loaded, or Save is called on Nothing.
        Dim path = GetFilePath() & FileDirs.Screens & lblFileName.Text & ".GIF"
        pbPreview.Image.Save(path, ImageFormat.Gif)
    End Sub

    '^^^^^^^^^^^^^^^^^^^^^^^^^^
    'SAVE USER SETTINGS ON EXIT
    'vvvvvvvvvvvvvvvvvvvvvvvvvvvv
    Private Sub FrmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The tree state is saved before the registry values, and together they record the view
        ' the next session restores.
        SaveTreeViewExpansionState()
        WriteReg(RegPath & "\Settings", "PreviewMode", CStr(iPreviewMode))
        WriteReg(RegPath & "\Settings", "InfoMode", CStr(iInfoMode))
    End Sub

    '^^^^^^^^^^^^^^^^^^^^^^^^^^
    'GET FILE DIR PATH
    'vvvvvvvvvvvvvvvvvvvvvvvvvvv
    Public Function GetFilePath() As String

        ' Any root other than "48K" or "128K" gives an empty string.
        Dim tmpString As String = String.Empty
        Select Case sCurrentItem.RootPath
            Case "48K"
                tmpString = FileDirs.Spec48K
            Case "128K"
                tmpString = FileDirs.Spec128K
        End Select
        Return tmpString
    End Function
End Class
