' Defines the main window of a program that talks to a QUARITIX station through a serial port, and
' declares the constants and state the form works with. InitializeComponent creates a serial port,
' a timer, file dialogs, an image list, a progress bar and a rich text box whose right-click menu
' holds five commands and two separators. The serial port, timer, context menu and image list are
' owned by one components container, so Dispose frees them together. Constants follow: numeric
' layouts grouped as MIS definitions, DLE-prefixed control sequences, RTF picture strings, Win32
' menu and progress-bar values, and a flag word split into three nibble groups. The remaining
' fields hold port settings, file and station version data, part lengths and progress state;
' nothing here assigns them, so they keep their type defaults until set.
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Win32


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class QUARITIX_Main
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is False when the finalizer calls Dispose, so the owned components
        ' (SerialPort1, Timer1, ContextMenuStrip1, ImageList1) are released only on an explicit
        ' Dispose; the Nothing check covers a form whose InitializeComponent never ran.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs whether or not disposing is True, so the Form's own cleanup is never skipped.
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QUARITIX_Main))
    Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
    Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
    Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
    Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
    Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.SchrittÜberspringenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.SchnittstelleManuellToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.VollständigeAutoerkennungToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
    Me.LogSpeichernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
    Me.AbbrechenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
    Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
    Me.ContextMenuStrip1.SuspendLayout()
    Me.SuspendLayout()
    '
    'ProgressBar1
    '
    Me.ProgressBar1.AccessibleDescription = Nothing
    Me.ProgressBar1.AccessibleName = Nothing
    resources.ApplyResources(Me.ProgressBar1, "ProgressBar1")
    Me.ProgressBar1.BackgroundImage = Nothing
    Me.ProgressBar1.Font = Nothing
    Me.ProgressBar1.ForeColor = System.Drawing.Color.Coral
    Me.ProgressBar1.Name = "ProgressBar1"
    Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
    '
    'OpenFileDialog1
    '
    Me.OpenFileDialog1.FileName = "OpenFileDialog1"
    resources.ApplyResources(Me.OpenFileDialog1, "OpenFileDialog1")
    '
    'RichTextBox1
    '
    Me.RichTextBox1.AccessibleDescription = Nothing
    Me.RichTextBox1.AccessibleName = Nothing
    resources.ApplyResources(Me.RichTextBox1, "RichTextBox1")
    Me.RichTextBox1.BackgroundImage = Nothing
    Me.RichTextBox1.ContextMenuStrip = Me.ContextMenuStrip1
    Me.RichTextBox1.Font = Nothing
    Me.RichTextBox1.Name = "RichTextBox1"
    Me.RichTextBox1.Text = My.Resources.QUARITIX_WUpStrings.sStep8Txt
    '
    'ContextMenuStrip1
    '
    Me.ContextMenuStrip1.AccessibleDescription = Nothing
    Me.ContextMenuStrip1.AccessibleName = Nothing
    resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
    Me.ContextMenuStrip1.BackgroundImage = Nothing
    Me.ContextMenuStrip1.Font = Nothing
    Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SchrittÜberspringenToolStripMenuItem, Me.SchnittstelleManuellToolStripMenuItem, Me.VollständigeAutoerkennungToolStripMenuItem, Me.ToolStripSeparator1, Me.LogSpeichernToolStripMenuItem, Me.ToolStripSeparator2, Me.AbbrechenToolStripMenuItem})
    Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
    '
    'SchrittÜberspringenToolStripMenuItem
    '
    Me.SchrittÜberspringenToolStripMenuItem.AccessibleDescription = Nothing
    Me.SchrittÜberspringenToolStripMenuItem.AccessibleName = Nothing
    resources.ApplyResources(Me.SchrittÜberspringenToolStripMenuItem, "SchrittÜberspringenToolStripMenuItem")
    Me.SchrittÜberspringenToolStripMenuItem.BackgroundImage = Nothing
    Me.SchrittÜberspringenToolStripMenuItem.Name = "SchrittÜberspringenToolStripMenuItem"
    Me.SchrittÜberspringenToolStripMenuItem.ShortcutKeyDisplayString = Nothing
    '
    'SchnittstelleManuellToolStripMenuItem
    '
    Me.SchnittstelleManuellToolStripMenuItem.AccessibleDescription = Nothing
    Me.SchnittstelleManuellToolStripMenuItem.AccessibleName = Nothing
    resources.ApplyResources(Me.SchnittstelleManuellToolStripMenuItem, "SchnittstelleManuellToolStripMenuItem")
    Me.SchnittstelleManuellToolStripMenuItem.BackgroundImage = Nothing
    Me.SchnittstelleManuellToolStripMenuItem.Name = "SchnittstelleManuellToolStripMenuItem"
    Me.SchnittstelleManuellToolStripMenuItem.ShortcutKeyDisplayString = Nothing
    '
    'VollständigeAutoerkennungToolStripMenuItem
    '
    Me.VollständigeAutoerkennungToolStripMenuItem.AccessibleDescription = Nothing
    Me.VollständigeAutoerkennungToolStripMenuItem.AccessibleName = Nothing
    resources.ApplyResources(Me.VollständigeAutoerkennungToolStripMenuItem, "VollständigeAutoerkennungToolStripMenuItem")
    Me.VollständigeAutoerkennungToolStripMenuItem.BackgroundImage = Nothing
    Me.VollständigeAutoerkennungToolStripMenuItem.Checked = True
    Me.VollständigeAutoerkennungToolStripMenuItem.CheckOnClick = True
    Me.VollständigeAutoerkennungToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
    Me.VollständigeAutoerkennungToolStripMenuItem.Name = "VollständigeAutoerkennungToolStripMenuItem"
    Me.VollständigeAutoerkennungToolStripMenuItem.ShortcutKeyDisplayString = Nothing
    '
    'ToolStripSeparator1
    '
    Me.ToolStripSeparator1.AccessibleDescription = Nothing
    Me.ToolStripSeparator1.AccessibleName = Nothing
    resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    '
    'LogSpeichernToolStripMenuItem
    '
    Me.LogSpeichernToolStripMenuItem.AccessibleDescription = Nothing
    Me.LogSpeichernToolStripMenuItem.AccessibleName = Nothing
    resources.ApplyResources(Me.LogSpeichernToolStripMenuItem, "LogSpeichernToolStripMenuItem")
    Me.LogSpeichernToolStripMenuItem.BackgroundImage = Nothing
    Me.LogSpeichernToolStripMenuItem.Name = "LogSpeichernToolStripMenuItem"
    Me.LogSpeichernToolStripMenuItem.ShortcutKeyDisplayString = Nothing
    '
    'ToolStripSeparator2
    '
    Me.ToolStripSeparator2.AccessibleDescription = Nothing
    Me.ToolStripSeparator2.AccessibleName = Nothing
    resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
    Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
    '
    'AbbrechenToolStripMenuItem
    '
    Me.AbbrechenToolStripMenuItem.AccessibleDescription = Nothing
    Me.AbbrechenToolStripMenuItem.AccessibleName = Nothing
    resources.ApplyResources(Me.AbbrechenToolStripMenuItem, "AbbrechenToolStripMenuItem")
    Me.AbbrechenToolStripMenuItem.BackgroundImage = Nothing
    Me.AbbrechenToolStripMenuItem.Name = "AbbrechenToolStripMenuItem"
    Me.AbbrechenToolStripMenuItem.ShortcutKeyDisplayString = Nothing
    '
    'SaveFileDialog1
    '
    resources.ApplyResources(Me.SaveFileDialog1, "SaveFileDialog1")
    '
    'ImageList1
    '
    Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
    Me.ImageList1.Images.SetKeyName(0, "play.ico")
    Me.ImageList1.Images.SetKeyName(1, "X.ico")
    Me.ImageList1.Images.SetKeyName(2, "step back.ico")
    Me.ImageList1.Images.SetKeyName(3, "remoteconn.ico")
    Me.ImageList1.Images.SetKeyName(4, "directconn.ico")
    '
    'QUARITIX_Main
    '
    Me.AccessibleDescription = Nothing
    Me.AccessibleName = Nothing
    resources.ApplyResources(Me, "$this")
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImage = Nothing
    Me.Controls.Add(Me.RichTextBox1)
    Me.Controls.Add(Me.ProgressBar1)
    Me.Font = Nothing
    Me.Name = "QUARITIX_Main"
    Me.ContextMenuStrip1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  ''' <summary>
  ''' Created with Me.components as its container, so the components.Dispose call in Dispose also
  ''' closes and frees the port; WithEvents lets handlers in this class bind to it through Handles.
  ''' </summary>
  Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
  ''' <summary>
  ''' Style Continuous draws one solid bar instead of separate blocks, and the designer sets
  ''' ForeColor to Coral.
  ''' </summary>
  Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
  ''' <summary>
  ''' Unlike SaveFileDialog1, which gets its settings only from ApplyResources, this dialog also has
  ''' FileName preset to the text "OpenFileDialog1".
  ''' </summary>
  Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
  ''' <summary>
  ''' Its ContextMenuStrip is ContextMenuStrip1, so right-clicking the text area opens the menu; its
  ''' first text is the resource string sStep8Txt, not a literal.
  ''' </summary>
  Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
  Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
  ''' <summary>
  ''' AddRange fixes the menu order as SchrittÜberspringen, SchnittstelleManuell,
  ''' VollständigeAutoerkennung, ToolStripSeparator1, LogSpeichern, ToolStripSeparator2, Abbrechen.
  ''' </summary>
  Friend WithEvents SchrittÜberspringenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  ''' <summary>
  ''' InitializeComponent sets neither Interval nor Enabled, so this Forms timer stays stopped with
  ''' the default 100 ms interval until code starts it.
  ''' </summary>
  Friend WithEvents Timer1 As System.Windows.Forms.Timer
  Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents LogSpeichernToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
  Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents AbbrechenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents SchnittstelleManuellToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  ''' <summary>
  ''' Starts Checked with CheckOnClick on, so each click flips Checked and CheckState with no
  ''' handler code needed.
  ''' </summary>
  Friend WithEvents VollständigeAutoerkennungToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
  ''' <summary>
  ''' The images come from the resource stream; SetKeyName gives indexes 0 to 4 the keys play.ico,
  ''' X.ico, step back.ico, remoteconn.ico and directconn.ico, so an image can be fetched by key or
  ''' by index.
  ''' </summary>
  Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

  ''' <summary>
  ''' As a Double, the limit compares numerically: 3.1 counts as greater than 3.02, and 3.020 equals
  ''' it.
  ''' </summary>
  Private Const MAX_QUARITIX_DEF_Ver As Double = 3.02

#Region "MIS DEFINITIONS"

  ''' <summary>
  ''' Each group's first constant equals the group's base, so UART_Cfg and UART_Cfg_mode are the
  ''' same value &amp;H78000; baudrate and line follow at steps of 4, giving &amp;H78004 and
  ''' &amp;H78008.
  ''' </summary>
  Private Const QUARITIX_DEFS_0200__UART_Cfg As Integer = &H78000
  Private Const QUARITIX_DEFS_0200__UART_Cfg_mode As Integer = &H78000
  Private Const QUARITIX_DEFS_0200__UART_Cfg_baudrate As Integer = &H78004
  Private Const QUARITIX_DEFS_0200__UART_Cfg_line As Integer = &H78008

  ''' <summary>
  ''' cSerial and iDevAddr are &amp;H20 (32) apart, iDevAddr to iDevVersion is 8, and iDevVersion,
  ''' iDevCaps, iOpDays and iAbglNum then step by 4.
  ''' </summary>
  Private Const QUARITIX_DEFS_0200__cSerial As Integer = &H7C31C
  Private Const QUARITIX_DEFS_0200__iDevAddr As Integer = &H7C33C
  Private Const QUARITIX_DEFS_0200__iDevVersion As Integer = &H7C344
  Private Const QUARITIX_DEFS_0200__iDevCaps As Integer = &H7C348
  Private Const QUARITIX_DEFS_0200__iOpDays As Integer = &H7C34C
  Private Const QUARITIX_DEFS_0200__iAbglNum As Integer = &H7C350

  ''' <summary>
  ''' ADMIN and ADMIN_Flags share &amp;H7C360; the eight ADMIN_ members follow at steps of 4 up to
  ''' StationFlags at &amp;H7C37C, which is 7 × 4 = &amp;H1C past the base.
  ''' </summary>
  Private Const QUARITIX_DEFS_0200__ADMIN As Integer = &H7C360
  Private Const QUARITIX_DEFS_0200__ADMIN_Flags As Integer = &H7C360
  Private Const QUARITIX_DEFS_0200__ADMIN_DbgFlags As Integer = &H7C364
  Private Const QUARITIX_DEFS_0200__ADMIN_ProtSel As Integer = &H7C368
  Private Const QUARITIX_DEFS_0200__ADMIN_Warnings_cfg As Integer = &H7C36C
  Private Const QUARITIX_DEFS_0200__ADMIN_Errors_cfg As Integer = &H7C370
  Private Const QUARITIX_DEFS_0200__ADMIN_Powersave As Integer = &H7C374
  Private Const QUARITIX_DEFS_0200__ADMIN_StandardSensors As Integer = &H7C378
  Private Const QUARITIX_DEFS_0200__ADMIN_StationFlags As Integer = &H7C37C

#End Region

#Region "QUARITIX PROTOCOL DEFINITIONS"

  ''' <summary>
  ''' VB accepts Chr with a constant argument in the ASCII range inside a constant expression, which
  ''' lets these be Const Char values and be joined into the Const Strings below.
  ''' </summary>
  Private Const sDLE As Char = Chr(&H10)
  Private Const sACK As Char = Chr(&H6)
  Private Const sNAK As Char = Chr(&H15)
  Private Const sXON As Char = Chr(&H11)
  Private Const sXOFF As Char = Chr(&H13)
  Private Const sEOT As Char = Chr(&H4)
  Private Const sSYN As Char = Chr(&H16)
  Private Const sCAN As Char = Chr(&H18)

  ''' <summary>
  ''' Each sequence is two characters, DLE followed by one control character; for example, sDLE_ACK
  ''' is &amp;H10 then &amp;H06. Chr(&amp;H1) is SOH, which has no single-character constant of its
  ''' own above.
  ''' </summary>
  Private Const sDLE_SOH As String = sDLE & Chr(&H1)
  Private Const sDLE_XON As String = sDLE & sXON
  Private Const sDLE_XOFF As String = sDLE & sXOFF
  Private Const sDLE_EOT As String = sDLE & sEOT
  Private Const sDLE_ACK As String = sDLE & sACK
  Private Const sDLE_NAK As String = sDLE & sNAK
  Private Const sDLE_SYN As String = sDLE & sSYN
  Private Const sDLE_CAN As String = sDLE & sCAN

  ''' <summary>
  ''' CR ends every station command. CRLF ends a partial command and closes the XR read reply.
  ''' </summary>
  Private Const CR As String = vbCr
  Private Const CRLF As String = vbCrLf

#End Region

  ''' <summary>
  ''' Each sPic_ constant is a complete RTF picture group holding a Windows metafile (\wmetafile8)
  ''' with its hex data after the header; picwgoal480 and pichgoal480 give a square display size of
  ''' 480 twips, one third of an inch at 1440 twips per inch.
  ''' </summary>
  Private Const sPic_SayOK As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000082000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111144111111111102222111211111111114443111111111102221123111111111444441111111111302221211111111144444431111111111022223111111114443444411111111113022211111113444314444311111111110222111111444311134444111111111102221111111111111144443111111111022211111111111111344441111111110222111111111111111444431111111102123111111111111113444411111113021121111111111111114444311111102111231111111111111134444111113011111211111111111111144441111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}"

  Private Const sPic_SayError As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c6000000ff0000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111111111111111102222111110111111111111111111111102222111211111111111111111111111102221123111114444111114444111111302221211111114444111444411111111022223111111114444144441111111113022211111111114444444111111111110222111111111114444411111111111102221111111111144444111111111111022211111111114444444111111111110222111111111444414444111111111102123111111144441114444111111113021121111114444111114444111111102111231111111111111111111111113011111211111111111111111111111101111111211111111111111111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}"

  Private Const sPic_SayExcla As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0084828400c6c3c600ff00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111111221111111111111111111111111111122211111111111111111111111111110022111111111111111111111111111010221111111111111111111111111101102211111111111111111111111120111022111111111111111111111222201110222221111111111111111222000311102222222111111111111120003111111300022222111111111110031111111111113002222111111111031111111111111111302222111111101111111134431111111102222111110111111111444411111111102222111211111111114444111111111102221123111111111134431111111111302221211111111111111111111111111022223111111111111441111111111113022211111111111114411111111111110222111111111111344311111111111102221111111111112442111111111111022211111111111144441111111111110222111111111111444411111111111102123111111111114444111111111113021121111111111144441111111111102111231111111111444411111111113011111211111111114444111111111101111111211111111114411111111110111111111211111111111111111111011111111111231111111111111111321111111111111223111111111111322111111111111111122231111113222111111111111111111111222222221111111111111040000002701ffff030000000000}"

  Private Const sPic_Exclamation As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff000080800000ffff00c0c0c00080808000000000000000000000000000000000000000000000000000000000000000000000000000000000001111155555555555555555555555551111115555555555555555555555555551112000000000000000000000000555551233333333333333333333333340555523333333333333333333333333340555233333333333333333333333333305552333333333333400433333333333055123333333333330000333333333340551123333333333300003333333333055111233333333333400433333333340551111233333333333333333333333055111112333333333330333333333340551111112333333333404333333333055111111123333333332023333333340551111111123333333300033333333055111111111233333334000433333340551111111111233333320002333333055111111111112333333000003333340551111111111112333330000033333055111111111111123333300000333340551111111111111123333000003333055111111111111111233330000033340551111111111111111233340004333055111111111111111112333333333340551111111111111111112333333333055111111111111111111123333333340551111111111111111111123333333055111111111111111111111233333340551111111111111111111111233333055111111111111111111111112333340511111111111111111111111112334011111111111111111111111111112221111111111111111040000002701ffff030000000000}"

  Private Const sPic_Info As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00ff00000080000000c0c0c00000000000000000000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111000111111111111111111111111111103330111111111111111111111111110322230111111111111111111111111102222301111111111111111111111111022223011111111111111111111111110222230111111111111111111111111102422301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110212230111111111111111111111111102122301111111111111111111111111021223011111111111111111111111110242230111111111111111111111111102242301111111111111111111111111102230111111111111111111111111111100011111111111111111111111111111111111111111111111111111111111110001111111111111111111111111111033301111111111111111111111111103222301111111111111111111111111024223011111111111111111111111110214230111111111111111111111111110223011111111111111111111111111110001111111111111040000002701ffff030000000000}"

  Private Const sPic_Uaaa As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff00393c3900f7fbff007b797b00dedbde00f7ffd600e7e7e700848684009c9e9c00a5a2a50084828400181818006b6d6b00b5b6b50000000000111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111110001111111111110011111111111110023a0011111111104200111111111102623b400011110008a2520111111111023279b25a0000d23982e2011111111102623552558235a23562220111111111022263523332636262224201111111110232222c222c22222242b2011111111100323ab2598235b2389230111111111110003332333233323330011111111111111100000000000000001111111111111111111111111111111111111111111111111000111111000011111111111111111008b200110008b000111111111111110855aab200ba55a8b011111111111110053355ab00553379a001111111111110533003a84033006788011111111111105370035ab0360036740111111111111003333379003333736001111111111111053637680053733650111111111111111033334011033335401111111111111110000001111000000011111111111111121111111111111100111111111111111120111111111110211111111111111111110001111120001111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111111040000002701ffff030000000000}"

  Private Const sPic_Exit As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0080808000ffff0000bfbf00000000ff000000bf000000000000000000000000000000000000000000000000000000000000000000000000001111111111111111001111111111111111111111111111123400111111111111111111111111111234440011111111111111111111111112344444001111111111111111111111123444444400111111111111111111111234444444440011110000000000011112344444444444000011111111110111123444444444444011111111111101111234444444444440111111111111000002344444444444401111111111110222223444444444444011111111111102222234444444444440111111111111022222344444444444401111111111160222223440044444444011111111111562222234020444444440111111111115562222342104444444401161616666655562223442044444444011515155555555562234444444444440115151555555555562344444444444401151515555555555223444444444444011515155555555522234444444444440111111111115552222344444444444401111111111155222223444444444444011111111111502222234444444444440111111111111022222334444444444401111111111110222222233444444444011111111111102222222223344444440111111111111022222222222334444401111111111110222222222222233444011111111111102222222222222223340111111111111022222222222222222301111111111110000000000000000000011040000002701ffff030000000000}"

  Private Const sPic_MrQUARITIX As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal480 0100090000036a01000000004101000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040041010000410b2000cc00200020000000000020002000000000002800000020000000200000000100040000000000000000000000000000000000000000000000000000000000ffffff0000ffff00c0c0c0008080800000ff0000000080000000ff0000000000000000000000000000000000000000000000000000000000000000001111111111111111111111111111111111111111111111000001111111111111111111111441007777700144111112511111111111106777777760111111251111111111111067770777601111125111111111111440667000766044111251111151111111106666666660111155555111251111111066666666601111112511111251111440600000006044111251111111251111100111111100111112511111155551111111111111111111251111115511111111333333333411115111111122551111113333333334111111111111112255111133333333341111111011111111225511333333333411111100111111111121113333333334111110001111111111111113333333411111004011111111111100013333440000000440111111111111444413344444444444401111111111111141113311111111144011111111111111111333111111111140111111111111000013331000111111101111111111102222033302220111111111111111110211112030211120111111111111111011111112011111120111111111111110111101120111011201111111111111101111111201111112011111111111111011111112011111120111111111111111001111001011110011111111111111111100001111000001111111111111111111111111111111111111111111111111111111111111111111111111040000002701ffff030000000000}"

  ''' <summary>
  ''' Unlike the other pictures, pichgoal72 gives a display height of 72 twips against a width of
  ''' 480, so this one shows as a strip one twentieth of an inch tall.
  ''' </summary>
  Private Const sPic_Void As String = "{\pict\wmetafile8\picw847\pich847\picwgoal480\pichgoal72 0100090000038e00000000006500000000000400000003010800050000000b0200000000050000000c0220002000030000001e000400000007010400040000000701040065000000410b2000cc00200020000000000020002000000000002800000020000000200000000100010000000000000000000000000000000000000000000000000000000000ffffff00ffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffffff040000002701ffff030000000000}"

#Region "Variables"

  ''' <summary>
  ''' Declared without As, so the type comes from the literal: a String of eight characters, namely
  ''' colon, asterisk, space, period, apostrophe, semicolon, opening brace and vertical bar.
  ''' </summary>
  Private Const sFirstAllowedChars = ":* .';{|"

#End Region

''' <summary>
''' SC_CLOSE is the system-menu command ID of the window's Close item, and MF_BYCOMMAND (0) tells
''' DeleteMenu to read nPosition as such an ID rather than as a position.
''' </summary>
Private Const SC_CLOSE As Integer = &HF060
Private Const MF_BYCOMMAND As Integer = &H0

''' <summary>
''' 1033 is WM_USER (1024) plus 9, the progress-bar message that sets the bar colour through
''' SendMessage; with no As clause, the type comes from the literal (Integer).
''' </summary>
Private Const PBM_SETBARCOLOR = 1033
''' <summary>
''' Three distinct non-zero codes, so a field left at its default of 0 never matches any of them.
''' </summary>
Private Const PROG_BAR_COL_GREEN As Integer = 1
Private Const PROG_BAR_COL_RED As Integer = 2
Private Const PROG_BAR_COL_YELLOW As Integer = 3


''' <summary>
''' The flag word uses one hex nibble per group; bits 0 to 3 pick a part (PROG 1, DEFS 2, BOOT 4,
''' APDX 8), and PGM_FLG_MASK (&amp;HF) isolates them.
''' </summary>
Private Const PGM_FLG_MASK As Integer = &HF
Private Const PGM_FLG_PROG As Integer = &H1
Private Const PGM_FLG_DEFS As Integer = &H2
Private Const PGM_FLG_BOOT As Integer = &H4
Private Const PGM_FLG_APDX As Integer = &H8

''' <summary>
''' The step group repeats the same four bits shifted left by 8; for example, PGM_FLG_PRGDEFS is
''' PGM_FLG_DEFS × &amp;H100 = &amp;H200, and PGM_FLG_STEPMASK (&amp;HF00) picks out exactly those
''' four bits.
''' </summary>
Private Const PGM_FLG_STEPMASK As Integer = &HF00
Private Const PGM_FLG_PRGPROG As Integer = &H100
Private Const PGM_FLG_PRGDEFS As Integer = &H200
Private Const PGM_FLG_PRGBOOT As Integer = &H400
Private Const PGM_FLG_PRGAPDX As Integer = &H800

''' <summary>
''' The ACC group shifts the same pattern by 16, so DEFS 2 becomes &amp;H20000. The masks &amp;HF,
''' &amp;HF00 and &amp;HF0000 do not overlap, so one Integer carries all three groups: &amp;H20201
''' And &amp;HF gives 1, And &amp;HF00 gives &amp;H200, and And &amp;HF0000 gives &amp;H20000.
''' </summary>
Private Const PGM_FLG_ACCMASK As Integer = &HF0000
Private Const PGM_FLG_ACCPROG As Integer = &H10000
Private Const PGM_FLG_ACCDEFS As Integer = &H20000
Private Const PGM_FLG_ACCBOOT As Integer = &H40000
Private Const PGM_FLG_ACCAPDX As Integer = &H80000

Private schritt As Integer

Private InProgress As Boolean
Private CancelProgress As Boolean
Private RecognizeAll As Boolean
Private transmission As Integer
''' <summary>
''' port and baud each pair with a Def counterpart; parity and stop bits exist only as Def fields,
''' held as Integers.
''' </summary>
Private port As String
Private DefPort As String
Private baud As Integer
Private DefBaud As Integer
Private DefParity As Integer
Private DefStopbit As Integer
''' <summary>
''' These Strings start as Nothing; VB's &amp; operator treats Nothing as an empty string, so
''' joining them before they are set adds no characters.
''' </summary>
Private PrefixChars As String
Private PreCmd As String
Private PostCmd As String
Private StaAddr As String
Private PFindex As Integer

''' <summary>
''' Stays Nothing until assigned. A RegistryKey holds an OS handle that Close or Dispose releases,
''' and the components container does not own it.
''' </summary>
Private myRegKey As RegistryKey
Private LoadPath As String
Private SavePath As String
''' <summary>
''' This declares two String fields, sVerFile and sVerQUARITIX, in one statement.
''' </summary>
Private sVerFile, sVerQUARITIX As String
''' <summary>
''' LenBoot, LenProg, LenDefs and LenApdx share their suffixes with PGM_FLG_BOOT, PROG, DEFS and
''' APDX.
''' </summary>
Private LenFile As Integer
Private LenBoot As Integer
Private LenProg As Integer
Private LenDefs As Integer
Private LenApdx As Integer
Private FilePrgStart As Integer
Private FilePrgEnd As Integer
Private FileCRC As Integer
Private FileFlashBuildnum As Integer
Private FileBootBuildnum As Integer
''' <summary>
''' These version fields are Doubles like MAX_QUARITIX_DEF_Ver, so a value held here can be compared
''' numerically with that limit without conversion; sVerFile and sVerQUARITIX hold the text forms.
''' </summary>
Private LevQUARITIX As Double
Private VerFile As Double
Private VerQUARITIX As Double
Private VerMinBoot As Double
Private VerMinProg As Double
Private VerMinDefs As Double
Private VerMinApdx As Double
''' <summary>
''' A Char field's default is the character with code 0, which is what cFileCrypt holds until it is
''' set.
''' </summary>
Private cFileCrypt As Char
Private LastNum As String
Private PreMDCmd As String
Private PostMDCmd As String
Private elapsedTime As Integer
''' <summary>
''' Integer, the same type as the PGM_FLG_ constants; the highest mask, &amp;HF0000, fits well
''' within its range.
''' </summary>
Private ProgrammingFlags As Integer

''' <summary>
''' With bRevert 0, GetSystemMenu returns a handle to a changeable copy of the window menu; a
''' non-zero bRevert restores the default menu instead.
''' </summary>
Private Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As IntPtr, ByVal bRevert As Integer) As IntPtr
''' <summary>
''' Returns non-zero on success; removing SC_CLOSE with MF_BYCOMMAND also disables the title-bar
''' close button.
''' </summary>
Private Declare Function DeleteMenu Lib "user32" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
''' <summary>
''' After the window menu changes, DrawMenuBar makes the window repaint its menu bar.
''' </summary>
Private Declare Function DrawMenuBar Lib "user32" (ByVal hwnd As IntPtr) As Integer
''' <summary>
''' Binds to the ANSI entry point SendMessageA. For PBM_SETBARCOLOR, wParam is zero, lParam carries
''' the colour as a COLORREF, and the return value is the previous bar colour.
''' </summary>
Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

End Class
