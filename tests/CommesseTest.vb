''' <summary>
''' Tests the job-order archive. The Configurazione field is set once per test class instance, which
''' xUnit creates for each test, so every test works on its own copied data folder. Rows go straight
''' into dtArchivio and are saved with SaveTable. The checks then go through new Commesse objects,
''' so they read what was written to disk rather than memory. The tests cover the reloaded list with
''' its default headquarters entry, the parsing of valid shift codes, the client list, per-order
''' attachments and the date rule of IsAttiva.
''' </summary>
Public Class CommesseTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    Private Function NuoveCommesse() As Commesse
        Return New Commesse With {.ConfigurazioniSoftware = Configurazione}
    End Function

    <Fact>
    Public Sub UnaCommessaAggiuntaSiRilegge()
        Dim Commesse As Commesse = NuoveCommesse()
        Commesse.Load()
        Dim Riga As DataRow = Commesse.dtArchivio.NewRow
        Riga("Codice") = Commesse.GetFreeNumber
        Riga("Descrizione") = "Cantiere Nord"
        Riga("Cliente") = "Alfa Srl"
        ' The empty item between the commas is dropped on reload: the assertion below expects
        ' exactly 3, 5 and 7.
        Riga("OrariValidi") = "3,5,,7"
        Riga("DataInizio") = #1/10/2026#
        Riga("DataFine") = #1/20/2026#
        Commesse.dtArchivio.Rows.Add(Riga)
        Commesse.SaveTable()

        Dim Rilette As Commesse = NuoveCommesse()
        Dim Lista As List(Of CommessaClass) = Rilette.Load(ShowSede:=True)
        ' With ShowSede the list starts with an entry of Codice 0, named "Sede Aziendale", ahead
        ' of the saved order with Codice 1.
        Assert.Equal({0, 1}, Lista.Select(Function(c) c.Codice))
        Assert.Equal("Sede Aziendale", Lista(0).Descrizione)
        Assert.Equal({3, 5, 7}, Lista(1).OrariValidi)
        Assert.Empty(Lista(1).DipendentiValidi)
        ' A third, fresh instance reads the row directly, which shows the client reached the file.
        Assert.Equal("Alfa Srl", NuoveCommesse.GetCommessaRow(1)("Cliente"))
        Assert.Equal("Cantiere Nord", Rilette.GetCommessa_ByCodice(1).Descrizione)
        ' DataFine is 20 Jan, so 25 Jan falls outside the active period.
        Assert.False(Rilette.GetCommessa_ByCodice(1).IsAttiva(#1/25/2026#))
        Assert.Equal({"Alfa Srl"}, Rilette.GetClienti.Cast(Of String))
    End Sub

    <Fact>
    Public Sub SenzaFileLaTabellaHaIlSuoTracciatoEICodiciNuoviSeguonoIlPiuAlto()
        Dim Commesse As Commesse = NuoveCommesse()
        ' With no archive file, Load returns an empty list and GetFreeNumber starts at 1.
        Assert.Empty(Commesse.Load())
        Assert.Equal(1, Commesse.GetFreeNumber)
        For Each Codice As Integer In {3, 7, 5}
            ' Rows.Add fills columns by position, so this relies on Codice, Descrizione and
            ' Cliente being the first three columns in that order.
            Commesse.dtArchivio.Rows.Add(Codice, "C" & Codice, If(Codice = 7, "ALFA ", "alfa"))
        Next
        Commesse.dtArchivio.Rows.Add(9, "C9", "beta")
        ' The codes 3, 7, 5 and 9 were added out of order, yet the result is 9 + 1 = 10, one above
        ' the highest code.
        Assert.Equal(10, Commesse.GetFreeNumber)
        ' "ALFA " and "alfa" differ only in case and a trailing space, and the test expects them
        ' to merge into the single entry "alfa".
        Assert.Equal({"alfa", "beta"}, Commesse.GetClienti.Cast(Of String))
        ' Load accepts a sort expression, here descending by description.
        Assert.Equal({"C9", "C7", "C5", "C3"}, Commesse.Load("Descrizione DESC").Select(Function(c) c.Descrizione))
    End Sub

    <Fact>
    Public Sub GliAllegatiSalvatiSostituisconoSoloQuelliDellaCommessa()
        Dim Commesse As Commesse = NuoveCommesse()
        Commesse.SaveAllegati(1, New List(Of AllegatoCommessaClass) From {New AllegatoCommessaClass With {.Descrizione = "Vecchio", .FileName = "a.pdf"}})
        Commesse.SaveAllegati(2, New List(Of AllegatoCommessaClass) From {New AllegatoCommessaClass With {.Descrizione = "Altra", .FileName = "b.pdf"}})
        ' Saving order 1 again replaces "Vecchio" with the two new attachments and leaves order 2
        ' alone.
        Commesse.SaveAllegati(1, New List(Of AllegatoCommessaClass) From {
            New AllegatoCommessaClass With {.Descrizione = "Contratto", .FileName = "c.pdf"},
            New AllegatoCommessaClass With {.Descrizione = "Offerta", .FileName = "d.pdf"}})

        Assert.Equal({"c.pdf", "d.pdf"}, NuoveCommesse.LoadAllegati(1).Select(Function(a) a.FileName))
        Assert.Equal("Altra", Commesse.LoadAllegati(2).Single.Descrizione)
        Commesse.DeleteAllegati(1)
        Assert.Empty(Commesse.LoadAllegati(1))
        Assert.Single(Commesse.LoadAllegati(2))
    End Sub

    <Fact>
    Public Sub IsAttivaTieneIncluseLeDateEApertoIlLatoNonImpostato()
        Dim Commessa As New CommessaClass With {.DataInizio = #1/10/2026#, .DataFine = #1/20/2026#}
        Assert.True(Commessa.IsAttiva(#1/15/2026#))
        Assert.True(Commessa.IsAttiva(#1/20/2026#))
        Assert.False(Commessa.IsAttiva(#1/25/2026#))
        Assert.False(Commessa.IsAttiva(#1/9/2026#))
        ' Nothing assigned to a Date gives Date.MinValue, which leaves the end of the period open.
        Commessa.DataFine = Nothing
        Assert.True(Commessa.IsAttiva(#12/31/2030#))
        ' With equal start and end dates the order is active on that one day only.
        Commessa.DataFine = Commessa.DataInizio
        Assert.True(Commessa.IsAttiva(#1/10/2026#))
        Assert.False(Commessa.IsAttiva(#1/11/2026#))
    End Sub

End Class
