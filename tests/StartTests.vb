<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub FirstStartShowsWelcomeAndCreatesSettings()
        ForgetSettings()
        Dim log As String = ""
        Dim width As Object = Nothing, height As Object = Nothing
        UiThread.Run(Sub()
                         Using f As New GalneVia.QUARITIX_Main()
                             f.Show()
                             ' Two hundred milliseconds of message pumping let the form write its
                             ' welcome text and first-start settings.
                             Pump(200)
                             log = f.Controls("RichTextBox1").Text
                             ' Read before closing: closing stores the window's own geometry.
                             Using key As RegistryKey = Settings()
                                 width = key.GetValue("Window Main W")
                                 height = key.GetValue("Window Main H")
                             End Using
                             f.Close()
                         End Using
                     End Sub)

        ' The first start shows the German texts, which are matched literally here rather than
        ' through Str.
        Assert.Contains("Willkommen", log)
        Assert.Contains("Schritt 1:", log)
        Assert.Contains("'Schnittstelle manuell konfigurieren'", log)
        Using key As RegistryKey = Settings()
            Assert.NotNull(key)
            ' The defaults are: port AUTO, 9600 baud and full detection on.
            Assert.Equal("AUTO", key.GetValue("Default_COM"))
            Assert.Equal(9600, key.GetValue("Default_Baud"))
            Assert.Equal(1, key.GetValue("RecognizeAllCOMs"))
        End Using
        ' The first start stores a 600 by 300 window. These values were read before closing could
        ' overwrite them.
        Assert.Equal(600, width)
        Assert.Equal(300, height)
    End Sub
End Class
