''' <summary>
''' Checks that the language list loads in file order from Lingue.xml in the configuration's XML
''' folder, and that text lookups follow the user's language even when its case differs from the
''' list. An unrecognised language such as DEUTSCH yields the Italian text, and deleting the file
''' leaves both results empty.
''' </summary>
Public Class LingueTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    <Fact>
    Public Sub LeLingueEITestiDellaLinguaDellUtente()
        Dim Lingue As New Lingue With {.ConfigurazioniSoftware = Configurazione}
        Assert.Equal({"ITALIANO", "ENGLISH"}, Lingue.Load.Select(Function(l) l.Descrizione))
        Assert.Equal(2, Lingue.Load(1).ID)
        Configurazione.CurrentOptions.LinguaUtente = "English"
        Assert.Equal("Head office", Lingue.LoadDescrizioni(791))
        Configurazione.CurrentOptions.LinguaUtente = "DEUTSCH"
        Assert.Equal("Sede Aziendale", Lingue.LoadDescrizioni(791))
    End Sub

    <Fact>
    Public Sub SenzaFileLeLingueEITestiSonoVuoti()
        IO.File.Delete(Configurazione.PercorsoFilesXML & "Lingue.xml")
        Dim Lingue As New Lingue With {.ConfigurazioniSoftware = Configurazione}
        Assert.Empty(Lingue.Load)
        Assert.Empty(Lingue.LoadDescrizioni)
    End Sub

End Class
