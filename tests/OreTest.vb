''' <summary>
''' Covers the hour records, which SaveOneDay stores per day and Load reads over a date range.
''' Records land in one file per month inside a folder per year, so ranges crossing months and years
''' are read from several files. Load drops all-zero records by default and filters by employee or
''' time code. GetTotaliForDipendenteCommessa groups loaded records by time code, or by code,
''' employee and commessa when both are given, and optionally prices them with the CostiRicavi
''' rates.
''' </summary>
Public Class OreTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()
    ''' <summary>
    ''' Shared by every test and by the helpers below, so the data saved and loaded all go through
    ''' one configuration.
    ''' </summary>
    Private ReadOnly Ore As New Ore With {.ConfigurazioniSoftware = Configurazione}

    ''' <summary>
    ''' Splits the date into the day, month and year that SaveOneDay takes separately.
    ''' </summary>
    Private Sub Salva(ByVal Giorno As Date, ByVal ParamArray OreGiorno As OraClass())
        Ore.SaveOneDay(OreGiorno.ToList, Giorno.Day, Giorno.Month, Giorno.Year)
    End Sub

    Private Shared Function Ora(ByVal Dipendente As Integer, ByVal Commessa As Integer, ByVal CodiceOrario As Double, ByVal OreLavorate As Integer, Optional ByVal Minuti As Integer = 0, Optional ByVal Giorni As Double = 0) As OraClass
        Return New OraClass With {.Dipendente = Dipendente, .Commessa = Commessa, .CodiceOrario = CodiceOrario, .Ore = OreLavorate, .Minuti = Minuti, .Giorni = Giorni}
    End Function

    <Fact>
    Public Sub SalvareUnGiornoNeSostituisceLeOre()
        Salva(#1/15/2026#, Ora(1, 2, 0, 8), Ora(2, 2, 3, 2, 30))
        Salva(#1/16/2026#, Ora(1, 2, 0, 4))
        ' Saving 15 January again replaces that whole day, so employee 2's entry from the first
        ' save is gone and only 6 hours remain.
        Salva(#1/15/2026#, Ora(1, 2, 0, 6))

        Assert.True(IO.File.Exists(IO.Path.Combine(Configurazione.PercorsoFilesDB & "2026", "GestioneOrari 01.xml")))
        ' A new instance reads back only what was written to the month file.
        Dim Lette As List(Of OraClass) = New Ore With {.ConfigurazioniSoftware = Configurazione}.Load(#1/1/2026#, #1/31/2026#)
        Assert.Equal({15, 16}, Lette.Select(Function(o) o.Giorno))
        Assert.Equal({6, 4}, Lette.Select(Function(o) o.Ore))
        Assert.Equal({1, 2026}, {Lette(0).Mese, Lette(0).Anno})
    End Sub

    <Fact>
    Public Sub UnIntervalloAttraversaMesiEAnni()
        ' Each record's hours equal its day number, so the loaded values show which days fell
        ' inside the range.
        For Each Giorno As Date In {#11/14/2024#, #11/20/2024#, #6/15/2025#, #12/19/2025#, #12/20/2025#, #1/10/2026#, #1/11/2026#}
            Salva(Giorno, Ora(1, 0, 0, Giorno.Day))
        Next
        ' Both bounds are inclusive: 20 December and 10 January are read, 19 December and 11
        ' January are not.
        Assert.Equal({20, 10}, Ore.Load(#12/20/2025#, #1/10/2026#).Select(Function(o) o.Ore))
        Assert.Equal({20, 15, 19, 20, 10}, Ore.Load(#11/20/2024#, #1/10/2026#).Select(Function(o) o.Ore))
    End Sub

    <Fact>
    Public Sub LeOreSiFiltranoPerDipendenteOrarioEValore()
        ' Only the first record has hours; the others carry only minutes, only days, or nothing at
        ' all.
        Salva(#3/2/2026#, Ora(1, 0, 0, 8), Ora(1, 0, 3, 0), Ora(2, 0, 3, 0, 15), Ora(3, 0, 3, 0, 0, 0.5))
        ' Employee 1's all-zero record is dropped by default, while minutes or days alone are
        ' enough to keep a record.
        Assert.Equal({1, 2, 3}, Ore.Load(#3/1/2026#, #3/31/2026#).Select(Function(o) CInt(o.Dipendente)))
        Assert.Equal(4, Ore.Load(#3/1/2026#, #3/31/2026#, OnlyMoreThanZero:=False).Count)
        Assert.Equal({0.0, 3.0}, Ore.Load(#3/1/2026#, #3/31/2026#, False, Dipendente:=1).Select(Function(o) o.CodiceOrario))
        ' Employee 1's code-3 record is all zero, so only employees 2 and 3 match.
        Assert.Equal({2, 3}, Ore.Load(#3/1/2026#, #3/31/2026#, OrarioCodice:=3).Select(Function(o) CInt(o.Dipendente)))
    End Sub

    <Fact>
    Public Sub UnArchivioVecchioRiceveGiorniNoteECommessa()
        Dim Vecchio As New DataTable("Ore")
        Vecchio.Columns.Add("Dipendente", GetType(Double))
        Vecchio.Columns.Add("Giorno", GetType(Integer))
        Vecchio.Columns.Add("CodiceOrario", GetType(Double))
        Vecchio.Columns.Add("Ore", GetType(Integer))
        Vecchio.Columns.Add("Minuti", GetType(Integer))
        Vecchio.Rows.Add(1, 5, 0, 7, 10)
        IO.Directory.CreateDirectory(Configurazione.PercorsoFilesDB & "2024")
        ScriviTabella(IO.Path.Combine(Configurazione.PercorsoFilesDB & "2024", "GestioneOrari 04.xml"), Vecchio)

        Dim Letta As OraClass = Ore.Load(#4/1/2024#, #4/30/2024#).Single
        ' Commessa, missing from this old file, reads back as zero.
        Assert.Equal({0.0, 7, 10}, {Letta.Commessa, Letta.Ore, Letta.Minuti})
        Assert.Equal(0.0, Letta.Giorni)
        Assert.Empty(Letta.Note)
    End Sub

    ''' <summary>
    ''' Employee 1 has two code-3 rates: 20 cost and 30 revenue from 1 January for any commessa, and
    ''' 100 and 150 from 15 January for commessa 5 only.
    ''' </summary>
    Private Function OreConTariffe() As List(Of OraClass)
        Salva(#1/10/2026#, Ora(1, 5, 3, 2, 30), Ora(1, 6, 3, 1), Ora(2, 5, 3, 4), Ora(1, 5, 0, 3))
        Salva(#1/20/2026#, Ora(1, 5, 3, 0, 0, 1))
        Dim CostiRicavi As New CostiRicavi With {.ConfigurazioniSoftware = Configurazione}
        CostiRicavi.Save(New List(Of CostoRicavoClass) From {
            New CostoRicavoClass With {.DipendenteID = 1, .ID = 1, .DataDa = #1/1/2026#, .OrarioID = 3, .Costo = 20, .Ricavo = 30},
            New CostoRicavoClass With {.DipendenteID = 1, .ID = 2, .CommessaID = 5, .DataDa = #1/15/2026#, .OrarioID = 3, .Costo = 100, .Ricavo = 150}})
        Return Ore.Load(#1/1/2026#, #1/31/2026#)
    End Function

    <Fact>
    Public Sub ITotaliDiUnDipendentePortanoCostiERicavi()
        Dim Totali As Dictionary(Of String, OrariTotaliClass) = Ore.GetTotaliForDipendenteCommessa(OreConTariffe, Dipendente:=1, GetCostoRicavo:=True)
        Assert.Equal({"0", "3"}, Totali.Keys)
        With Totali("3")
            Assert.Equal({3, 30}, {.Ore, .Minuti})
            Assert.Equal(1.0, .Giorni)
            ' The 2h30 entry costs 2.5 × 20 and the one-hour entry 20, while the one-day entry of
            ' 20 January falls under the commessa-5 rate at 100.
            Assert.Equal(2.5 * 20 + 100 + 20, .Costo)
            Assert.Equal(2.5 * 30 + 150 + 30, .Ricavo)
        End With
        ' No rate exists for code 0, so its 3 hours cost nothing.
        Assert.Equal(0.0, Totali("0").Costo)
    End Sub

    <Fact>
    Public Sub ITotaliSiRaggruppanoPerCommessaODipendenteECommessaNelPeriodoENellOrario()
        Dim Lette As List(Of OraClass) = OreConTariffe()
        With Ore.GetTotaliForDipendenteCommessa(Lette, Commessa:=5, GetCostoRicavo:=True).Item("3")
            ' 2h30 plus employee 2's 4 hours; employee 2 has no rate, so only employee 1's entries
            ' add to the cost.
            Assert.Equal({6, 30}, {.Ore, .Minuti})
            Assert.Equal(2.5 * 20 + 100, .Costo)
        End With
        ' Without GetCostoRicavo the same group carries no cost.
        Assert.Equal(0.0, Ore.GetTotaliForDipendenteCommessa(Lette, Commessa:=5).Item("3").Costo)
        Dim Entrambi As Dictionary(Of String, OrariTotaliClass) = Ore.GetTotaliForDipendenteCommessa(Lette, 1, 5, #1/15/2026#, #1/31/2026#)
        Assert.Equal(1.0, Entrambi.Single.Value.Giorni)
        ' With both employee and commessa given, the key joins code, employee and commessa; only
        ' the 20 January entry is in range.
        Assert.Equal("3_1_5", Entrambi.Single.Key)
        Assert.Equal(3, Ore.GetTotaliForDipendenteCommessa(Lette, 1, 5, DataA:=#1/10/2026#, OrarioCodice:=0).Item("0_1_5").Ore)
    End Sub

End Class
