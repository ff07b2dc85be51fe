' Drives the preview picture box and the library tree's drag and drop. ChangePreviewMode steps a
' shared mode counter through five preview kinds (embedded, thumbnail, loading screen, cover,
' advert) by the given delta, skipping kinds turned off in EmulatorSettings. It then loads the
' picture either from the selected item's own file or from a same-named image in a preview
' subfolder. Right-button drags of file nodes inside the tree carry the node under a private data
' format, and dropping one moves the file on disk and re-parents the node. Files dragged in from
' outside are copied into the target folder instead. Icons are loaded once into an ImageList whose
' keys SetLibraryNodeIcon picks by extension.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security

Imports System.Runtime.InteropServices


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Custom clipboard format name that tells in-tree node drags apart from Explorer's FileDrop
    ''' data; the DataObject holds the TreeNode itself, so the drop handler gets back the same node
    ''' instance.
    ''' </summary>
    Private Const LibraryTreeDragFormat As String = "MelleTix.LibraryTreeNode"

    ''' <summary>
    ''' iChange is +1 or -1 to step forward or back, or 0 to redisplay the current mode. Modes are 0
    ''' embedded, 1 thumbnail, 2 loading screen, 3 cover, 4 advert. A disabled mode is skipped by
    ''' recursing with the same step, so each recursion moves iPreviewMode one further. Example:
    ''' mode 0 with embedded off and iChange 0 sets iChange to 1 and recurses, landing on mode 1.
    ''' </summary>
    Private Sub ChangePreviewMode(ByVal iChange As Integer)
        Dim sCurrentPath As String = GetFilePath()
        Dim sPrefix As String = String.Empty

        ' Image menu items are disabled up front and re-enabled only on paths that actually show a
        ' picture.
        ImagemenuItems(False, False)

        With EmulatorSettings
            ' check no previews
            If .scrAdvert = False And .scrCover = False And .scrEmbedded = False And .scrScreens = False And .scrThumbnails = False Then
                btnPreviewNext.Visible = False
                btnPreviewBack.Visible = False

                lblPreviewType.Text = String.Empty


                pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End

                Return
            End If
        End With

        btnPreviewNext.Visible = True
        btnPreviewBack.Visible = True

        ' iPreviewMode is form state that persists between calls, so back and next buttons resume
        ' from the last shown mode.
        iPreviewMode += iChange

        ' reached max
        If iPreviewMode > 4 Then
            ' On wrapping past the advert mode, this advances to the first enabled mode counting
            ' up from 0. Example: with embedded and thumbnails off, it stops at 2.
            iPreviewMode = 0

            With EmulatorSettings
                If .scrEmbedded = False Then
                    iPreviewMode = 1
                    If .scrThumbnails = False Then
                        iPreviewMode = 2
                        If .scrScreens = False Then
                            iPreviewMode = 3
                            If .scrCover = False Then
                                iPreviewMode = 4
                                If .scrAdvert = False Then
                                    btnPreviewNext.Visible = False
                                    btnPreviewBack.Visible = False
                                    pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
                                    Return
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End If

        ' reached min
        If iPreviewMode < 0 Then
            ' On wrapping below 0, this mirrors the forward case by counting down from 4 to the
            ' first enabled mode.
            iPreviewMode = 4

            With EmulatorSettings
                If .scrAdvert = False Then
                    iPreviewMode = 3
                    If .scrCover = False Then
                        iPreviewMode = 2
                        If .scrScreens = False Then
                            iPreviewMode = 1
                            If .scrThumbnails = False Then
                                iPreviewMode = 0
                                If .scrEmbedded = False Then
                                    btnPreviewNext.Visible = False
                                    btnPreviewBack.Visible = False
                                    pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End

                                    Return
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        End If

        ' The file name is read from the label before the label is hidden below, and it forms the
        ' base name for every preview file lookup.
        Dim sFilename As String = lblFileName.Text

        BtnSave.Visible = False

        lblPreviewType.Text = String.Empty
        btnPreviewBack.Visible = False
        btnPreviewNext.Visible = False
        lblFileName.Visible = False
        ' The old picture is taken out of the box before it is disposed, so the PictureBox never
        ' paints a disposed image.
        Dim imgPrevious As Image = pbPreview.Image
        pbPreview.Image = My.Resources.Spectrum_Emulator_Front_End
        If imgPrevious IsNot Nothing Then imgPrevious.Dispose()
        ' PreviewPath stays empty unless a photo file is found further down. It is never set for
        ' embedded or SCR previews.
        sCurrentItem.PreviewPath = String.Empty

        If sCurrentItem.Name <> String.Empty Then

            ImagemenuItems(True, True)

            ' Returning here leaves the default picture and hidden navigation buttons for items
            ' whose tag is not a library file, or when the check throws.
            Try
                ' Only try to display pics for items added to the library
                If IsValidExtension(sCurrentItem.Tag) = False Then Return

            Catch ex As Exception
                Return
            End Try

            btnPreviewBack.Visible = True
            btnPreviewNext.Visible = True
            BtnInfoBack.Visible = True
            BtnInfoFwd.Visible = True
            lblFileName.Visible = True

            Dim sExtension As String

            ' EMBEDDED IF VALID EXTENSION
            If iPreviewMode = 0 Then
                If EmulatorSettings.scrEmbedded = True Then

                    sExtension = Path.GetExtension(sCurrentItem.Tag).ToUpperInvariant()

                    If (sExtension = ".SNA") Or (sExtension = ".TAP") Or (sExtension = ".Z80") Or (sExtension = ".TZX") Or (sExtension = ".ZIP") Then

                        BtnSave.Visible = True

                        lblPreviewType.Text = "Embedded"

                        ' The string comparison against String.Empty is true for any non-empty
                        ' label, so an item without a file name shows only the "Embedded" caption.
                        If lblFileName.Text > String.Empty Then
                            If My.Computer.FileSystem.FileExists(sCurrentItem.Tag) Then
                                If sExtension = ".ZIP" Then
                                    ' ZIP archives go through ZipFileSupport, while the other four
                                    ' snapshot and tape formats are read directly by
                                    ' FrmViewSCR.LoadScreen.
                                    If ZipFileSupport.LoadEmbeddedPreview(sCurrentItem.Tag, pbPreview) Then
                                        ImagemenuItems(False, True)
                                    Else
                                        pbPreview.Image = My.Resources.tape_loading_error

                                        BtnSave.Visible = False

                                        ImagemenuItems(False, False)

                                        Return
                                    End If
                                Else
                                    FrmViewSCR.LoadScreen(sCurrentItem.Tag, pbPreview)

                                    ImagemenuItems(False, True)
                                End If
                            Else
                                pbPreview.Image = My.Resources.tape_loading_error

                                ImagemenuItems(False, False)

                                Return
                            End If
                        End If
                    Else
                        ' Unlike the disabled-mode branches, this does not recurse. It bumps the
                        ' mode and falls through to the mode 1 to 4 checks below in this same
                        ' call. A backward step from 0 wraps to 4, so the advert check handles it.
                        BtnSave.Visible = False

                        ' TRY NEXT !!

                        If iChange = 0 Then iChange = 1
                        iPreviewMode += iChange

                        If iPreviewMode < 0 Then iPreviewMode = 4

                    End If
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)

                    Return
                End If
            End If

            ' Modes 1 to 4 only pick a caption and a subfolder prefix, or recurse past a disabled
            ' kind. The shared file lookup after them does the loading.
            If iPreviewMode = 1 Then
                ' THUMBNAILS
                If EmulatorSettings.scrThumbnails = True Then

                    lblPreviewType.Text = "Screenshot"

                    sPrefix = FileDirs.Thumbnails
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)
                    Return
                End If
            End If

            If iPreviewMode = 2 Then
                ' SCREENS
                If EmulatorSettings.scrScreens = True Then

                    lblPreviewType.Text = "Loading Screen"

                    sPrefix = FileDirs.Screens
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)

                    Return
                End If
            End If

            If iPreviewMode = 3 Then
                ' COVER
                If EmulatorSettings.scrCover = True Then

                    lblPreviewType.Text = "Cover"

                    sPrefix = FileDirs.Cover
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)

                    Return
                End If
            End If

            If iPreviewMode = 4 Then
                ' ADVERT
                If EmulatorSettings.scrAdvert = True Then

                    lblPreviewType.Text = "Advert"

                    sPrefix = FileDirs.Adverts
                Else
                    If iChange = 0 Then iChange = 1
                    ChangePreviewMode(iChange)

                    Return
                End If
            End If

            ' In mode 0 sPrefix stays empty, so an embedded preview never reaches the photo
            ' lookup.
            If sPrefix > String.Empty AndAlso lblFileName.Text > String.Empty Then

                ' Paths are joined by plain concatenation, e.g. path & prefix & "Manic Miner" &
                ' ".GIF", so sCurrentPath and each FileDirs prefix must end in a separator. Lookup
                ' order is SCR (mode 2 only), then GIF, PNG, JPG, BMP, and the first file found wins.
                Dim sFullFileName As String = String.Empty

                ' Check for SCR
                If My.Computer.FileSystem.FileExists(sCurrentPath & sPrefix & sFilename & ".SCR") Then
                    ' An SCR file is only used for the loading-screen mode. In other modes a
                    ' matching SCR is ignored and the lookup continues with the photo formats.
                    If iPreviewMode = 2 Then
                        ' *********************** NORMAL SCR LOADING WITH SCREEN TYPE COLOURS
                        FrmViewSCR.LoadScreen(sCurrentPath & FileDirs.Screens & sFilename & ".SCR", pbPreview)

                        Return
                    End If
                End If

                ' photos
                If My.Computer.FileSystem.FileExists(sCurrentPath & sPrefix & sFilename & ".GIF") = True Then

                    sFullFileName = sCurrentPath & sPrefix & sFilename & ".GIF"

                ElseIf My.Computer.FileSystem.FileExists(sCurrentPath & sPrefix & sFilename & ".PNG") = True Then

                    sFullFileName = sCurrentPath & sPrefix & sFilename & ".PNG"

                ElseIf My.Computer.FileSystem.FileExists(sCurrentPath & sPrefix & sFilename & ".JPG") = True Then

                    sFullFileName = sCurrentPath & sPrefix & sFilename & ".JPG"

                ElseIf My.Computer.FileSystem.FileExists(sCurrentPath & sPrefix & sFilename & ".BMP") = True Then

                    sFullFileName = sCurrentPath & sPrefix & sFilename & ".BMP"

                Else

                    ' No image was found in any of the four photo formats, so show the error
                    ' picture.
                    pbPreview.Image = My.Resources.tape_loading_error

                    ' Unlike the embedded error paths, this passes True as the first flag while
                    ' still showing the error picture.
                    ImagemenuItems(True, False)

                    Return

                End If

                sCurrentItem.PreviewPath = sFullFileName

                ' *********************** LOAD PHOTO
                Dim imgCover As Image = Bitmap.FromFile(sFullFileName)
                Dim bmpCover As New Bitmap(imgCover)

                imgCover.Dispose()

                pbPreview.Image = bmpCover

            End If
        End If

    End Sub

    ''' <summary>
    ''' The extension is lower-cased, so ".TAP" and ".tap" both pass. Only these four extensions are
    ''' accepted for drops from outside the tree, and ".zip" is not among them.
    ''' </summary>
    Private Shared Function IsSupportedLibraryDropFile(ByVal filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Return False

        Dim sExtension As String = Path.GetExtension(filePath).ToLowerInvariant()

        Return sExtension = ".tzx" OrElse sExtension = ".z80" OrElse sExtension = ".tap" OrElse sExtension = ".sna"
    End Function

    ''' <summary>
    ''' Records where a right-button press started and which node it hit, or Nothing on empty space.
    ''' MouseMove uses both to decide when a drag begins.
    ''' </summary>
    Private Sub TreeView1_LibraryDragMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            _treeDragStartPoint = e.Location
            _draggedLibraryNode = TreeView1.GetNodeAt(e.Location)
        End If
    End Sub

    ''' <summary>
    ''' A drag starts only with the right button held, no search filter (the tree would be showing
    ''' filtered results), and a pressed node that is a library file rather than a folder.
    ''' </summary>
    Private Sub TreeView1_LibraryDragMouseMove(sender As Object, e As MouseEventArgs)
        If (e.Button And MouseButtons.Right) = MouseButtons.Right Then
            If _draggedLibraryNode Is Nothing Then Return
            If String.IsNullOrWhiteSpace(txtSearch.Text) = False Then Return
            If _draggedLibraryNode.Tag Is Nothing Then Return
            If String.Equals(TryCast(_draggedLibraryNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) Then Return
            If IsValidExtension(TryCast(_draggedLibraryNode.Tag, String)) = False Then Return

            ' The pointer must leave the system drag rectangle first. With a DragSize of 4 by 4,
            ' for example, moving 4 pixels in either axis starts the drag, so an ordinary
            ' right-click does not.
            If Math.Abs(e.X - _treeDragStartPoint.X) >= SystemInformation.DragSize.Width OrElse
               Math.Abs(e.Y - _treeDragStartPoint.Y) >= SystemInformation.DragSize.Height Then

                Dim sourceNode As TreeNode = _draggedLibraryNode
                ' The stored node is cleared before DoDragDrop, which blocks until the drop ends,
                ' so one press can start at most one drag.
                _draggedLibraryNode = Nothing

                Dim data As New DataObject()
                data.SetData(LibraryTreeDragFormat, sourceNode)

                TreeView1.DoDragDrop(data, DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Function IsInternalLibraryDrag(ByVal e As DragEventArgs) As Boolean
        Return e.Data IsNot Nothing AndAlso e.Data.GetDataPresent(LibraryTreeDragFormat)
    End Function

    ''' <summary>
    ''' The source must be a non-root file node with a valid extension. A file target is replaced by
    ''' its parent folder, so dropping on "Jetpac" inside "48K/Arcade" targets "Arcade".
    ''' </summary>
    Private Function CanMoveLibraryNode(ByVal sourceNode As TreeNode, ByVal targetNode As TreeNode) As Boolean
        If sourceNode Is Nothing OrElse targetNode Is Nothing OrElse sourceNode.Parent Is Nothing Then Return False
        If sourceNode.Tag Is Nothing OrElse String.Equals(TryCast(sourceNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) Then Return False
        If IsValidExtension(TryCast(sourceNode.Tag, String)) = False Then Return False

        If targetNode.Tag IsNot Nothing AndAlso String.Equals(TryCast(targetNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) = False Then
            targetNode = targetNode.Parent
        End If

        ' A node with no Tag counts as a folder here. A top-level folder is accepted only when its
        ' text is "48K" or "128K", and excluded asset folders are always rejected.
        If targetNode Is Nothing OrElse (targetNode.Tag IsNot Nothing AndAlso String.Equals(TryCast(targetNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) = False) Then Return False
        If targetNode.Parent Is Nothing AndAlso targetNode.Text <> "48K" AndAlso targetNode.Text <> "128K" Then Return False
        If IsExcludedAssetFolder(targetNode.Text) Then Return False

        Return True
    End Function

    Private Sub MoveLibraryFileNode(ByVal sourceNode As TreeNode, ByVal targetNode As TreeNode)
        If sourceNode Is Nothing OrElse targetNode Is Nothing Then Return

        ' The target is resolved to a folder here as well as inside CanMoveLibraryNode. Repeating
        ' the step on a folder changes nothing, so the check sees the same node that receives the
        ' file.
        If targetNode.Tag IsNot Nothing AndAlso String.Equals(TryCast(targetNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) = False Then
            targetNode = targetNode.Parent
        End If

        If targetNode Is Nothing OrElse CanMoveLibraryNode(sourceNode, targetNode) = False Then Return

        Dim sSourcePath As String = TryCast(sourceNode.Tag, String)
        Dim sDestinationDirectory As String = GetLibraryDirectoryForNode(targetNode)

        If String.IsNullOrWhiteSpace(sSourcePath) OrElse File.Exists(sSourcePath) = False Then Return
        If String.IsNullOrWhiteSpace(sDestinationDirectory) OrElse Directory.Exists(sDestinationDirectory) = False Then Return

        Dim sDestinationPath As String = Path.Combine(sDestinationDirectory, Path.GetFileName(sSourcePath))
        ' The full-path comparison is case-insensitive, so dropping a file back into its own
        ' folder is a silent no-op rather than a failed move.
        If String.Equals(Path.GetFullPath(sSourcePath), Path.GetFullPath(sDestinationPath), StringComparison.OrdinalIgnoreCase) Then Return
        ' Existing files are never overwritten. A name clash only shows a message and leaves both
        ' the disk and the tree unchanged.
        If File.Exists(sDestinationPath) OrElse Directory.Exists(sDestinationPath) Then
            MessageBox.Show(Me, "A file with that name already exists in the destination folder. The file was not moved.", "Move file", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Dim sourceParent As TreeNode = sourceNode.Parent
            ' The file is moved on disk before the tree is touched. If File.Move throws, the catch
            ' shows the error and the node stays where it was.
            File.Move(sSourcePath, sDestinationPath)

            sourceNode.Remove()

            ' A fresh node replaces the removed one, with its Tag holding the new full path that
            ' later lookups and moves read.
            Dim movedNode As New TreeNode(Path.GetFileNameWithoutExtension(sDestinationPath)) With {
                .Tag = sDestinationPath
            }
            SetLibraryNodeIcon(movedNode)

            targetNode.Nodes.Add(movedNode)
            SortLibraryFolderContents(targetNode)
            targetNode.Expand()
            TreeView1.SelectedNode = movedNode

            ' The tree is saved, and the selection handler re-run, so the saved library and the
            ' preview reflect the node's new path.
            SaveCurrentTreeView()
            TreeNodeSelected()
            ToolStripStatusLabel1.Text = "Moved " & Path.GetFileName(sDestinationPath)
        Catch ex As Exception
            MessageBox.Show(Me, "The file could not be moved." & Environment.NewLine & ex.Message, "Move file", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' In-tree drags always show Move on entry, and the real check happens in DragOver. Outside
    ''' file drops show Copy when at least one dropped file is supported.
    ''' </summary>
    Private Sub TreeView1_FileDragEnter(sender As Object, e As DragEventArgs)
        If IsInternalLibraryDrag(e) Then
            e.Effect = DragDropEffects.Move
            Return
        End If

        If e.Data.GetDataPresent(DataFormats.FileDrop) = False Then
            e.Effect = DragDropEffects.None
            Return
        End If

        ' filter out unsupported files
        Dim aryFiles As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If aryFiles IsNot Nothing AndAlso aryFiles.Any(AddressOf IsSupportedLibraryDropFile) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub TreeView1_FileDragOver(sender As Object, e As DragEventArgs)
        ' DragEventArgs X and Y are screen coordinates, so they are converted to client
        ' coordinates before hit-testing nodes.
        Dim pt As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
        Dim node As TreeNode = TreeView1.GetNodeAt(pt)

        If IsInternalLibraryDrag(e) Then
            UpdateLibraryDragAutoScroll(pt)

            Dim sourceNode As TreeNode = TryCast(e.Data.GetData(LibraryTreeDragFormat), TreeNode)
            ' Move is offered only when the tree is unfiltered and CanMoveLibraryNode accepts the
            ' hovered node. Otherwise the cursor shows no-drop.
            e.Effect = If(String.IsNullOrWhiteSpace(txtSearch.Text) AndAlso CanMoveLibraryNode(sourceNode, node), DragDropEffects.Move, DragDropEffects.None)

            ' Selecting the hovered node highlights the prospective drop target while dragging.
            If node IsNot Nothing Then TreeView1.SelectedNode = node
            Return
        End If

        ' Auto-scroll is stopped for outside file drags, so edge scrolling only happens while
        ' moving tree nodes.
        StopLibraryDragAutoScroll()

        If e.Data.GetDataPresent(DataFormats.FileDrop) = False Then
            e.Effect = DragDropEffects.None
            Return
        End If

        If node IsNot Nothing Then TreeView1.SelectedNode = node

        Dim aryFiles As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        e.Effect = If(aryFiles IsNot Nothing AndAlso aryFiles.Any(AddressOf IsSupportedLibraryDropFile), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' The edge zone is the larger of 18 pixels and one row height. Example: ItemHeight 16 and a
    ''' 300-pixel-tall client area start scrolling when Y is at most 18 or at least 282. The point
    ''' is stored because the timer tick reads it.
    ''' </summary>
    Private Sub UpdateLibraryDragAutoScroll(ByVal clientPoint As Point)

        _libraryDragScrollPoint = clientPoint

        Dim iScrollZone As Integer = Math.Max(18, TreeView1.ItemHeight)
        If clientPoint.Y <= iScrollZone OrElse clientPoint.Y >= TreeView1.ClientSize.Height - iScrollZone Then
            If _libraryDragScrollTimer IsNot Nothing AndAlso _libraryDragScrollTimer.Enabled = False Then
                _libraryDragScrollTimer.Start()
            End If
        Else
            StopLibraryDragAutoScroll()
        End If
    End Sub

    Private Sub StopLibraryDragAutoScroll()

        If _libraryDragScrollTimer IsNot Nothing AndAlso _libraryDragScrollTimer.Enabled Then
            _libraryDragScrollTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Each tick scrolls one row by moving TopNode to the previous or next visible node, using the
    ''' last point DragOver stored. At either end of the list there is no such node, so the view
    ''' stays put.
    ''' </summary>
    Private Sub TreeView1_LibraryDragScrollTimer_Tick(ByVal sender As Object, e As EventArgs)

        If _libraryDragScrollTimer Is Nothing OrElse _libraryDragScrollTimer.Enabled = False Then Return

        Dim iScrollZone As Integer = Math.Max(18, TreeView1.ItemHeight)
        Dim targetNode As TreeNode = TreeView1.TopNode
        If targetNode Is Nothing Then Return

        If _libraryDragScrollPoint.Y <= iScrollZone Then
            Dim previousNode As TreeNode = targetNode.PrevVisibleNode
            If previousNode IsNot Nothing Then
                TreeView1.TopNode = previousNode
            End If
        ElseIf _libraryDragScrollPoint.Y >= TreeView1.ClientSize.Height - iScrollZone Then
            Dim nextNode As TreeNode = targetNode.NextVisibleNode
            If nextNode IsNot Nothing Then
                TreeView1.TopNode = nextNode
            End If
        Else
            StopLibraryDragAutoScroll()
        End If
    End Sub

    Private Sub TreeView1_FileDragDrop(sender As Object, e As DragEventArgs)
        ' Scrolling is stopped first so the timer does not keep moving the view after the drop.
        StopLibraryDragAutoScroll()
        If IsInternalLibraryDrag(e) Then
            ' The same filter rule as the drag start and DragOver applies, so a drop while
            ' filtered does nothing.
            If String.IsNullOrWhiteSpace(txtSearch.Text) = False Then Return

            Dim sourceNode As TreeNode = TryCast(e.Data.GetData(LibraryTreeDragFormat), TreeNode)
            Dim dropPoint As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
            Dim dropNode As TreeNode = TreeView1.GetNodeAt(dropPoint)

            If dropNode IsNot Nothing Then
                MoveLibraryFileNode(sourceNode, dropNode)
            End If
            Return
        End If

        If e.Data.GetDataPresent(DataFormats.FileDrop) = False Then Return

        If String.IsNullOrWhiteSpace(txtSearch.Text) = False Then
            MessageBox.Show(Me, "Clear the file filter before copying files into the library.", "Copy files", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim aryFiles As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        If aryFiles Is Nothing OrElse aryFiles.Length = 0 Then Return

        Dim pt As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
        Dim node As TreeNode = TreeView1.GetNodeAt(pt)

        If node IsNot Nothing Then TreeView1.SelectedNode = node

        ' A drop on empty space falls back to the currently selected node as the target.
        Dim targetNode As TreeNode = If(node, TreeView1.SelectedNode)
        Dim containerNode As TreeNode = targetNode

        ' node contains files
        If targetNode IsNot Nothing AndAlso targetNode.Tag IsNot Nothing AndAlso String.Equals(TryCast(targetNode.Tag, String), "folder", StringComparison.OrdinalIgnoreCase) = False Then
            ' Dropped files become siblings of a file node, so new nodes go under its parent
            ' folder.
            containerNode = targetNode.Parent
        End If

        Dim sDestinationDirectory As String = GetLibraryDirectoryForNode(targetNode)

        ' node doesnt exist
        If String.IsNullOrWhiteSpace(sDestinationDirectory) OrElse Directory.Exists(sDestinationDirectory) = False OrElse containerNode Is Nothing Then
            MessageBox.Show(Me, "Select a folder in the 48K or 128K library before dropping files.", "Copy files", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim iCopied As Integer = 0
        Dim iSkipped As Integer = 0
        Dim listErrors As New List(Of String)

        For Each sSourcePath As String In aryFiles
            ' Unsupported names and paths that are not existing files, such as dropped folders,
            ' count as skipped rather than errors.
            If IsSupportedLibraryDropFile(sSourcePath) = False OrElse File.Exists(sSourcePath) = False Then
                iSkipped += 1
                Continue For
            End If

            Try
                Dim sDestinationPath As String = Path.Combine(sDestinationDirectory, Path.GetFileName(sSourcePath))
                ' Same-path drops and existing names are skipped before copying. Copy is also
                ' called with overwrite False, so a file appearing in between throws and is
                ' reported as an error.
                If String.Equals(Path.GetFullPath(sSourcePath), Path.GetFullPath(sDestinationPath), StringComparison.OrdinalIgnoreCase) OrElse
                    File.Exists(sDestinationPath) OrElse
                    Directory.Exists(sDestinationPath) Then
                    iSkipped += 1
                    Continue For
                End If

                File.Copy(sSourcePath, sDestinationPath, False)

                ' success

                Dim newNode As New TreeNode(Path.GetFileNameWithoutExtension(sDestinationPath)) With {
                    .Tag = sDestinationPath
                }
                SetLibraryNodeIcon(newNode)
                ' Each node is added straight away, while sorting, expanding and saving happen
                ' once after the loop.
                containerNode.Nodes.Add(newNode)
                iCopied += 1
            Catch ex As Exception
                ' A failure is recorded with the file name and the loop carries on, so one bad
                ' file does not stop the rest.
                listErrors.Add(Path.GetFileName(sSourcePath) & ": " & ex.Message)
            End Try
        Next

        If iCopied > 0 Then
            SortLibraryFolderContents(containerNode)
            containerNode.Expand()
            SaveCurrentTreeView()
            TreeNodeSelected()
        End If

        ' Example: dropping a.tap, b.txt and an already present c.tzx with no errors copies 1 and
        ' skips 2, and the status bar reads "Copied 1 file(s); skipped 2".
        If listErrors.Count > 0 Then
            MessageBox.Show(Me, "Copied " & iCopied.ToString & " file(s); skipped " & iSkipped.ToString & "." &
                            Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, listErrors),
                            "Copy files", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf iCopied = 0 Then
            MessageBox.Show(Me, "No files were copied. Unsupported files, files already in the folder, and duplicate names are skipped.",
                            "Copy files", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ToolStripStatusLabel1.Text = "Copied " & iCopied.ToString & " file(s)" & If(iSkipped > 0, "; skipped " & iSkipped.ToString, String.Empty)
        End If

    End Sub

    ''' <summary>
    ''' The five image keys added here must match the keys SetLibraryNodeIcon assigns. Each bitmap
    ''' must exist under Assets\TreeIcons beside the executable, because Image.FromFile throws for a
    ''' missing file and nothing here catches it.
    ''' </summary>
    Private Sub InitialiseLibraryTreeImages()

        ' set up tree icons
        _libraryTreeImageList = New ImageList() With {
            .ColorDepth = ColorDepth.Depth32Bit,
            .ImageSize = New Size(15, 15),
            .TransparentColor = Color.Magenta
        }

        Dim sIconDirectory As String = Path.Combine(Application.StartupPath, "Assets", "TreeIcons")

        _libraryTreeImageList.Images.Add("folder", LoadLibraryTreeBitmap(Path.Combine(sIconDirectory, "folder.bmp")))
        _libraryTreeImageList.Images.Add("snapshotZ80", LoadLibraryTreeBitmap(Path.Combine(sIconDirectory, "z80.bmp")))
        _libraryTreeImageList.Images.Add("snapshotSNA", LoadLibraryTreeBitmap(Path.Combine(sIconDirectory, "sna.bmp")))
        _libraryTreeImageList.Images.Add("tap", LoadLibraryTreeBitmap(Path.Combine(sIconDirectory, "tap.bmp")))
        _libraryTreeImageList.Images.Add("tzx", LoadLibraryTreeBitmap(Path.Combine(sIconDirectory, "tzx.bmp")))

        TreeView1.ImageList = _libraryTreeImageList
    End Sub

    ''' <summary>
    ''' The image is copied into a new Bitmap before the Using block disposes the original. This
    ''' releases the file lock while the returned copy stays valid.
    ''' </summary>
    Private Function LoadLibraryTreeBitmap(ByVal filePath As String) As Bitmap
        Using originalImage As Image = Image.FromFile(filePath)
            Return New Bitmap(originalImage)
        End Using
    End Function

    ''' <summary>
    ''' Nodes tagged "folder" get the folder icon. An empty or non-string Tag, or any extension
    ''' other than the four library types, gets index -1, meaning no image.
    ''' </summary>
    Private Sub SetLibraryNodeIcon(ByVal node As TreeNode)
        If node Is Nothing Then Return

        Dim sFilePath As String = TryCast(node.Tag, String)
        If String.Equals(sFilePath, "folder", StringComparison.OrdinalIgnoreCase) Then
            node.ImageKey = "folder"
            node.SelectedImageKey = "folder"
            Return
        End If

        If String.IsNullOrWhiteSpace(sFilePath) Then
            node.ImageIndex = -1
            node.SelectedImageIndex = -1
            Return
        End If

        Select Case Path.GetExtension(sFilePath).ToLowerInvariant()
            Case ".z80"
                node.ImageKey = "snapshotZ80"
                node.SelectedImageKey = "snapshotZ80"
            Case ".sna"
                node.ImageKey = "snapshotSNA"
                node.SelectedImageKey = "snapshotSNA"
            Case ".tap"
                node.ImageKey = "tap"
                node.SelectedImageKey = "tap"
            Case ".tzx"
                node.ImageKey = "tzx"
                node.SelectedImageKey = "tzx"
            Case Else
                node.ImageIndex = -1
                node.SelectedImageIndex = -1
        End Select
    End Sub

    ''' <summary>
    ''' Walks the whole tree depth-first, so icons are set on nested folders and files at every
    ''' level.
    ''' </summary>
    Private Sub ApplyLibraryNodeIcons(ByVal nodes As TreeNodeCollection)
        For Each node As TreeNode In nodes
            SetLibraryNodeIcon(node)

            If node.Nodes.Count > 0 Then
                ApplyLibraryNodeIcons(node.Nodes)
            End If
        Next
    End Sub

End Class
