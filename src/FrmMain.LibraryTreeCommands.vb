Imports System.IO

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Sub SortLibraryFolderContents(folderNode As TreeNode)
        '
        'Sorts a folder's contents alphabetically with folders first so library browsing 
        'remains consistent after scans and file operations
        '
        If folderNode Is Nothing OrElse folderNode.Nodes.Count < 2 Then Exit Sub

        'Copies the children into a temporary list before sorting so the live tree
        'control is not rebuilt during enumeration
        Dim sortedChildren As New List(Of TreeNode)
        For Each childNode As TreeNode In folderNode.Nodes
            sortedChildren.Add(childNode)
        Next

        'Keeps folders grouped ahead of files and falls back to a stable name sort
        sortedChildren.Sort(Function(leftNode As TreeNode, rightNode As TreeNode) As Integer
                                ' Folder nodes are marked by the Tag "folder". File nodes carry
                                ' their path in Tag.
                                Dim leftIsFolder As Boolean = String.Equals(TryCast(leftNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase)
                                Dim rightIsFolder As Boolean = String.Equals(TryCast(rightNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase)

                                If leftIsFolder <> rightIsFolder Then
                                    Return If(leftIsFolder, -1, 1)
                                End If

                                Dim nameComparison As Integer = StringComparer.OrdinalIgnoreCase.Compare(leftNode.Text, rightNode.Text)
                                If nameComparison <> 0 Then Return nameComparison

                                ' The final tie-break on Tag keeps same-named entries in a fixed
                                ' order. For example, "game" from "game.sna" and "game" from
                                ' "game.z80" always sort the same way, because file tags are full
                                ' paths.
                                Return StringComparer.OrdinalIgnoreCase.Compare(TryCast(leftNode.Tag, String), TryCast(rightNode.Tag, String))
                            End Function)

        'Rebuilds the node collection in sorted order
        folderNode.Nodes.Clear()
        ' The same TreeNode objects are added back, so references to them, such as those captured
        ' by context-menu handlers, still point at nodes in the tree.
        For Each sortedChild As TreeNode In sortedChildren
            folderNode.Nodes.Add(sortedChild)
        Next
    End Sub

    Private Function GetLibraryDirectoryForNode(node As TreeNode) As String
        '
        'Returns the library-relative folder that corresponds to a file or folder node
        'using the dataset root and any nested folder nodes beneath it
        '

        If node Is Nothing Then Return String.Empty

        'Uses the stored file path when a node already represents a library file
        If node.Tag IsNot Nothing AndAlso Not String.Equals(TryCast(node.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) Then
            ' Any Tag other than "folder" is treated as a file path. A non-string Tag becomes
            ' Nothing and gives an empty result.
            Dim filePath As String = TryCast(node.Tag, String)
            If Not String.IsNullOrWhiteSpace(filePath) Then
                ' Returns the directory as stored in the file path. Only the folder branch below
                ' is passed through GetFullPath.
                Return Path.GetDirectoryName(filePath)
            End If

            Return String.Empty
        End If

        'Finds the dataset root node
        Dim rootNode As TreeNode = node
        Do While rootNode.Parent IsNot Nothing
            rootNode = rootNode.Parent
        Loop

        'Uses the correct configured library root for the root dataset node
        Dim rootPath As String
        ' Root names are matched exactly and case-sensitively. Any other root gives an empty
        ' string, which callers treat as an invalid location.
        Select Case rootNode.Text
            Case "48K"
                rootPath = FileDirs.Spec48K
            Case "128K"
                rootPath = FileDirs.Spec128K
            Case Else
                Return String.Empty
        End Select

        If String.IsNullOrWhiteSpace(rootPath) Then Return String.Empty

        'Walks up the folder nodes below the root and appends their names in the
        'original top-down order
        Dim folderNames As New List(Of String)
        Dim currentNode As TreeNode = node

        ' Only "folder" nodes contribute names, and inserting at index 0 turns the bottom-up walk
        ' into a top-down path. For example, Spec48K "C:\Lib48" with folders "Arcade" then
        ' "Shooters" gives "C:\Lib48\Arcade\Shooters". For the root node itself the loop does not
        ' run and the root path is returned.
        Do While currentNode IsNot Nothing AndAlso Not Object.ReferenceEquals(currentNode, rootNode)
            If currentNode.Tag IsNot Nothing AndAlso String.Equals(TryCast(currentNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) Then
                folderNames.Insert(0, currentNode.Text)
            End If
            currentNode = currentNode.Parent
        Loop

        For Each folderName As String In folderNames
            rootPath = Path.Combine(rootPath, folderName)
        Next

        ' Resolves a relative configured root against the current directory and normalises
        ' separators.
        Return Path.GetFullPath(rootPath)
    End Function

    Private Sub TreeView1_DoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseDoubleClick
        '
        'Event handler for when the control is double-clicked and plays the selected file
        'which is the same as select an item and clicking play
        '
        Try
            ' Refreshes the current item from the node before playing, so Play uses this node's
            ' data.
            TreeNodeSelected()
            PlayClicked()
        Catch ex As Exception
            'Intentionally ignores clicks on empty or invalid nodes
        End Try
    End Sub

    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        '
        'Event handler for when an item in the Treeview is selected 
        '
        TreeNodeSelected()
    End Sub

    'Holds the most recent library context menu so it can be released when replaced
    Private libraryContextMenu As ContextMenuStrip

    Private Sub TreeView1_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseClick
        '
        'Event handler for right mouse clicks when an item is selected 
        '
        'See if it was the right mouse button.
        If e.Button = MouseButtons.Right Then
            'Get the clicked node.
            Dim clicked_node As TreeNode = e.Node

            'If it is not null, select it, open a menu, and
            'display the context menu.
            If clicked_node IsNot Nothing Then
                '
                'Folder creation is only valid when the library is not currently
                'filtered by a search result
                '
                Dim isFilteredView As Boolean = Not String.IsNullOrWhiteSpace(txtSearch.Text)

                'File operations stay restricted to valid individual files rather than
                'folders or placeholder nodes
                If isFilteredView AndAlso
                   (String.IsNullOrWhiteSpace(TryCast(clicked_node.Tag, String)) OrElse
                    Not IsValidExtension(TryCast(clicked_node.Tag, String)) OrElse
                    Not File.Exists(TryCast(clicked_node.Tag, String))) Then
                    ' In a search view only existing, playable files get a menu. Folders and roots
                    ' get none, because creating or deleting folders would save the filtered tree.
                    Exit Sub
                End If

                ' Selecting first runs TreeNodeSelected, so the preview matches the node the menu
                ' acts on.
                TreeView1.SelectedNode = clicked_node
                If libraryContextMenu IsNot Nothing Then libraryContextMenu.Dispose()
                Dim cms As ContextMenuStrip = New ContextMenuStrip()
                libraryContextMenu = cms

                ' Only the top-level "48K" and "128K" nodes count as root datasets. Nodes with
                ' those names lower down do not.
                If ((clicked_node.Parent Is Nothing AndAlso (clicked_node.Text = "48K" OrElse clicked_node.Text = "128K")) OrElse
                    (clicked_node.Tag IsNot Nothing AndAlso String.Equals(TryCast(clicked_node.Tag, String), "folder", StringComparison.OrdinalIgnoreCase))) Then
                    '
                    'Folders and root datasets allow library folder creation and deletion
                    '
                    Dim tsmi_newfolder As ToolStripMenuItem = New ToolStripMenuItem("New folder")
                    AddHandler tsmi_newfolder.Click, Sub() CreateLibraryFolder(clicked_node, False)
                    cms.Items.Add(tsmi_newfolder)

                    ' Roots can gain folders but are never offered for deletion.
                    If clicked_node.Tag IsNot Nothing AndAlso String.Equals(TryCast(clicked_node.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) Then
                        cms.Items.Add(New ToolStripSeparator())

                        Dim tsmi_deletefolder As ToolStripMenuItem = New ToolStripMenuItem("Delete folder")
                        AddHandler tsmi_deletefolder.Click, Sub() DeleteLibraryFolder(clicked_node)
                        cms.Items.Add(tsmi_deletefolder)
                    End If
                Else
                    '
                    'File nodes support in-place rename and deletion while unfiltered views can
                    'also create a folder beside the selected file
                    '
                    If String.IsNullOrWhiteSpace(TryCast(clicked_node.Tag, String)) OrElse
                       Not IsValidExtension(TryCast(clicked_node.Tag, String)) OrElse
                       Not File.Exists(TryCast(clicked_node.Tag, String)) Then
                        ' Missing files and nodes with unsupported extensions get no menu at all.
                        Exit Sub
                    End If

                    If Not isFilteredView Then
                        Dim tsmi_newfolder As ToolStripMenuItem = New ToolStripMenuItem("New folder here")
                        ' The new folder goes into the file's parent, beside the file.
                        AddHandler tsmi_newfolder.Click, Sub() CreateLibraryFolder(clicked_node.Parent, True)
                        cms.Items.Add(tsmi_newfolder)
                        cms.Items.Add(New ToolStripSeparator())
                    End If

                    Dim tsmi_renameitem As ToolStripMenuItem = New ToolStripMenuItem("Rename")
                    Dim tsmi_deleteitem As ToolStripMenuItem = New ToolStripMenuItem("Delete")

                    ' The handlers capture clicked_node, so they act on the right-clicked node
                    ' even if the selection changes before the item is clicked.
                    AddHandler tsmi_renameitem.Click, Sub() RenameTreeViewFile(clicked_node)
                    AddHandler tsmi_deleteitem.Click, Sub() DeleteTreeViewFile(clicked_node)

                    cms.Items.Add(tsmi_renameitem)
                    cms.Items.Add(tsmi_deleteitem)
                End If

                cms.Show(TreeView1, e.Location)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only runs on the unfiltered tree, because it ends by saving the visible tree as the library
    ''' index. A node that does not map to an existing directory, such as an unknown root, produces
    ''' the "select a valid library folder" message.
    ''' </summary>
    Private Sub CreateLibraryFolder(parentNode As TreeNode, createSubfolder As Boolean)
        '
        'Creates a managed library folder under the selected dataset root or folder node
        '

        If parentNode Is Nothing OrElse Not String.IsNullOrWhiteSpace(txtSearch.Text) Then
            Exit Sub
        End If

        Dim parentDirectory As String = GetLibraryDirectoryForNode(parentNode)
        If String.IsNullOrWhiteSpace(parentDirectory) OrElse Not Directory.Exists(parentDirectory) Then
            MessageBox.Show(Me,
                            "Select a valid library folder first.",
                            "Create folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Exit Sub
        End If

        'Keeps the prompt wording specific to where the new folder will be created
        Dim prompt As String = If(createSubfolder,
                                  "Enter the name of the new subfolder:",
                                  "Enter the name of the new folder:")
        Dim folderName As String = InputBox(prompt, "Create folder")

        ' A cancelled InputBox returns an empty string, so cancel and blank input both end here.
        ' Trimming follows this check, so the validation below sees the trimmed name.
        If String.IsNullOrWhiteSpace(folderName) Then Exit Sub
        folderName = folderName.Trim()

        'Stops invalid Windows file names before trying to create the folder
        If folderName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
           folderName = "." OrElse
           folderName = ".." OrElse
           folderName.EndsWith(".", StringComparison.Ordinal) OrElse
           folderName.EndsWith(" ", StringComparison.Ordinal) Then
            MessageBox.Show(Me,
                            "Please enter a valid folder name.",
                            "Create folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Exit Sub
        End If

        'Reserves the fixed MelleTix asset folder names for the application itself
        If IsExcludedAssetFolder(folderName) Then
            MessageBox.Show(Me,
                            "That folder name is reserved for MelleTix's artwork and information files.",
                            "Create folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Exit Sub
        End If

        'Blocks duplicate folders and duplicate file-name conflicts in the parent directory
        Dim newFolderPath As String = Path.Combine(parentDirectory, folderName)
        ' Also rejects an existing file of that name, since a directory cannot be created over a
        ' file.
        If Directory.Exists(newFolderPath) OrElse File.Exists(newFolderPath) Then
            MessageBox.Show(Me,
                            "A file or folder with that name already exists.",
                            "Create folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Directory.CreateDirectory(newFolderPath)

            ' The node is created only after the directory exists on disk, so a failed create
            ' leaves the tree and the saved index unchanged.
            Dim newFolderNode As New TreeNode(folderName) With {
                .Tag = "folder"
            }
            SetLibraryNodeIcon(newFolderNode)

            parentNode.Nodes.Add(newFolderNode)
            parentNode.Expand()
            ' Selecting the new folder clears the preview and disables Play, because the tag
            ' "folder" never passes IsValidExtension.
            TreeView1.SelectedNode = newFolderNode
            SaveCurrentTreeView()
            TreeNodeSelected()
        Catch ex As Exception
            MessageBox.Show(Me,
                            "The folder could not be created." & Environment.NewLine & ex.Message,
                            "Create folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DeleteLibraryFolder(node As TreeNode)
        '
        'Removes a managed library folder, including its contents, after explicit
        'confirmation from the user
        '

        If node Is Nothing OrElse
           node.Tag Is Nothing OrElse
           Not String.Equals(TryCast(node.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.IsNullOrWhiteSpace(txtSearch.Text) Then
            Exit Sub
        End If

        Dim folderPath As String = GetLibraryDirectoryForNode(node)
        ' Root dataset nodes, which have no parent, and the reserved asset folders are never
        ' deleted from here.
        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) OrElse node.Parent Is Nothing OrElse IsExcludedAssetFolder(node.Text) Then
            Exit Sub
        End If

        Try
            ' The counts are recursive, so the warning covers every file below the folder.
            ' Enumeration errors, such as an unreadable subfolder, are caught below and nothing is
            ' deleted.
            Dim files As String() = Directory.GetFiles(folderPath, "*", SearchOption.AllDirectories)
            Dim subFolders As String() = Directory.GetDirectories(folderPath, "*", SearchOption.AllDirectories)
            Dim hasFiles As Boolean = files.Length > 0
            Dim hasContents As Boolean = hasFiles OrElse subFolders.Length > 0

            'Uses a stronger warning when deleting a folder that contains files anywhere
            'beneath it, not just directly inside the selected folder
            Dim confirmationMessage As String = "Are you sure you want to delete this folder?" & Environment.NewLine & folderPath

            If hasFiles Then
                confirmationMessage &= Environment.NewLine & Environment.NewLine &
                                       "Warning: this folder contains " & files.Length.ToString() & " file(s). All files and subfolders inside it will also be permanently deleted."
            ElseIf hasContents Then
                confirmationMessage &= Environment.NewLine & Environment.NewLine &
                                       "This folder contains subfolders. They will also be deleted."
            End If

            ' Button2 makes No the default, so pressing Enter does not delete.
            Dim response As DialogResult = MessageBox.Show(Me,
                                                           confirmationMessage,
                                                           "Delete folder",
                                                           MessageBoxButtons.YesNo,
                                                           MessageBoxIcon.Warning,
                                                           MessageBoxDefaultButton.Button2)

            If response <> DialogResult.Yes Then
                Exit Sub
            End If

            ' The directory is removed before the node. If Delete throws, the node stays and the
            ' index is not saved.
            Directory.Delete(folderPath, True)
            node.Remove()
            SaveCurrentTreeView()
            TreeNodeSelected()
        Catch ex As Exception
            MessageBox.Show(Me,
                            "The folder could not be deleted." & Environment.NewLine & ex.Message,
                            "Delete folder",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub RenameTreeViewFile(node As TreeNode)
        '
        'Renames a managed library file and keeps its MelleTix metadata synchronised
        '

        If node Is Nothing OrElse node.Tag Is Nothing Then Exit Sub

        Dim currentFilter As String = txtSearch.Text
        Dim isFilteredView As Boolean = Not String.IsNullOrWhiteSpace(currentFilter)

        Dim oldFilePath As String = TryCast(node.Tag, String)
        If String.IsNullOrWhiteSpace(oldFilePath) OrElse Not File.Exists(oldFilePath) Then Exit Sub

        Dim directoryPath As String = Path.GetDirectoryName(oldFilePath)
        Dim extension As String = Path.GetExtension(oldFilePath)
        Dim oldBaseName As String = Path.GetFileNameWithoutExtension(oldFilePath)

        'Preserves the original extension so every file keeps the same format after rename
        Dim newBaseName As String = InputBox("Enter the new file name (the extension will be retained):", "Rename file", oldBaseName)

        ' Cancel and an unchanged name both leave the file untouched. This comparison is made
        ' before trimming.
        If String.IsNullOrWhiteSpace(newBaseName) OrElse newBaseName = oldBaseName Then Exit Sub
        newBaseName = newBaseName.Trim()

        'Rejects invalid Windows file names before touching the library or the database
        If newBaseName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
           newBaseName = "." OrElse
           newBaseName = ".." OrElse
           newBaseName.EndsWith(".", StringComparison.Ordinal) OrElse
           newBaseName.EndsWith(" ", StringComparison.Ordinal) Then

            MessageBox.Show("Please enter a valid file name.", "Rename file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' For example, renaming "C:\Games\jet.z80" to "Jet Pack" gives "C:\Games\Jet Pack.z80".
        Dim newFilePath As String = Path.Combine(directoryPath, newBaseName & extension)

        'Permits in-place casing changes while preventing collisions with a different file
        Dim isCaseOnlyRename As Boolean = String.Equals(oldFilePath, newFilePath, StringComparison.OrdinalIgnoreCase) AndAlso
                                          Not String.Equals(oldFilePath, newFilePath, StringComparison.Ordinal)

        ' A case-only rename gives a path that names the same file on a case-insensitive file
        ' system, so the existence check would report the file itself as a collision. The flag
        ' skips that check in just this case. For example, "C:\Games\game.sna" with the new name
        ' "Game" becomes "C:\Games\Game.sna".
        If Not isCaseOnlyRename AndAlso (File.Exists(newFilePath) OrElse Directory.Exists(newFilePath)) Then
            MessageBox.Show("A file or folder with that name already exists.", "Rename file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            If isCaseOnlyRename Then
                'Uses a temporary path so renames such as "game.SNA" to "game.sna" work
                Dim temporaryFilePath As String = Path.Combine(directoryPath, Path.GetRandomFileName())
                ' Moves through a random name in the same directory, so both steps stay on one
                ' volume and each is a plain rename between two different names.
                File.Move(oldFilePath, temporaryFilePath)

                Try
                    File.Move(temporaryFilePath, newFilePath)
                Catch
                    ' Moves the file back only while it still sits under the temporary name and
                    ' nothing has taken the original name. It then rethrows so the outer handler
                    ' shows the error.
                    If File.Exists(temporaryFilePath) AndAlso Not File.Exists(oldFilePath) Then
                        File.Move(temporaryFilePath, oldFilePath)
                    End If

                    Throw
                End Try
            Else
                File.Move(oldFilePath, newFilePath)
            End If

            ' In a search view the visible tree holds only search results, so saving it would
            ' replace the full index with that subset. Instead the saved index is edited on its
            ' own and the filtered view is rebuilt from it. The file has already been moved at
            ' this point, and an exception from the index update is reported below without undoing
            ' the move.
            If isFilteredView Then
                'Updates the saved full-library index so leaving the search view cannot
                'resurrect the file's previous name or remove its metadata row
                UpdateSavedTreeFilePath(oldFilePath, newFilePath, False)

                'Rebuilds the current filtered view from the updated saved library index
                ReadRomDirs(currentFilter)
            Else
                ' File nodes show the name without extension and keep the full path in Tag, the
                ' same way the saved index entry is updated.
                node.Text = Path.GetFileNameWithoutExtension(newFilePath)
                node.Tag = newFilePath
                SaveCurrentTreeView()
                TreeNodeSelected()
            End If
        Catch ex As Exception
            MessageBox.Show("The file could not be renamed." & Environment.NewLine & ex.Message, "Rename file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DeleteTreeViewFile(node As TreeNode)
        '
        'Deletes a managed library file after explicit confirmation from the user
        '
        If node Is Nothing OrElse node.Tag Is Nothing Then Exit Sub

        'Determines whether deletion is occurring from a filtered search result or the
        'full library tree before the file is removed from disk
        Dim currentFilter As String = txtSearch.Text
        Dim isFilteredView As Boolean = Not String.IsNullOrWhiteSpace(currentFilter)

        Dim filePath As String = TryCast(node.Tag, String)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then Exit Sub

        ' No is the default button, so pressing Enter keeps the file.
        Dim response As DialogResult = MessageBox.Show("Are you sure you want to delete this file?" & Environment.NewLine & Path.GetFileName(filePath), "Delete file", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If response <> DialogResult.Yes Then Exit Sub

        Try
            File.Delete(filePath)

            ' The file is already gone from disk here, so an index entry that cannot be found
            ' surfaces as an error message rather than a silent mismatch.
            If isFilteredView Then
                'Updates the saved full-library index first so deleting from a filtered view
                'permanently deletes the file's metadata instead of leaving it to reappear
                'when search text is cleared
                UpdateSavedTreeFilePath(filePath, Nothing, True)

                'Rebuilds the current filtered view from the updated saved library index
                ReadRomDirs(currentFilter)
            Else
                'Without an active search the current tree already represents the full
                'library and can be updated directly before saving it
                node.Remove()
                ' The full tree is shown here, so saving it rewrites the index without the deleted
                ' file.
                SaveCurrentTreeView()
                TreeNodeSelected()
            End If
        Catch ex As Exception
            MessageBox.Show("The file could not be deleted." & Environment.NewLine & ex.Message, "Delete file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works on a hidden TreeView that is disposed afterwards, so the visible filtered tree is
    ''' never changed by this method. A missing index or a missing entry throws, so the caller
    ''' reports that the index was not updated.
    ''' </summary>
    Private Sub UpdateSavedTreeFilePath(oldPath As String, newPath As String, removeNode As Boolean)
        '
        'Applies a file rename or deletion to the saved full-library index
        'This is required because filtered searches replace the visible tree and rename
        'or delete file rows from the live database
        '
        If String.IsNullOrWhiteSpace(MelleTixDataPath) OrElse
           Not File.Exists(MelleTixDataPath) Then

            Throw New FileNotFoundException("The saved library index could not be found.", MelleTixDataPath)
        End If

        Using savedTree As New TreeView()
            LoadTreeViewFromFile(MelleTixDataPath, savedTree)

            ' Matching is by full path ignoring case, and only the first match in depth-first
            ' order is changed.
            Dim savedNode As TreeNode = FindTreeNodeByTagPath(savedTree.Nodes, oldPath)
            If savedNode Is Nothing Then
                Throw New InvalidOperationException("The file was changed on disk, but its entry could not be found in the saved library index.")
            End If

            If removeNode Then
                savedNode.Remove()
            Else
                savedNode.Text = Path.GetFileNameWithoutExtension(newPath)
                savedNode.Tag = newPath
            End If

            SaveTreeViewToFile(MelleTixDataPath, savedTree)
        End Using
    End Sub

    Private Function FindTreeNodeByTagPath(nodes As TreeNodeCollection, filePath As String) As TreeNode
        '
        'Finds a file node inside a standalone tree used for maintaining the saved index
        '
        For Each currentNode As TreeNode In nodes
            Dim currentPath As String = TryCast(currentNode.Tag, String)

            If Not String.IsNullOrWhiteSpace(currentPath) AndAlso
               String.Equals(currentPath, filePath, StringComparison.OrdinalIgnoreCase) Then

                Return currentNode
            End If

            Dim descendantNode As TreeNode = FindTreeNodeByTagPath(currentNode.Nodes, filePath)
            If descendantNode IsNot Nothing Then
                Return descendantNode
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' With no index path nothing is written and TvSaved keeps its value. A failed save also leaves
    ''' TvSaved unchanged. The disk change has already happened by then, which is why the message
    ''' says the operation completed.
    ''' </summary>
    Private Sub SaveCurrentTreeView()
        '
        'Persists the current library tree after intentional renames and deletions
        '
        If String.IsNullOrWhiteSpace(MelleTixDataPath) Then Exit Sub

        Try
            SaveTreeViewToFile(MelleTixDataPath, TreeView1)
            TvSaved = True
        Catch ex As Exception
            MessageBox.Show("The file operation completed, but the updated library view could not be saved." & Environment.NewLine & ex.Message, "Save library view", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub TreeNodeSelected()
        '
        'The Treeview selection event handler where the main application logic is run to maintain 
        'consistency while an element in the tree_view is selected. The menu items and label displays
        'where the selected event occured are updated here.
        '
        lblFileName.Text = String.Empty
        Dim selectedTag As String
        Dim isValidFile As Boolean = False

        Try
            Try
                ' With no selected node this throws and the method exits with only the file name
                ' label cleared.
                selectedTag = CStr(TreeView1.SelectedNode.Tag)
            Catch ex As Exception
                'No node is selected
                Exit Sub
            End Try

            ' The tag "folder" has no dot, so a folder never counts as a valid file.
            isValidFile = IsValidExtension(selectedTag)

            ' Root nodes at level 0 and non-playable nodes clear the current item and disable
            ' Play, so nothing stale can be launched.
            If TreeView1.SelectedNode.Level < 1 Or Not isValidFile Then
                ImagemenuItems(False, False)
                With sCurrentItem
                    .Name = String.Empty
                    .RootPath = String.Empty
                    .Tag = String.Empty
                    .PreviewPath = String.Empty
                End With
                BtnInfoFwd.Visible = False
                BtnInfoBack.Visible = False
                btnPreviewNext.Visible = False
                btnPreviewBack.Visible = False
                btnPlay.Enabled = False
                lblFileName.Text = String.Empty
                lblPreviewType.Text = String.Empty
                LblInfo.Text = String.Empty
                txtInfo.Text = String.Empty
                pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                pbPreview.Refresh()
            Else
                'The selected node files CurrentItem structure holds information
                'about the current item selected.
                With sCurrentItem
                    .Name = TreeView1.SelectedNode.Text
                    .RootPath = GetRootPath(TreeView1.SelectedNode.FullPath)
                    .Tag = CStr(TreeView1.SelectedNode.Tag)
                    btnPlay.Enabled = True
                    lblFileName.Text = TreeView1.SelectedNode.Text
                    Try
                        ' Errors from ChangeInfoMode are swallowed so that the preview still
                        ' updates.
                        ChangeInfoMode(0)
                    Catch Ex As Exception
                    End Try
                    ChangePreviewMode(0)
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Searches the string for valid extensions of programmes to be loaded
    ''' </summary>
    ''' <param name="filename" >file and directory to be tested for a valid extension</param>
    ''' <returns>boolean true if valid</returns>
    Public Function IsValidExtension(filename As String) As Boolean
        '
        'Checks filenames for the filetypes that are viewable by the emulators
        '
        Dim result As Boolean = False
        ' InStrRev and Mid are 1-based, and the extension keeps its dot. For example, "game.sna"
        ' gives loc 5 and filetype ".sna". A name without a dot returns False.
        Dim loc As Integer = InStrRev(filename, ".")
        Dim filetype As String = String.Empty

        If loc > 0 Then
            filetype = Mid(filename, loc)
            ' This is a case-insensitive substring search in the extension list, with a comma
            ' appended to both the list and the extension first.
            If InStr(1, validExtensions.ToUpper + ",", filetype.ToUpper + ",") > 0 Then
                result = True
            End If
        End If
        Return (result)
    End Function

    Private Sub ExitForm(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileExit.Click
        '
        'User requests to exit form
        '
        Me.Close()
    End Sub

    Private Sub About(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpAbout.Click
        '
        'Event handler producing information on the programme
        '
        MsgBox("MelleTix - A Sinclair Spectrum Emulator" & vbNewLine & vbNewLine _
               & "Beta release: " & VersionString & vbNewLine & vbNewLine _
               & "MelleTix (c) 2021, 2026 Sam Carver", MsgBoxStyle.Information, "About")
    End Sub

    '''<summary>
    ''' Return the File Creation TimeStamp of a running assembly
    ''' </summary>
    ''' <param name="filePath">The path of the assembly (usually GetType(Assembly).Location)</param>
    ''' <remarks></remarks>
    Public Shared Function RetrieveLinkerTimestamp(ByVal filePath As String) As DateTime
        '
        'Gives the creation date and time of the programme file
        '
        Dim Mystring As DateTime
        ' Reads the file system creation time rather than anything inside the file. A missing file
        ' gives a fixed default time instead of an exception.
        Mystring = File.GetCreationTime(filePath)
        Return Mystring
    End Function

    Private Sub BtnPreviewBack_Click(sender As Object, e As EventArgs) Handles btnPreviewBack.Click
        '
        'Previews the previous image/music/movie stored
        '
        ChangePreviewMode(-1)
    End Sub

    Private Sub BtnPreviewNext_Click(sender As Object, e As EventArgs) Handles btnPreviewNext.Click
        '
        'Previews the next image/music/movie stored
        '
        ChangePreviewMode(1)
    End Sub

    ''' <summary>
    ''' Expanding after the rebuild shows the search results without opening each folder by hand.
    ''' </summary>
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        '
        'Event handler for search click event
        ReadRomDirs(txtSearch.Text)
        'Expand the tree
        ExpandTree()
    End Sub

    Private Sub BtnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        '
        'Event handler for play click event
        '
        'Disable click to avoid multiple events
        TreeView1.Enabled = False
        ' Disabling the tree blocks selection changes while PlayClicked runs, so the current item
        ' cannot change under it.
        PlayClicked()
        TreeView1.Enabled = True
    End Sub

End Class
