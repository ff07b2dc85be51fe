' Drives the main form's menu items, buttons and drag-and-drop targets: searching and rescanning
' rebuild the tree through ReadRomDirs, preview images are imported, exported, opened, deleted or
' dropped into per-type folders, and dropped text or addresses become RTF info files. Import,
' delete and image drop all map lblPreviewType.Text to a FileDirs folder and use lblFileName.Text
' as the base name, so both labels must describe the current item before any of them runs. Tree
' contents can be written to JSON and read back through SerializableNode objects. The tool menu
' opens the emulator form standalone, converts TAP to TZX, shows a BASIC listing or opens the AY
' player.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Partial Public Class FrmMain
    Inherits Form

#Region "Program"

    ''' <summary>
    ''' Wraps a whole TreeView in a class marked Serializable.
    ''' </summary>
    <Serializable()>
    Public Class TvStorage
        Public treeviewComplete As TreeView
    End Class

    ''' <summary>
    ''' Each property starts empty, so a new instance stands for a tree with nothing expanded and
    ''' nothing selected.
    ''' </summary>
    Public Class TreeViewPersistedState
        Public Property ExpandedPaths As New List(Of String)
        Public Property SelectedPath As String = String.Empty
        Public Property TopNodePath As String = String.Empty
    End Class

    ''' <summary>
    ''' Export and view act only when PreviewPath is non-empty; an image drop sets it to the GIF it
    ''' saves.
    ''' </summary>
    Public Class CurrentItem
        Public Name As String
        Public Tag As String
        Public RootPath As String
        Public PreviewPath As String
    End Class

    Public Class ProgramSettings
        Public PreviewMode As Integer
        Public InfoMode As Integer
    End Class

    ''' <summary>
    ''' The test-emulator handler reads these settings; FullscreenBorder and Model128K are compared
    ''' against fixed display strings there, so any other value falls to the default branch.
    ''' </summary>
    Public Class EmuSettings
        Public SinclairFullScreen As Boolean
        Public RescanOnStart As Boolean
        Public TZXLoadingSound As Boolean
        Public TZXTurboLoad As Boolean
        Public TZXSmartLoad As Boolean
        Public Enable48K As Boolean
        Public Enable128K As Boolean
        Public Joystick As String
        Public EnableJoystick As Boolean
        Public scrEmbedded As Boolean
        Public scrScreens As Boolean
        Public scrThumbnails As Boolean
        Public scrCover As Boolean
        Public scrAdvert As Boolean
        Public infInstructions As Boolean
        Public infInformation As Boolean
        Public DisableMenu As Boolean
        Public Model48K As String
        Public Model128K As String
        Public FullscreenBorder As String
        Public EnableScanlines As Boolean
        Public EnableULAPlus As Boolean
        Public ShowFPS As Boolean
    End Class

    Public Class DirectoryStructure
        Public Spec48K As String
        Public Spec128K As String
        Public Thumbnails As String
        Public Screens As String
        Public Adverts As String
        Public Info As String
        Public Cover As String
    End Class

    ''' <summary>
    ''' Only Enter is intercepted; other keys reach the text box as usual. The search reloads the
    ''' tree filtered by the typed text and expands it fully, so Expand is disabled and Collapse All
    ''' enabled to match.
    ''' </summary>
    Private Sub TxtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        With e
            If .KeyCode = Keys.Enter Then
                ' Mark the keypress as handled to prevent additional control behavior
                .Handled = True
                ' Prevent beep on enter within TextBox when handled
                .SuppressKeyPress = True
                ReadRomDirs(txtSearch.Text)
                TreeView1.ExpandAll()
                btnExpand.Enabled = False
                btnCollapseAll.Enabled = True
            End If
        End With
    End Sub

#End Region

#Region "Menu Items and Buttons"

    ''' <summary>
    ''' Copies a chosen image into the folder for the current preview type, replacing any earlier
    ''' image of that item; only a Loading Screen accepts .scr files.
    ''' </summary>
    Private Sub TsImagePreviewImport_Click(sender As System.Object, e As EventArgs) Handles tsImagePreviewImport.Click
        Dim OpenFileDialog As New OpenFileDialog
        Dim sFileName As String = lblFileName.Text
        With OpenFileDialog
            .Title = "Select file to import"
            If lblPreviewType.Text = "Loading Screen" Then
                .Filter = "All Images|*.scr;*.png;*.gif;*.jpg;*.bmp|Spectrum Screen (*.scr)|*.scr|PNG (*.png)|*.png|GIF (*.gif)|*.gif|JPG (*.jpg)|*.jpg|BMP (*.bmp)|*.bmp"
            Else
                .Filter = "All Images|*.png;*.gif;*.jpg;*.bmp|PNG (*.png)|*.png|GIF (*.gif)|*.gif|JPG (*.jpg)|*.jpg|BMP (*.bmp)|*.bmp"
            End If
            .FilterIndex = 1
            .RestoreDirectory = True
            If .ShowDialog() = DialogResult.OK Then
                Dim sPreview As String = OpenFileDialog.FileName
                Dim sFileexts As String = System.IO.Path.GetExtension(sPreview)
                ' The extension is checked again, upper-cased so that .png and .PNG are treated
                ' alike; anything else is refused before any file is touched.
                Select Case sFileexts.ToUpper
                    Case ".BMP", ".SCR", ".JPG", ".GIF", ".PNG"
                        Dim sDestinationFilename As String = String.Empty
                        ' Paths are built by plain concatenation of root, folder and name, so any
                        ' separators must already be part of those strings.
                        Dim sRoot As String = GetFilePath()
                        ' Get destination directory
                        Select Case lblPreviewType.Text
                            Case "Screenshot"
                                ' The name has no extension yet. The source file's extension is
                                ' added upper-cased at copy time, as the preview looks it up, so
                                ' a .scr import stays .SCR.
                                sDestinationFilename = sRoot & FileDirs.Thumbnails & sFileName
                            Case "Loading Screen"
                                sDestinationFilename = sRoot & FileDirs.Screens & sFileName
                            Case "Cover"
                                sDestinationFilename = sRoot & FileDirs.Cover & sFileName
                            Case "Advert"
                                sDestinationFilename = sRoot & FileDirs.Adverts & sFileName
                            Case Else
                                MsgBox("Error: Invalid image preview mode!")
                                Exit Sub
                        End Select
                        ' Check file exists.
                        If File.Exists(sPreview) Then
                            ' Copy file to correct location
                            Try
                                ' Delete any existing images
                                DeletePreviewImage()
                                ' Copy new file
                                FileCopy(sPreview, sDestinationFilename & sFileexts.ToUpper)
                                ' Reached only after a successful copy.
                                ChangePreviewMode(0)
                            Catch ex As Exception
                                ' DeletePreviewImage has already reset the box before the copy, so
                                ' a failed copy leaves the item showing the error image.
                                MsgBox("Error: " & ex.Message)
                                pbPreview.Image = My.Resources.tape_loading_error
                                ImagemenuItems(True, False)
                            End Try
                        Else
                            MsgBox("Error: File not found")
                            pbPreview.Image = My.Resources.tape_loading_error
                            ImagemenuItems(True, False)
                        End If
                    Case Else
                        MsgBox("Error: Invalid image type.")
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Saves the image currently shown in the box, not the stored file, so its format follows the
    ''' dialog choice.
    ''' </summary>
    Private Sub TsImagePreviewExport_Click(sender As System.Object, e As EventArgs) Handles tsImagePreviewExport.Click
        If sCurrentItem.PreviewPath <> String.Empty Then
            ' Export preview image
            Using SaveFileDialog As New SaveFileDialog
                With SaveFileDialog
                    ' The order of these three entries must match the format array below:
                    ' FilterIndex is 1-based, so choosing PNG (index 2) selects element 1,
                    ' ImageFormat.Png.
                    .Filter = "GIF|*.gif|PNG|*.png|JPG|*jpg"
                    .FileName = sCurrentItem.Name
                    If .ShowDialog() = DialogResult.OK Then
                        Try
                            ' delete existing file if it exists
                            If File.Exists(SaveFileDialog.FileName) Then File.Delete(SaveFileDialog.FileName)
                            ' The image is written in the type picked in the dialog: GIF, PNG or JPG.
                            pbPreview.Image.Save(SaveFileDialog.FileName, {ImageFormat.Gif, ImageFormat.Png, ImageFormat.Jpeg}(.FilterIndex - 1))
                        Catch ex As Exception
                            MsgBox("Error: " & ex.Message)
                        End Try
                    End If
                End With
            End Using
        End If
    End Sub

    Private Sub TsImagePreviewDelete_Click(sender As System.Object, e As EventArgs) Handles tsImagePreviewDelete.Click
        DeletePreviewImage()
    End Sub

    ''' <summary>
    ''' Opens the stored preview file in the desktop's default viewer. Disposing p releases only
    ''' this Process object; the started viewer keeps running.
    ''' </summary>
    Private Sub TsViewImage_Click(sender As System.Object, e As EventArgs) Handles tsImageView.Click
        If sCurrentItem.PreviewPath <> String.Empty Then
            Using p As New Process
                ' UseShellExecute must be True for a file path to open in its associated program;
                ' .NET defaults it to False. Mono's shell execute opens no document, so there the
                ' desktop's opener, xdg-open, is started with the file.
                p.StartInfo = If(Environment.OSVersion.Platform = PlatformID.Unix,
                                 New ProcessStartInfo("xdg-open", """" & sCurrentItem.PreviewPath & """"),
                                 New ProcessStartInfo(sCurrentItem.PreviewPath) With {.UseShellExecute = True})
                p.Start()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Removes every stored image of the current item for the current preview type by trying each
    ''' known extension on the same base name. Import and drop always write upper-case extensions
    ''' from this set, so these five names cover every file they create. Missing files are skipped,
    ''' so with nothing stored only the reset happens. Pass False to keep the box's image, as the
    ''' drop handler does when it has just loaded a new one.
    ''' </summary>
    Private Sub DeletePreviewImage(Optional bResetPreview = True)
        ' Delete preview image
        Dim sDestinationFilename As String = String.Empty
        Dim sRoot As String = GetFilePath()
        Dim sFilename As String = lblFileName.Text
        ' Get destination directory
        Select Case lblPreviewType.Text
            Case "Screenshot"
                sDestinationFilename = sRoot & FileDirs.Thumbnails & sFilename
            Case "Loading Screen"
                sDestinationFilename = sRoot & FileDirs.Screens & sFilename
            Case "Cover"
                sDestinationFilename = sRoot & FileDirs.Cover & sFilename
            Case "Advert"
                sDestinationFilename = sRoot & FileDirs.Adverts & sFilename
            Case Else
                MsgBox("Error: Invalid image preview mode!")
                Exit Sub
        End Select
        Try
            ' The five checks run in order inside one Try; if one deletion fails, the later
            ' extensions are not tried.
            If File.Exists(sDestinationFilename & ".SCR") Then File.Delete(sDestinationFilename & ".SCR")
            If File.Exists(sDestinationFilename & ".GIF") Then File.Delete(sDestinationFilename & ".GIF")
            If File.Exists(sDestinationFilename & ".PNG") Then File.Delete(sDestinationFilename & ".PNG")
            If File.Exists(sDestinationFilename & ".JPG") Then File.Delete(sDestinationFilename & ".JPG")
            If File.Exists(sDestinationFilename & ".BMP") Then File.Delete(sDestinationFilename & ".BMP")
            If bResetPreview Then
                pbPreview.Image = My.Resources.tape_loading_error
                ImagemenuItems(True, False)
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Files and HTML fragments, such as an image dragged from a web page, are offered as copies;
    ''' anything else is refused.
    ''' </summary>
    Private Sub PbPreview_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pbPreview.DragEnter
        With e
            If .Data.GetDataPresent(DataFormats.FileDrop) Or .Data.GetDataPresent(DataFormats.Html) Then
                .Effect = DragDropEffects.Copy
            Else
                .Effect = DragDropEffects.None
            End If
        End With
    End Sub

    ''' <summary>
    ''' Saves a dropped image, from a file or the first link in dropped HTML, as a GIF named after
    ''' the current item in the folder for the preview type.
    ''' </summary>
    Private Sub PbPreview_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pbPreview.DragDrop
        Dim sDestinationFilename As String = String.Empty
        Dim sThumbnailSrc As String
        Dim sRoot As String
        Dim selectedControl As System.Windows.Forms.PictureBox
        ' Get destination directory
        Select Case lblPreviewType.Text
            Case "Screenshot"
                sDestinationFilename = FileDirs.Thumbnails
            Case "Loading Screen"
                sDestinationFilename = FileDirs.Screens
            Case "Cover"
                sDestinationFilename = FileDirs.Cover
            Case "Advert"
                sDestinationFilename = FileDirs.Adverts
        End Select
        If sDestinationFilename <> String.Empty Then
            ' The box is cleared before the old image is disposed so it never paints a disposed
            ' image; DoEvents lets the cleared box repaint before the new image loads.
            Dim imgPrevious As Image = pbPreview.Image
            pbPreview.Image = Nothing
            If imgPrevious IsNot Nothing Then imgPrevious.Dispose()
            Application.DoEvents()
            sRoot = GetFilePath()
            selectedControl = DirectCast(sender, PictureBox)
            ' Try to get whatever is being dragged and dropped
            Dim dFile As String() = e.Data.GetData(DataFormats.FileDrop)
            sThumbnailSrc = String.Empty
            If dFile Is Nothing AndAlso e.Data.GetDataPresent(DataFormats.Html) Then
                ' Check for dropped URL data.
                Dim htmlString As String = CStr(e.Data.GetData(DataFormats.Html))
                ' Create a hypothetical WebBrowser control,
                Dim webControl As New System.Windows.Forms.WebBrowser
                ' navigate to a blank page,
                webControl.Navigate("about:blank")
                ' get its document,
                Dim htmlDoc As System.Windows.Forms.HtmlDocument = webControl.Document
                ' write the HTML data to the document inside a stream,
                htmlDoc.Write(htmlString)
                ' and assign the HMTL data to the DocumentText property.
                webControl.DocumentText = htmlString
                ' Get a collection of the anchor tags 'hrefs'.
                ' The HtmlDocument object may also be used to
                ' get a collection of an elementType or elementId.
                Dim htmlElementCollection As HtmlElementCollection = htmlDoc.GetElementsByTagName("a")
                ' Get the link (if there is one).
                For Each htmlElement As HtmlElement In htmlElementCollection
                    ' Only the first anchor's href is used; the loop stops after one element, and
                    ' with no anchors the text stays empty and nothing is saved.
                    sThumbnailSrc = htmlElement.GetAttribute("href").ToString()
                    Exit For
                Next
                webControl.Dispose()
                If sThumbnailSrc <> String.Empty Then
                    ' Thumbnail dropped from Internet
                    selectedControl.Load(sThumbnailSrc)
                    ' Whatever the source format, the image is stored as a GIF; for an item named
                    ' Game this is root, folder and Game.GIF.
                    sThumbnailSrc = sRoot & sDestinationFilename & lblFileName.Text & ".GIF"
                    ' Earlier images are removed first so no file with another extension remains
                    ' beside the new GIF; False keeps the image just loaded.
                    DeletePreviewImage(False)
                    ' Setting PreviewPath lets export and view work on the newly saved file.
                    sCurrentItem.PreviewPath = sThumbnailSrc
                    selectedControl.Image.Save(sThumbnailSrc, ImageFormat.Gif)
                    ImagemenuItems(True, True)
                End If
            Else
                ' Only the first dropped file is used.
                If dFile.Length > 0 Then
                    ' Thumbnail dropped from file system
                    Try
                        Using img As Image = Image.FromFile(dFile(0))
                            ' Image.FromFile keeps its file open until disposed; copying into a
                            ' new Bitmap lets the Using block release the source file.
                            selectedControl.Image = New Bitmap(img)
                        End Using
                        sThumbnailSrc = sRoot & sDestinationFilename & lblFileName.Text & ".GIF"
                        DeletePreviewImage(False)
                        sCurrentItem.PreviewPath = sThumbnailSrc
                        selectedControl.Image.Save(sThumbnailSrc, ImageFormat.Gif)
                        ImagemenuItems(True, True)
                    Catch ex As Exception
                        ImagemenuItems(True, False)
                        MessageBox.Show(ex.Message)
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub TextBoxDrop_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtInfo.DragEnter
        With e
            If .Data.GetDataPresent(DataFormats.Text) Or .Data.GetDataPresent(DataFormats.FileDrop) Then
                .Effect = DragDropEffects.Copy
            Else
                .Effect = DragDropEffects.None
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills the info box from dropped text, the first dropped file, or the page behind a dropped
    ''' address, then saves the box as an RTF file named after the current item.
    ''' </summary>
    Private Sub TextBoxDrop_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtInfo.DragDrop
        Dim sDestinationFilename As String = FileDirs.Info
        If sDestinationFilename <> String.Empty Then
            Dim sRoot As String = GetFilePath()
            Dim sData As String = String.Empty
            ' Try to get whatever is being dragged and dropped
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                sData = CStr(e.Data.GetData(DataFormats.Text)).ToString
            ElseIf (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Dim aFiles() As String
                aFiles = e.Data.GetData(DataFormats.FileDrop)
                Dim i As Integer
                ' The loop stops after one file, so only aFiles(0) is read; an empty list leaves
                ' sData empty.
                For i = 0 To aFiles.Length - 1
                    sData = File.ReadAllText(aFiles(i))
                    Exit For
                Next i
            End If
            ' Check if only URL dropped
            If IsValidURL(sData) Then
                ' URL dropped. Download data and load into text box.
                Using client As New HttpClient()
                    ' Result waits for the download on the UI thread, so the form does not respond
                    ' until the reply arrives.
                    Using response As HttpResponseMessage = client.GetAsync(sData).Result
                        txtInfo.Text = response.Content.ReadAsStringAsync().Result
                    End Using
                End Using
            Else
                ' Text data dropped. Load into text box
                txtInfo.Text = sData
            End If
            ' Whatever is now in the box, including downloaded markup, is saved as rich text to
            ' root, Info folder and name with .RTF.
            Dim sInfo As String = sRoot & sDestinationFilename & lblFileName.Text & ".RTF"
            txtInfo.SaveFile(sInfo, RichTextBoxStreamType.RichText)
        End If
    End Sub

    ''' <summary>
    ''' Every key is suppressed, so the info box cannot be edited by typing; its content changes
    ''' only through drops.
    ''' </summary>
    Private Sub TxtInfo_KeyPress(ByVal sender As System.Object, ByVal e As KeyEventArgs) Handles txtInfo.KeyDown
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Decides whether dropped text is fetched as a web address or kept as text.
    ''' </summary>
    Private Shared Function IsValidURL(sString As String) As Boolean
        Dim pattern As String = "^http(s)?://([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?$"
        ' The pattern is anchored. Only text that is an http or https address as a whole
        ' counts as a URL, and that text is then fetched as the address.
        Return System.Text.RegularExpressions.Regex.IsMatch(sString, pattern)
    End Function

#Region "Menu Items"
    ''' <summary>
    ''' Empties the search, reloads the whole tree unfiltered and collapses it; TvSaved is cleared
    ''' before the reload, as in FileRescan.
    ''' </summary>
    Private Sub BtnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtSearch.Text = ""
        TvSaved = False
        ReadRomDirs("")
        TreeView1.CollapseAll()
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As System.Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        FileRescan()
    End Sub

    ''' <summary>
    ''' Deletes the file at MelleTixDataPath and empties the tree before ReadRomDirs runs, so the
    ''' reload cannot reuse earlier results; both flags are set first so the reload sees them.
    ''' </summary>
    Private Sub FileRescan()
        My.Computer.FileSystem.DeleteFile(MelleTixDataPath)
        TvSaved = False
        TreeView1.Nodes.Clear()
        ' Force autcomplete list to be rebuilt
        BuildAutocompleteList = True
        ReadRomDirs("")
    End Sub

    ''' <summary>
    ''' Copies a node and, recursively, all its children in order into a SerializableNode. Only Text
    ''' and Tag are kept, and a Tag is stored as its string form, so a non-string tag returns as a
    ''' string; the null-conditional keeps a missing tag as Nothing.
    ''' </summary>
    Private Function TreeNodeToDto(ByVal node As TreeNode) As SerializableNode
        Dim dto As New SerializableNode With {
        .Text = node.Text,
        .Tag = node.Tag?.ToString
    }
        For Each child As TreeNode In node.Nodes
            dto.Children.Add(TreeNodeToDto(child))
        Next
        Return dto
    End Function

    ''' <summary>
    ''' Rebuilds a TreeNode subtree from a SerializableNode, the inverse of TreeNodeToDto, keeping
    ''' child order.
    ''' </summary>
    Private Function DtoToTreeNode(ByVal dto As SerializableNode) As TreeNode
        Dim node As New TreeNode(dto.Text) With {
        .Tag = dto.Tag
    }
        For Each child In dto.Children
            node.Nodes.Add(DtoToTreeNode(child))
        Next
        Return node
    End Function

    ''' <summary>
    ''' Writes every root node and its subtree as one compact JSON array, replacing any existing
    ''' file.
    ''' </summary>
    Public Sub SaveTreeViewToFile(filePath As String, tree As TreeView)
        ' 1. Build the “DTO” list from TreeView
        Dim dtoRoot As List(Of SerializableNode) =
            tree.Nodes.Cast(Of TreeNode).Select(Function(n) TreeNodeToDto(n)).ToList()
        ' 2. Serialize with System.Text.Json
        Dim opts As New JsonSerializerOptions With {.WriteIndented = False}
        Dim json As String = JsonSerializer.Serialize(dtoRoot, opts)
        ' 3. Write to disk
        File.WriteAllText(filePath, json)
    End Sub

    ''' <summary>
    ''' Replaces the tree's nodes with those read from a JSON file written by SaveTreeViewToFile.
    ''' </summary>
    Public Sub LoadTreeViewFromFile(filePath As String, tree As TreeView)
        ' A missing file leaves the tree unchanged; so does JSON whose content is null, through
        ' the check below.
        If Not File.Exists(filePath) Then Return
        ' 1. Read & deserialize into List(Of SerializableNode)
        Dim json As String = File.ReadAllText(filePath)
        ' Malformed JSON makes Deserialize throw before the tree is cleared, so existing nodes
        ' stay in place.
        Dim dtoRoot As List(Of SerializableNode) = JsonSerializer.Deserialize(Of List(Of SerializableNode))(json)
        If dtoRoot Is Nothing Then Return
        ' 2. Rebuild TreeView
        tree.BeginUpdate()
        tree.Nodes.Clear()
        For Each n In dtoRoot
            tree.Nodes.Add(DtoToTreeNode(n))
        Next
        tree.EndUpdate()
    End Sub

    ''' <summary>
    ''' Opens a new emulator window in standalone mode configured from EmulatorSettings, with the
    ''' machine choice hidden.
    ''' </summary>
    Private Sub TestEmulatorToolStripMenuItem_Click(sender As System.Object, e As EventArgs) Handles TestEmulatorToolStripMenuItem.Click
        Dim sp As New frmSpectrum()
        With sp
            .SetStandaloneMode(True)
            ._cmbJoystick.Text = EmulatorSettings.Joystick
            .SetULAPlusSupportEnabled(EmulatorSettings.EnableULAPlus)
            'Horribly verbose but hopefully less error prone..
            Dim useFullScreen As Boolean = EmulatorSettings.SinclairFullScreen
            ' The stored full-screen setting is replaced only when the form is in standalone mode
            ' and an override value is present; _standaloneMode is reset to False when this
            ' handler ends.
            If _standaloneMode AndAlso _standaloneFullscreenOverride.HasValue Then
                useFullScreen = _standaloneFullscreenOverride.Value
            End If
            Dim enableScanlines As Boolean = EmulatorSettings.EnableScanlines
            ._scanlinesEnabled = enableScanlines
            ._scanlinesMenuItem.Checked = enableScanlines
            Dim showFPS As Boolean = EmulatorSettings.ShowFPS
            ._fpsCounterEnabled = showFPS
            ._fpsCounterMenuItem.Checked = showFPS
            ' Each known border name selects an artwork file; any other value turns border artwork
            ' off.
            Select Case EmulatorSettings.FullscreenBorder
                Case "Loading Screens"
                    .SetFullScreenBorderArtwork("Collage1.png")
                Case "Classic Portable TV"
                    .SetFullScreenBorderArtwork("classic_tv.png")
                Case Else
                    .DisableFullScreenBorderArtwork()
            End Select
            If useFullScreen Then
                sp.StartInFullScreen()
            End If
            Dim sModel As String = String.Empty
            .AyEnabled = True
            ' "128K" selects ZX Spectrum 128K and "128K +2" selects ZX Spectrum +2; any other
            ' value leaves an empty selection.
            Select Case EmulatorSettings.Model128K
                Case "128K"
                    sModel = "ZX Spectrum 128K"
                Case "128K +2"
                    sModel = "ZX Spectrum +2"
            End Select
            ._cmbMachine.SelectedItem = sModel
            ._cmbMachine.Visible = False
            ._cmbMachine.Visible = False
            ._lblMachine.Visible = False
            sp.Show()
            ' Tape options are applied after Show.
            .SetTapeLoadingOptions(EmulatorSettings.TZXLoadingSound, EmulatorSettings.TZXTurboLoad, EmulatorSettings.TZXSmartLoad)
        End With
        _standaloneMode = False
    End Sub

    ''' <summary>
    ''' Asks for a TAP file and a destination, then writes the tape as TZX.
    ''' </summary>
    Private Sub toolsConvertTapToTzx_Click(sender As System.Object, e As EventArgs) Handles toolsConvertTapToTzx.Click
        Using openTapDialog As New OpenFileDialog() With {
            .Title = "Convert TAP to TZX",
            .Filter = "TAP files (*.tap)|*.tap|All files (*.*)|*.*"
        }
            If openTapDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            Try
                ' An empty result from either ResolveFile call ends the conversion without a
                ' message.
                Dim sourceTap As String = ZipFileSupport.ResolveFile(openTapDialog.FileName, Me, {".tap"})
                If String.IsNullOrEmpty(sourceTap) Then
                    Return
                End If
                ' A source named game.tap suggests game.tzx as the output name.
                Dim suggestedTzx As String = Path.GetFileNameWithoutExtension(sourceTap) & ".tzx"
                Using saveTzxDialog As New SaveFileDialog() With {
                    .Title = "Save TZX file",
                    .Filter = "TZX files (*.tzx)|*.tzx|All files (*.*)|*.*",
                    .FileName = suggestedTzx,
                    .OverwritePrompt = True
                }
                    If saveTzxDialog.ShowDialog(Me) <> DialogResult.OK Then
                        Return
                    End If
                    Dim destinationTzx As String = ZipFileSupport.ResolveFile(saveTzxDialog.FileName, Me, {".tzx"})
                    If String.IsNullOrEmpty(destinationTzx) Then
                        Return
                    End If
                    Dim tapeConverter As New SpectrumEmulator.SpectrumTape()
                    tapeConverter.SaveTapAsTzx(sourceTap, destinationTzx)
                End Using
            Catch ex As Exception
                ' Failures from resolving or converting are reported here instead of escaping the
                ' click handler.
                MessageBox.Show(Me, ex.Message, "TAP to TZX", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub mnuViewBasic_Click(sender As System.Object, e As EventArgs) Handles mnuViewBasic.Click
        TapeBasicViewer.ShowBasicListing(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Keeps one AY player window: a new one is made only when none exists or the last was closed,
    ''' and it is shown owned by this form.
    ''' </summary>
    Private Sub mnuAYMusicPlayer_Click(sender As System.Object, e As EventArgs) Handles mnuAYMusicPlayer.Click
        If _ayPlayerForm Is Nothing OrElse _ayPlayerForm.IsDisposed Then
            _ayPlayerForm = New frmAyPlayer()
        End If
        If Not _ayPlayerForm.Visible Then
            _ayPlayerForm.Show(Me)
        Else
            ' An already visible player is raised and focused instead of being shown again.
            _ayPlayerForm.BringToFront()
            _ayPlayerForm.Activate()
        End If
    End Sub

#End Region

#End Region

End Class
