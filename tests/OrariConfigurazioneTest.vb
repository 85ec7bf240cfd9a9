''' <summary>
''' Exercises the archive of working-time types, which each OrariConfigurazione instance reads from
''' its file and writes back with SaveTable. Rows are added or edited on dtArchivio, saved, then
''' read through a fresh instance, so every check runs against what reached disk. Load's order comes
''' from CurrentOptions.OrariOrdineVisualizza unless a sort is passed, and OnlyWithResiduo filters
''' it. An archive written with fewer columns is read back with the flag columns added as Boolean
''' and code zero marked as the default.
''' </summary>
Public Class OrariConfigurazioneTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    Private Function NuoviOrari() As OrariConfigurazione
        Return New OrariConfigurazione With {.ConfigurazioniSoftware = Configurazione}
    End Function

    <Fact>
    Public Sub UnTipoDiOrarioAggiuntoEModificatoSiRilegge()
        Dim Orari As OrariConfigurazione = NuoviOrari()
        ' Before any row is added, the archive holds exactly one type, and it is the default one.
        Assert.True(Orari.Load.Single.HasDefault)
        Dim Riga As DataRow = Orari.dtArchivio.NewRow
        Riga("Codice") = Orari.GetFreeNumber
        Riga("Descrizione") = "Straordinario"
        Riga("HasDefault") = False
        Riga("DefinisciGiorni") = False
        Riga("HasResiduo") = False
        Orari.dtArchivio.Rows.Add(Riga)
        Orari.SaveTable()
        ' A separate instance is used so the edit applies to the saved row, which the free number
        ' shows got code 1.
        Dim Modificati As OrariConfigurazione = NuoviOrari()
        Modificati.GetOrarioConfiguraRow(1)("HasResiduo") = True
        Modificati.SaveTable()

        Dim Riletti As OrariConfigurazione = NuoviOrari()
        Assert.Equal("Straordinario", Riletti.GetOrarioConfigura_ByID(1).Descrizione)
        ' With codes 0 and 1 taken, the next free number is 2.
        Assert.Equal(2, Riletti.GetFreeNumber)
        Assert.Equal(1.0, Riletti.Load(OnlyWithResiduo:=True).Single.Codice)
        ' Load with no argument follows this option; passing "Codice" below overrides it, putting
        ' code 0 ("Ordinario") first.
        Configurazione.CurrentOptions.OrariOrdineVisualizza = "Descrizione DESC"
        Assert.Equal({"Straordinario", "Ordinario"}, Riletti.Load.Select(Function(o) o.Descrizione))
        Assert.Equal({"Ordinario", "Straordinario"}, Riletti.Load("Codice").Select(Function(o) o.Descrizione))
    End Sub

    <Fact>
    Public Sub UnArchivioVecchioRiceveIFlagEIlPredefinitoECodiceZero()
        ' Only code, description and colour columns are written, so none of the flags exist in the
        ' file.
        Dim Vecchio As New DataTable("OrariConfigura")
        Vecchio.Columns.Add("Codice", GetType(Double))
        Vecchio.Columns.Add("Descrizione", GetType(String))
        Vecchio.Columns.Add("ColoreSfondo", GetType(String))
        Vecchio.Columns.Add("ColoreTesto", GetType(String))
        Vecchio.Rows.Add(0, "Ordinario")
        Vecchio.Rows.Add(4, "Notturno")
        ScriviTabella(NuoviOrari.FileArchivio, Vecchio)

        Dim Orari As List(Of OrarioConfigurazioneClass) = NuoviOrari.Load("Codice")
        Assert.Equal({True, False}, Orari.Select(Function(o) o.HasDefault))
        Assert.DoesNotContain(Orari, Function(o) o.HasGiorniDefinition OrElse o.HasResiduo)
        Dim Scritto As New DataSet
        Scritto.ReadXml(NuoviOrari.FileArchivio)
        ' Reading the raw file proves the upgrade was saved, not just applied in memory.
        Assert.Equal(GetType(Boolean), Scritto.Tables(0).Columns("HasResiduo").DataType)
        Assert.Equal(True, Scritto.Tables(0).Rows(0)("HasDefault"))
    End Sub

End Class
