Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The culture on the command line. Command() is the process's own, so each language runs
''' in a process of its own: this test assembly started with the culture name, which shows the
''' main form as the program does and prints its title and log.
''' </summary>
Public Module LanguageProbe
    <STAThread>
    Public Sub Main()
        Using f As New GalneVia.QUARITIX_Main()
            f.Show()
            Application.DoEvents()
            Console.WriteLine(f.Text)
            Console.WriteLine(f.Controls("RichTextBox1").Text)
            Console.WriteLine(f.VollständigeAutoerkennungToolStripMenuItem.Text)
        End Using
    End Sub
End Module

Public Class LanguageTests
    Private Shared Function StartedWith(ByVal culture As String) As String
        Dim info As New ProcessStartInfo("mono", """" & GetType(LanguageTests).Assembly.Location & """ " & culture)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        ' A settings store of its own, so that no other process writes it meanwhile.
        info.EnvironmentVariables("HOME") = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Using p As Process = Process.Start(info)
            Dim errors As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output & errors.Result
        End Using
    End Function

    <Fact>
    Public Sub CommandLineCultureChoosesTheLanguage()
        Dim english As String = StartedWith("en-GB")
        Assert.Contains("Welcome to the firmware update", english)
        Assert.Contains("en-GB)", english)
        Assert.Contains("'Configure the port by hand'", english)
        Assert.Contains("Full auto-detection", english)
        Dim french As String = StartedWith("fr-FR")
        Assert.Contains("Bienvenue", french)
        Assert.Contains("fr-FR)", french)
        Assert.Contains("Détection automatique complète", french)
        Dim german As String = StartedWith("de-DE")
        Assert.Contains("Willkommen", german)
        Assert.Contains("de-DE)", german)
    End Sub
End Class
