' Holds the designer half of the main form: its Dispose override, the WithEvents fields for menus,
' toolbar, status strip, preview, info panel and tree view, and the state fields the rest of the
' class shares. Dispose releases the designer's component container before handing off to the base
' form. Fields marked Shared are common to every FrmMain instance, while the others belong to one
' window.
Imports System.IO.Compression
Imports System.IO.Compression.ZipFile
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.Json
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form's cleanup run even if disposing the component
        ' container throws.
        Try
            ' The container is released only on an explicit Dispose call, because when disposing
            ' is False the managed objects it holds may already have been finalized.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents allows methods with Handles clauses to receive these controls' events. The
    ''' designer assigns every field in this block.
    ''' </summary>
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents FileMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents pbPreview As System.Windows.Forms.PictureBox
    Friend WithEvents btnPlay As System.Windows.Forms.Button
    Friend WithEvents lblPreviewType As System.Windows.Forms.Label
    Friend WithEvents btnPreviewNext As System.Windows.Forms.Button
    Friend WithEvents btnPreviewBack As System.Windows.Forms.Button
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents txtInfo As RichTextBox
    Friend WithEvents toolsOptions As ToolStripMenuItem
    Friend WithEvents toolsViewScr As ToolStripMenuItem
    Friend WithEvents toolsConvertTapToTzx As ToolStripMenuItem
    Friend WithEvents LblInfo As Label
    Friend WithEvents BtnInfoFwd As Button
    Friend WithEvents BtnInfoBack As Button
    Friend WithEvents BtnSave As Button
    Friend WithEvents CtxImagePreview As ContextMenuStrip
    Friend WithEvents tsImagePreviewImport As ToolStripMenuItem
    Friend WithEvents tsImagePreviewExport As ToolStripMenuItem
    Friend WithEvents tsImagePreviewDelete As ToolStripMenuItem
    Friend WithEvents btnCollapseAll As Button
    Friend WithEvents btnExpand As Button
    Friend WithEvents btnSearch As Button
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents tsImageView As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents btnClear As Button
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents TestEmulatorToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents mnuViewBasic As ToolStripMenuItem
    Friend WithEvents mnuAYMusicPlayer As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator

    ''' <summary>
    ''' The extensions are kept as one comma-joined string, in lowercase, each with a leading dot.
    ''' </summary>
    Private Shared validExtensions As String = ".tap,.tzx,.z80,.sna,.zip"
    Private Shared MelleTixDataPath As String

    Private _standaloneMode As Boolean
    ''' <summary>
    ''' Nullable, so Nothing means no override was given, which is distinct from an explicit True or
    ''' False.
    ''' </summary>
    Private _standaloneFullscreenOverride As Boolean?
    Private _standaloneHelpRequested As Boolean
    Public FileVersion As String
    Public RegPath As String
    Public strVersion As String
    ''' <summary>
    ''' Being Shared, this value and iInfoMode below are seen by all instances of the form.
    ''' </summary>
    Private Shared iPreviewMode As Integer
    Private Shared iInfoMode As Integer
    ''' <summary>
    ''' ReadOnly fixes only the reference, so the shared CurrentItem's own members can still change.
    ''' </summary>
    Private Shared ReadOnly sCurrentItem As CurrentItem = New CurrentItem()
    Private Shared ReadOnly ConfigVersion As String = "0.9"
    Private Shared BuildAutocompleteList As Boolean = True
    ''' <summary>
    ''' The collection reference never changes, but entries can still be added to it.
    ''' </summary>
    Private Shared ReadOnly AutocompleteList As AutoCompleteStringCollection = New AutoCompleteStringCollection()
    Private _treeDragStartPoint As Point
    Private _draggedLibraryNode As TreeNode
    ''' <summary>
    ''' A Windows Forms timer raises its Tick event on the UI thread, so its handlers can touch
    ''' controls directly.
    ''' </summary>
    Private _libraryDragScrollTimer As System.Windows.Forms.Timer
    Private _libraryDragScrollPoint As Point
    Private _libraryTreeImageList As ImageList
    ''' <summary>
    ''' This is a plain Boolean flag that starts as False.
    ''' </summary>
    Private _restoringTreeViewState As Boolean
    Private _ayPlayerForm As frmAyPlayer
End Class
