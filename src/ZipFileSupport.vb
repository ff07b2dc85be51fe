Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Helper to interact with files stored inside ZIP archives.
''' Provides utility to preview supported entries and to resolve
''' ZIP selections into a concrete file path before loading emulator resources.
''' </summary>
Friend NotInheritable Class ZipFileSupport

    ''' <summary>
    ''' Default extension set for ResolveFile when no extensions are passed; entries are matched
    ''' case-insensitively.
    ''' </summary>
    Private Shared ReadOnly SupportedExtensions As String() = {".sna", ".z80", ".tap", ".tzx"}
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Attempts to load a screen preview from a supported entry of a ZIP archive into the provided PictureBox.
    ''' </summary>
    ''' <param name="archivePath">Path to the ZIP file.</param>
    ''' <param name="pictureBox">Target PictureBox to receive the preview image.</param>
    ''' <returns>True if a preview was loaded, otherwise False.</returns>
    Public Shared Function LoadEmbeddedPreview(ByVal archivePath As String, ByVal pictureBox As System.Windows.Forms.PictureBox) As Boolean
        If String.IsNullOrWhiteSpace(archivePath) OrElse pictureBox Is Nothing Then Return False

        Dim archiveExtensions As String() = {".sna", ".z80", ".tap", ".tzx"}

        Try

            Using archive As ZipArchive = ZipFile.OpenRead(archivePath)

                ' Entries with an empty Name are directory entries and are skipped. Ordering by
                ' FullName makes the first previewable entry the same on every run.
                Dim entries = archive.Entries.Where(Function(entry) Not String.IsNullOrEmpty(entry.Name) _
                                                                    AndAlso archiveExtensions.Contains(System.IO.Path.GetExtension(entry.Name), StringComparer.OrdinalIgnoreCase) _
                                                                    ).OrderBy(Function(entry) entry.FullName, StringComparer.OrdinalIgnoreCase).ToList()

                For Each candidate In entries
                    Dim tempFile As String = Nothing
                    Try
                        ' Each attempt writes a new uniquely named temp file, which is deleted
                        ' once the attempt finishes.
                        tempFile = ExtractEntryToTemp(candidate)
                        ' Cleared first so an image left from an earlier candidate or call is not
                        ' mistaken for success.
                        pictureBox.Image = Nothing
                        FrmViewSCR.LoadScreen(tempFile, pictureBox)

                        ' LoadScreen can return without setting an image, so success is judged by
                        ' the PictureBox rather than by the absence of an exception.
                        If pictureBox.Image IsNot Nothing Then
                            Return True
                        End If
                    Catch
                        ' Ignore candidate entries that cannot be decoded and try the next one.
                    Finally
                        If tempFile IsNot Nothing Then
                            Try
                                IO.File.Delete(tempFile)
                            Catch
                                ' The temp file may still be in use; leave it in place.
                            End Try
                        End If
                    End Try
                Next

            End Using
        Catch
            ' Ignore archive read errors, fallback to no preview.
        End Try

        ' Reached on any failure, so the PictureBox never keeps a stale image when False is
        ' returned.
        pictureBox.Image = Nothing
        Return False
    End Function

    Public Shared Function GetArchiveInformation(ByVal archivePath As String) As String
        Dim builder As New StringBuilder()
        Dim archiveExtensions As String() = {".sna", ".z80", ".tap", ".tzx"}

        builder.AppendLine("ZIP contents:")
        builder.AppendLine()

        Try
            Using archive As ZipArchive = ZipFile.OpenRead(archivePath)
                ' Only file entries are listed, so the counts and totals below exclude
                ' directories.
                Dim entries = archive.Entries.Where(Function(entry) Not String.IsNullOrEmpty(entry.Name)).OrderBy(Function(entry) entry.FullName, StringComparer.OrdinalIgnoreCase).ToList()

                ' The early return still includes the header lines added above.
                If entries.Count = 0 Then
                    builder.AppendLine("The archive contains no files.")
                    Return builder.ToString()
                End If

                Dim supportedCount = 0

                For Each entry In entries
                    Dim extension = IO.Path.GetExtension(entry.Name)
                    Dim isSupported = archiveExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase)
                    If isSupported Then supportedCount += 1
                    builder.AppendLine(entry.FullName)
                    builder.AppendLine("    Type: " & GetEntryTypeDescription(extension) & If(isSupported, " (supported)", String.Empty))
                    builder.AppendLine("    Size: " & entry.Length.ToString("N0") & " bytes")
                    builder.AppendLine("    Compressed size: " & entry.CompressedLength.ToString("N0") & " bytes")
                Next

                builder.AppendLine()
                builder.AppendLine("Files: " & entries.Count.ToString("N0"))
                builder.AppendLine("Supported files: " & supportedCount.ToString("N0"))
                ' Sum is over Int64 lengths, so large archives do not overflow Int32.
                builder.AppendLine("Total uncompressed size: " & entries.Sum(Function(entry) entry.Length).ToString("N0") & " bytes")

            End Using
        Catch ex As Exception
            ' Errors are reported as text and never thrown. Lines already appended for earlier
            ' entries stay in the output.
            builder.AppendLine("Unable to read ZIP contents: " & ex.Message)
        End Try

        Return builder.ToString()
    End Function

    ' Returns a user friendly description for the supported extensions.
    Private Shared Function GetEntryTypeDescription(ByVal [extension] As String) As String
        ' Upper-casing makes the match case-insensitive, so ".Tap" gives "TAP tape file".
        Select Case [extension].ToUpperInvariant()
            Case ".SNA"
                Return "SNA snapshot"
            Case ".Z80"
                Return "Z80 snapshot"
            Case ".TAP"
                Return "TAP tape file"
            Case ".TZX"
                Return "TZX tape file"
            Case Else
                ' For example, ".md" gives "MD file", and a name with no extension gives "File".
                If String.IsNullOrEmpty([extension]) Then Return "File"
                Return [extension].TrimStart("."c).ToUpperInvariant() & " file"
        End Select
    End Function

    Private Shared Function ExtractEntryToTemp(ByVal entry As ZipArchiveEntry) As String
        Dim targetFolder = IO.Path.Combine(IO.Path.GetTempPath(), "MelleTix", "ZipEntries")
        Directory.CreateDirectory(targetFolder)

        ' Keeps only the final name component, so the file is written directly into targetFolder.
        Dim safeName = IO.Path.GetFileName(entry.Name)
        ' For example, "game.tap" becomes "game_" plus 32 hex digits plus ".tap". The GUID keeps
        ' repeated extractions of the same entry from colliding.
        Dim tempFileName = IO.Path.Combine(targetFolder, IO.Path.GetFileNameWithoutExtension(safeName) & "_" & Guid.NewGuid().ToString("N") & IO.Path.GetExtension(safeName))

        Using source = entry.Open()
            ' CreateNew throws instead of overwriting if the name somehow already exists.
            Using destination As New FileStream(tempFileName, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                source.CopyTo(destination)
            End Using
        End Using

        Return tempFileName
    End Function

    ''' <summary>
    ''' Resolves the provided file name to a concrete file path on disk. When the supplied file is a ZIP archive
    ''' a supported entry is extracted to a temporary file. If multiple candidates are available, the user
    ''' is prompted to select one.
    ''' </summary>
    ''' <param name="fileName">Original file path provided to the emulator.</param>
    ''' <param name="owner">Optional owner window used when showing the selection dialog.</param>
    ''' <param name="allowedExtensions">Optional list of supported extensions (e.g. ".sna", "z80"). Defaults to snapshot/tape formats.</param>
    ''' <returns>Path to a real file extracted from the archive, <paramref name="fileName"/> when no extraction is required, or an empty string when the selection is cancelled.</returns>
    Public Shared Function ResolveFile(ByVal fileName As String, ByVal owner As IWin32Window, ByVal ParamArray allowedExtensions As String()) _
        As String
        ' Non-ZIP paths are returned unchanged and are not checked for existence. A null name also
        ' returns Nothing.
        If Not String.Equals(Path.GetExtension(fileName), ".zip", StringComparison.OrdinalIgnoreCase) Then
            Return fileName
        End If

        ' "z80" and ".z80" are both accepted. A Nothing or empty list falls back to
        ' SupportedExtensions.
        Dim normalizedExtensions = If(allowedExtensions IsNot Nothing AndAlso allowedExtensions.Length > 0,
            allowedExtensions.Select(Function(ext) If(ext.StartsWith("."), ext, "." & ext)).ToArray(),
            SupportedExtensions)

        Using archive As ZipArchive = ZipFile.OpenRead(fileName)
            Dim candidates As List(Of ZipArchiveEntry) = archive.Entries _
                    .Where(Function(entry) Not String.IsNullOrEmpty(entry.Name) AndAlso normalizedExtensions.Contains(IO.Path.GetExtension(entry.Name), StringComparer.OrdinalIgnoreCase)) _
                    .OrderBy(Function(entry) entry.FullName, StringComparer.OrdinalIgnoreCase) _
                    .ToList()

            If candidates.Count = 0 Then
                ' Unlike the preview, this failure propagates to the caller.
                Throw New InvalidDataException("The ZIP archive does not contain any supported files (" & String.Join(", ", normalizedExtensions) & ").")
            End If

            Dim selectedEntry As ZipArchiveEntry
            If candidates.Count = 1 Then
                selectedEntry = candidates(0)
            Else
                Using selector As New Form()
                    selector.Text = "Choose a file from the ZIP archive"
                    selector.StartPosition = FormStartPosition.CenterParent
                    selector.FormBorderStyle = FormBorderStyle.FixedDialog
                    selector.MinimizeBox = False
                    selector.MaximizeBox = False
                    selector.ShowInTaskbar = False
                    selector.Width = 620
                    selector.Height = 390

                    Dim description As New Label() With {
                            .Text = "This archive contains multiple supported files. Select the file to open:",
                            .Dock = DockStyle.Top,
                            .Height = 42,
                            .Padding = New Padding(10, 10, 10, 4)
                            }

                    Dim picker As New ListBox() With {
                            .Dock = DockStyle.Fill,
                            .IntegralHeight = False,
                            .HorizontalScrollbar = True
                            }

                    For Each candidate In candidates
                        picker.Items.Add(candidate.FullName)
                    Next
                    ' The first item is preselected, so Open or Enter works without a click.
                    picker.SelectedIndex = 0

                    Dim buttonPanel As New FlowLayoutPanel With {
                            .Dock = DockStyle.Bottom,
                            .Height = 44,
                            .FlowDirection = FlowDirection.RightToLeft,
                            .Padding = New Padding(6)
                            }

                    Dim btnOpen As New Button With {
                            .Text = "Open",
                            .DialogResult = DialogResult.OK,
                            .AutoSize = True
                            }

                    Dim btnCancel As New Button With {
                            .Text = "Cancel",
                            .DialogResult = DialogResult.Cancel,
                            .AutoSize = True
                            }

                    ' RightToLeft flow places Open at the far right, with Cancel to its left.
                    buttonPanel.Controls.Add(btnOpen)
                    buttonPanel.Controls.Add(btnCancel)

                    ' The Fill control is added first so that docking lays it out last. It then
                    ' takes only the space left between the label and the button bar.
                    selector.Controls.Add(picker)
                    selector.Controls.Add(buttonPanel)
                    selector.Controls.Add(description)
                    selector.AcceptButton = btnOpen
                    selector.CancelButton = btnCancel

                    ' Cancel returns an empty string, which is distinct from the exception thrown
                    ' for unsupported archives.
                    If selector.ShowDialog(owner) <> DialogResult.OK OrElse picker.SelectedIndex < 0 Then
                        Return String.Empty
                    End If

                    ' List indices match candidates because the items were added in the same
                    ' order.
                    selectedEntry = candidates(picker.SelectedIndex)
                End Using
            End If

            ' Extraction must happen while the archive is still open.
            Return ExtractEntryToTemp(selectedEntry)
        End Using
    End Function


End Class
