''' <summary>
''' Tests the employee archive and its side files: standard hours, residual hours and attachments,
''' each saved per employee code. Every test works on its own copied data folder and rereads through
''' new Dipendenti instances, so the checks go through the files. One test writes an older
''' Dipendenti.xml with per-weekday hour columns. It checks that reading standard hours moves those
''' values into DipendentiOreStandard.xml and removes the columns from the archive.
''' </summary>
Public Class DipendentiTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    Private Function NuoviDipendenti() As Dipendenti
        Return New Dipendenti With {.ConfigurazioniSoftware = Configurazione}
    End Function

    ''' <summary>
    ''' Rows are added without saving. GetFreeNumber still sees the unsaved rows, so three calls
    ''' give the codes 1, 2 and 3, as the checks below rely on.
    ''' </summary>
    Private Sub Aggiungi(ByVal Dipendenti As Dipendenti, ByVal Cognome As String, ByVal Nome As String, Optional ByVal Contratto As String = Nothing)
        Dim Riga As DataRow = Dipendenti.dtArchivio.NewRow
        Riga("Codice") = Dipendenti.GetFreeNumber
        Riga("Cognome") = Cognome
        Riga("Nome") = Nome
        Riga("ContrattoDescrizione") = Contratto
        Riga("DataAssunzione") = #3/1/2020#
        Dipendenti.dtArchivio.Rows.Add(Riga)
    End Sub

    <Fact>
    Public Sub UnDipendenteAggiuntoSiRilegge()
        Dim Dipendenti As Dipendenti = NuoviDipendenti()
        Assert.Empty(Dipendenti.Load())
        Aggiungi(Dipendenti, "Rossi", "Mario", "Full")
        ' "FULL " differs from "Full" only in case and a trailing space, and
        ' GetContrattiDescrizioni is expected to list it once, as "Full".
        Aggiungi(Dipendenti, "D'Amico", "Anna", "FULL ")
        Aggiungi(Dipendenti, "Bianchi", "Luca", "Part")
        Dipendenti.SaveTable()

        Dim Riletti As Dipendenti = NuoviDipendenti()
        ' Sorting by surname puts D'Amico between Bianchi and Rossi, and NomeCompleto joins
        ' surname and name with a space.
        Assert.Equal({"Bianchi Luca", "D'Amico Anna", "Rossi Mario"}, Riletti.Load("Cognome").Select(Function(d) d.NomeCompleto))
        Assert.Equal(#3/1/2020#, Riletti.GetDipendente_ByID(2).DataAssunzione)
        ' The apostrophe in the surname must not break the lookup.
        Assert.Equal(2, Riletti.GetDipendente_ByCognomeNome("D'Amico", "Anna").Codice)
        ' A surname and name pair with no match returns an employee with Codice 0, not Nothing.
        Assert.Equal(0, Riletti.GetDipendente_ByCognomeNome("D'Amico", "Mario").Codice)
        Assert.Equal("Luca", NuoviDipendenti.GetDipendenteRow(3)("Nome"))
        Assert.Equal(1, NuoviDipendenti.GetDipendente_ByCognomeNome("Rossi", "Mario").Codice)
        Assert.Equal(4, Riletti.GetFreeNumber)
        Assert.Equal({"Full", "Part"}, Riletti.GetContrattiDescrizioni.Cast(Of String))
    End Sub

    <Fact>
    Public Sub IsAttivoTieneIncluseAssunzioneELicenziamento()
        Dim Dipendente As New DipendenteClass With {.DataAssunzione = #1/10/2026#, .DataLicenziamento = #1/20/2026#}
        Assert.False(Dipendente.IsAttivo(#1/9/2026#))
        Assert.True(Dipendente.IsAttivo(#1/10/2026#))
        ' Indexing the object with a date calls IsAttivo through the default property.
        Assert.True(Dipendente(#1/20/2026#))
        Assert.False(Dipendente(#1/21/2026#))
        Dipendente.DataLicenziamento = Date.MinValue
        Assert.True(Dipendente(#12/31/2030#))
        Dipendente.DataLicenziamento = Dipendente.DataAssunzione
        Assert.True(Dipendente(#1/10/2026#))
        Assert.False(Dipendente(#1/11/2026#))
    End Sub

    <Fact>
    Public Sub GliOrariStandardSiSalvanoPerDipendente()
        Dim Dipendenti As Dipendenti = NuoviDipendenti()
        Dipendenti.Load()
        ' The entries are saved out of day order. The reload below expects them sorted by Giorno,
        ' with day 1 first.
        Dipendenti.SaveOreStandard(1, New List(Of OrarioStandardClass) From {
            New OrarioStandardClass With {.Giorno = 2, .CodiceOrario = 0, .Ore = 4},
            New OrarioStandardClass With {.Giorno = 1, .CodiceOrario = 3, .CommessaCodice = 7, .Ore = 8, .Minuti = 15}})
        Dipendenti.SaveOreStandard(2, New List(Of OrarioStandardClass) From {New OrarioStandardClass With {.Giorno = 1, .Ore = 6}})

        Dim Ore As List(Of OrarioStandardClass) = NuoviDipendenti.LoadOreStandard(1)
        Assert.Equal({1, 2}, Ore.Select(Function(o) o.Giorno))
        Assert.Equal({7, 3, 8, 15}, {Ore(0).CommessaCodice, Ore(0).CodiceOrario, Ore(0).Ore, Ore(0).Minuti})
        ' Deleting employee 1's standard hours leaves employee 2's in place.
        Dipendenti.DeleteOreStandard(1)
        Assert.Empty(Dipendenti.LoadOreStandard(1))
        Assert.Equal(6, Dipendenti.LoadOreStandard(2).Single.Ore)
    End Sub

    <Fact>
    Public Sub LeOreOrdinarieDiUnArchivioVecchioPassanoAgliOrariStandard()
        ' The old layout has Codice as a Double and a pair of OreOrdinarie_N and MinutiOrdinari_N
        ' columns for each weekday 0 to 6.
        Dim Vecchio As New DataTable("Dipendenti")
        Vecchio.Columns.Add("Codice", GetType(Double))
        Vecchio.Columns.Add("Cognome", GetType(String))
        Vecchio.Columns.Add("Nome", GetType(String))
        For Giorno As Integer = 0 To 6
            Vecchio.Columns.Add("OreOrdinarie_" & Giorno, GetType(Integer))
            Vecchio.Columns.Add("MinutiOrdinari_" & Giorno, GetType(Integer))
        Next
        ' After the name come hour and minute pairs: day 0 is 0 h 0 min, day 1 is 8 h 30 min, day
        ' 2 is 0 h 45 min, and days 3 to 6 are left empty. Only days 1 and 2 are expected back, so
        ' the all-zero day 0 is dropped while 0 h 45 min is kept.
        Vecchio.Rows.Add(5, "Rossi", "Mario", 0, 0, 8, 30, 0, 45)
        ScriviTabella(Configurazione.PercorsoFilesDB & "Dipendenti.xml", Vecchio)

        ' LoadOreStandard is called on the old archive without a prior Load, and it triggers the
        ' move on its own.
        Dim Ore As List(Of OrarioStandardClass) = NuoviDipendenti.LoadOreStandard(5)
        Assert.Equal({1, 2}, Ore.Select(Function(o) o.Giorno))
        Assert.Equal({8, 30, 0, 45}, {Ore(0).Ore, Ore(0).Minuti, Ore(1).Ore, Ore(1).Minuti})
        Assert.True(IO.File.Exists(Configurazione.PercorsoFilesDB & "DipendentiOreStandard.xml"))
        Dim Riletti As Dipendenti = NuoviDipendenti()
        Assert.Equal("Rossi Mario", Riletti.Load().Single.NomeCompleto)
        ' After the move the employee is still there, but the weekday columns are gone from the
        ' reloaded table.
        Assert.False(Riletti.dtArchivio.Columns.Contains("OreOrdinarie_1"))
    End Sub

    <Fact>
    Public Sub GliOrariResiduiSiRileggonoOrdinatiPerDipendente()
        Dim Dipendenti As Dipendenti = NuoviDipendenti()
        ' Saved out of order. The reload sorts by DataA, so the entry ending on 15 Jan comes
        ' before the one ending on 31 Jan, although both start on 1 Jan.
        Dipendenti.SaveOrariResidui(1, New List(Of OrarioResiduoClass) From {
            New OrarioResiduoClass With {.DataDa = #2/1/2026#, .DataA = #2/28/2026#, .OrarioCodice = 3, .Ore = 2},
            New OrarioResiduoClass With {.DataDa = #1/1/2026#, .DataA = #1/31/2026#, .Giorni = 1.5},
            New OrarioResiduoClass With {.DataDa = #1/1/2026#, .DataA = #1/15/2026#, .Minuti = 20}})
        ' Employee 2's entry exists only to show that deleting employee 1's entries leaves it in
        ' place.
        Dipendenti.SaveOrariResidui(2, New List(Of OrarioResiduoClass) From {New OrarioResiduoClass With {.DataDa = #1/1/2025#}})

        Dim Residui As List(Of OrarioResiduoClass) = NuoviDipendenti.LoadOrariResidui(1)
        Assert.Equal({#1/15/2026#, #1/31/2026#, #2/28/2026#}, Residui.Select(Function(r) r.DataA))
        Assert.Equal(1.5, Residui(1).Giorni)
        ' OrarioCodice 3 is read back as the Double 3.0.
        Assert.Equal(3.0, Residui(2).OrarioCodice)
        Dipendenti.DeleteOrariResidui(1)
        Assert.Empty(Dipendenti.LoadOrariResidui(1))
        Assert.Single(Dipendenti.LoadOrariResidui(2))
    End Sub

    <Fact>
    Public Sub GliAllegatiSalvatiSostituisconoSoloQuelliDelDipendente()
        Dim Dipendenti As Dipendenti = NuoviDipendenti()
        Dipendenti.SaveAllegati(1, New List(Of AllegatoDipendenteClass) From {New AllegatoDipendenteClass With {.Descrizione = "Vecchio", .FileName = "a.pdf"}})
        Dipendenti.SaveAllegati(2, New List(Of AllegatoDipendenteClass) From {New AllegatoDipendenteClass With {.Descrizione = "Patente", .FileName = "b.pdf"}})
        ' The new list replaces only employee 1's attachments, and employee 2's "Patente" stays.
        Dipendenti.SaveAllegati(1, New List(Of AllegatoDipendenteClass) From {New AllegatoDipendenteClass With {.Descrizione = "Contratto", .FileName = "c.pdf"}})

        Assert.Equal("c.pdf", NuoviDipendenti.LoadAllegati(1).Single.FileName)
        Assert.Equal("Patente", Dipendenti.LoadAllegati(2).Single.Descrizione)
        Dipendenti.DeleteAllegati(1)
        Assert.Empty(Dipendenti.LoadAllegati(1))
        Assert.Single(Dipendenti.LoadAllegati(2))
    End Sub

End Class
