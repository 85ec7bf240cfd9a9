''' <summary>
''' Tests the hourly cost and revenue rates kept per employee. Tariffa builds a rate for employee 42
''' on shift 3 whose revenue is twice the cost. A CommessaID of -1 marks a rate not bound to a job
''' order, as the lookups below expect. The tests cover the per-employee file, ordering and
''' replacement on save, deletion, and how GetCostoRicavo_ForDate picks a rate by job order and
''' start date.
''' </summary>
Public Class CostiRicaviTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    Private Function NuoviCostiRicavi() As CostiRicavi
        Return New CostiRicavi With {.ConfigurazioniSoftware = Configurazione}
    End Function

    Private Function Tariffa(ByVal ID As Integer, ByVal CommessaID As Integer, ByVal DataDa As Date, ByVal Costo As Double) As CostoRicavoClass
        Return New CostoRicavoClass With {.DipendenteID = 42, .ID = ID, .CommessaID = CommessaID, .DataDa = DataDa, .OrarioID = 3, .Costo = Costo, .Ricavo = Costo * 2}
    End Function

    <Fact>
    Public Sub LeTariffeSiSalvanoSostituisconoEdEliminano()
        Dim CostiRicavi As CostiRicavi = NuoviCostiRicavi()
        CostiRicavi.Save(New List(Of CostoRicavoClass) From {Tariffa(1, -1, #1/1/2026#, 20), Tariffa(2, 5, #1/10/2026#, 25), Tariffa(3, 5, #1/20/2026#, 30)})
        ' The file name is the employee ID padded to five digits: 42 gives 00042.xml.
        Assert.True(IO.File.Exists(Configurazione.PercorsoFilesCostiRicavi & "00042.xml"))

        Dim Rilette As CostiRicavi = NuoviCostiRicavi()
        Rilette.LoadAllCostiRicaviDipendenti()
        ' The IDs 1 to 3 are in use, so the next free one is 4.
        Assert.Equal(4, Rilette.FindFreeCode(42))
        Dim Lista As List(Of CostoRicavoClass) = Rilette.GetCostiRicavi_ForDipendente(42)
        ' The rates come back newest first, by ID 3, 2, 1.
        Assert.Equal({3, 2, 1}, Lista.Select(Function(c) c.ID))
        Lista(0).Costo = 31
        ' Elimina makes Save drop the rate, so only the costs 31 and 20 remain.
        Lista(1).Elimina = True
        Rilette.Save(Lista)
        Assert.Equal({31.0, 20.0}, NuoviCostiRicavi.GetCostiRicavi_ForDipendente(42).Select(Function(c) c.Costo))
        Rilette.Save(New List(Of CostoRicavoClass) From {Tariffa(0, -1, #2/1/2026#, 40)})
        ' A fourth rate is saved first, so the deletion must remove every rate and then the file
        ' itself.
        Rilette.DeleteForDipendente(42)
        Assert.Empty(Rilette.GetCostiRicavi_ForDipendente(42))
        Assert.Empty(IO.Directory.GetFiles(Configurazione.PercorsoFilesCostiRicavi))
    End Sub

    <Fact>
    Public Sub UnoStessoIDSiSostituisceInOgniDipendente()
        Dim Altra As CostoRicavoClass = Tariffa(1, -1, #1/1/2026#, 50)
        Altra.DipendenteID = 7
        NuoviCostiRicavi.Save(New List(Of CostoRicavoClass) From {Tariffa(1, -1, #1/1/2026#, 20), Altra})
        Dim CostiRicavi As CostiRicavi = NuoviCostiRicavi()
        Dim Modificate As List(Of CostoRicavoClass) = CostiRicavi.GetCostiRicavi_ForDipendente(42)
        Modificate.AddRange(CostiRicavi.GetCostiRicavi_ForDipendente(7))
        ' Both employees hold a rate with ID 1. Employee 7 must keep its own cost of 50 instead of
        ' taking the rate of employee 42.
        CostiRicavi.Save(Modificate)
        Assert.Equal({50.0}, NuoviCostiRicavi.GetCostiRicavi_ForDipendente(7).Select(Function(c) c.Costo))
    End Sub

    <Fact>
    Public Sub LaTariffaDellaCommessaPrevaleSullaGeneraleEValeLUltimaIniziata()
        Dim CostiRicavi As CostiRicavi = NuoviCostiRicavi()
        CostiRicavi.Save(New List(Of CostoRicavoClass) From {Tariffa(1, -1, #1/1/2026#, 20), Tariffa(2, 5, #1/10/2026#, 25), Tariffa(3, 5, #1/20/2026#, 30), Tariffa(4, -1, #1/12/2026#, 22)})
        ' On 15 Jan the job-order rate from 10 Jan (25) wins over the general rate of 22, even
        ' though that one started later, on 12 Jan.
        Assert.Equal(25.0, CostiRicavi.GetCostoRicavo_ForDate(42, 3, #1/15/2026#, 5).Costo)
        ' The start date is inclusive: rate 3 begins on 20 Jan and applies that day.
        Assert.Equal(30.0, CostiRicavi.GetCostoRicavo_ForDate(42, 3, #1/20/2026#, 5).Costo)
        ' No job-order rate has started by 5 Jan, so the general rate from 1 Jan (20) applies.
        Assert.Equal(20.0, CostiRicavi.GetCostoRicavo_ForDate(42, 3, #1/5/2026#, 5).Costo)
        ' Job order 7 has no rate of its own. The latest general rate to start is the one from 12
        ' Jan, whose revenue is 22 × 2 = 44.
        Assert.Equal(44.0, CostiRicavi.GetCostoRicavo_ForDate(42, 3, #1/25/2026#, 7).Ricavo)
        ' A date before every rate yields an empty rate with cost 0.
        Assert.Equal(0.0, CostiRicavi.GetCostoRicavo_ForDate(42, 3, #12/31/2025#, 5).Costo)
        ' Shift 4 has no rate, so the cost is 0.
        Assert.Equal(0.0, CostiRicavi.GetCostoRicavo_ForDate(42, 4, #1/15/2026#, 5).Costo)
    End Sub

End Class
