Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Resources

''' <summary>
''' Drives the program's main form the way a user does: a click in the log, the context menu, the
''' dialogs it opens. All of it runs on the one UI thread of UiThread.
''' </summary>
Public Module Harness
    Private ReadOnly Program As Assembly = GetType(GalneVia.QUARITIX_Main).Assembly
    Private ReadOnly Strings As New ResourceManager("GalneVia.QUARITIX_WUpStrings", Program)

    ''' <summary>A text of the program's strings, in the current UI culture.</summary>
    Public Function Str(ByVal name As String) As String
        Return Strings.GetString(name)
    End Function

    ''' <summary>The program's settings key.</summary>
    Public Function Settings(Optional ByVal writable As Boolean = False) As RegistryKey
        Return Registry.CurrentUser.OpenSubKey("Software\Ralralia GmbH\GalneVia", writable)
    End Function

    Public Sub ForgetSettings()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Ralralia GmbH", False)
    End Sub

    Public Function StartForm() As GalneVia.QUARITIX_Main
        Dim f As New GalneVia.QUARITIX_Main()
        f.Show()
        Pump(100)
        Return f
    End Function

    Public Function Log(ByVal f As Form) As String
        Return f.Controls("RichTextBox1").Text
    End Function

    Public Function MenuItem(ByVal f As Form, ByVal index As Integer) As ToolStripItem
        Return f.Controls("RichTextBox1").ContextMenuStrip.Items(index)
    End Function

    ''' <summary>A click in the log as Mono raises it, for either button; the left one runs the current step.</summary>
    Public Sub ClickLog(ByVal f As Form, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Dim onClick As MethodInfo = GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        onClick.Invoke(f.Controls("RichTextBox1"), {New MouseEventArgs(button, 1, 10, 10, 0)})
    End Sub

    ''' <summary>
    ''' Answers the modal dialogs that open from now on, one reply each, in their order.
    ''' </summary>
    Public Sub Answer(ParamArray replies As Action(Of Form)())
        Dim queue As New Queue(Of Action(Of Form))(replies)
        Dim seen As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each open As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form))
                                       If open.Modal AndAlso open.Visible AndAlso seen.Add(open) Then
                                           Dim reply As Action(Of Form) = queue.Dequeue()
                                           If queue.Count = 0 Then timer.Stop() : timer.Dispose()
                                           reply(open)
                                           Exit Sub
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>A reply that closes a message box (or any dialog) with the given result.</summary>
    Public Function Press(ByVal result As DialogResult) As Action(Of Form)
        Return Sub(d) d.DialogResult = result
    End Function

    ''' <summary>A reply that picks a file in Mono's file dialog, as a user types it and presses Open.</summary>
    Public Function ChooseFile(ByVal dialog As FileDialog, ByVal file As String) As Action(Of Form)
        Return Sub(d)
                   Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
                   Dim name As ComboBox = DirectCast(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dialog), ComboBox)
                   Dim open As Button = DirectCast(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(dialog), Button)
                   name.Text = file
                   open.PerformClick()
               End Sub
    End Function

    ''' <summary>A copy of a firmware sample of stubs/firmware in a folder of its own.</summary>
    Public Function Firmware(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim copy As String = Path.Combine(folder, name)
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(StandIn).Assembly.Location), "firmware", name), copy)
        Return copy
    End Function

    ''' <summary>
    ''' Runs the current step with a click and returns what it added to the log: the text after the
    ''' log's former end (the log is rewritten as a whole, so its length alone does not say).
    ''' </summary>
    Public Function NextStep(ByVal f As Form) As String
        Dim former As String = Log(f).TrimEnd()
        Dim anchor As String = former.Substring(Math.Max(0, former.Length - 30))
        ClickLog(f)
        If f.IsDisposed Then Return ""
        Dim now As String = Log(f)
        Dim at As Integer = If(anchor.Length = 0, -1, now.IndexOf(anchor, Math.Max(0, Math.Min(now.Length, former.Length) - anchor.Length - 100)))
        Return If(at < 0, now, now.Substring(at + anchor.Length))
    End Function

    ''' <summary>A choice in the context menu's item 0, which reads next, previous, remote, direct or abort.</summary>
    Public Sub ChooseStep(ByVal f As GalneVia.QUARITIX_Main, ByVal text As String)
        Dim handler As MethodInfo = GetType(GalneVia.QUARITIX_Main).GetMethod("SchrittÜberspringenToolStripMenuItem_Click", BindingFlags.Instance Or BindingFlags.NonPublic)
        handler.Invoke(f, {New ToolStripMenuItem(text), EventArgs.Empty})
    End Sub
End Module

''' <summary>
''' A station (or modem) stand-in of stubs/station on a serial port of its own, through socat. The
''' lines it receives are collected in Received.
''' </summary>
Public Class StandIn
    Implements IDisposable
    Private ReadOnly Socat As Process
    Private ReadOnly Lines As New List(Of String)
    Public ReadOnly Port As String

    Public Sub New(ByVal port As String, ParamArray args As String())
        Me.Port = port
        Dim exe As String = Path.Combine(Path.GetDirectoryName(GetType(StandIn).Assembly.Location), "station", "Station.exe")
        Dim info As New ProcessStartInfo("socat", "pty,link=" & port & ",raw,echo=0 ""EXEC:mono " & exe & " " & String.Join(" ", args) & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Socat = Process.Start(info)
        AddHandler Socat.ErrorDataReceived, Sub(s, e)
                                                If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data) : End SyncLock
                                            End Sub
        Socat.BeginErrorReadLine()
        Dim until As Date = Now.AddSeconds(10)
        While Not File.Exists(port) AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public ReadOnly Property Received As List(Of String)
        Get
            SyncLock Lines
                Return New List(Of String)(Lines)
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit(5000)
        ' A killed socat leaves its link behind, pointing at a pseudo-terminal that comes again.
        File.Delete(Port)
    End Sub
End Class
