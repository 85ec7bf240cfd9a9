' A caller's part and no more: points the library at a data folder, adds an employee and a job
' order, records a day of hours with a rate, prints the totals and checks for a new release.
' Start: mono example/bin/Debug/net48/Esempio.exe FOLDER (with MONO_IOMAP=all)

Module Esempio

    ''' <summary>
    ''' The data folder must be given as the first argument. The trailing separator is appended
    ''' because the folder settings are joined directly with file names.
    ''' </summary>
    Sub Main(ByVal Argomenti As String())
        Dim Cartella As String = IO.Path.GetFullPath(Argomenti(0)) & IO.Path.DirectorySeparatorChar
        ' A new data folder starts from the archives shipped with the library.
        If Not IO.Directory.Exists(Cartella) Then
            ' CreateDirectory also creates any missing parent, so this one call makes both the
            ' data folder and its CostiRicavi subfolder.
            IO.Directory.CreateDirectory(Cartella & "CostiRicavi")
            ' The archives are copied from an Archivi folder next to the running program. This
            ' happens only when the data folder did not exist, so existing data is never
            ' overwritten.
            For Each Archivio As String In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Archivi"))
                IO.File.Copy(Archivio, Cartella & IO.Path.GetFileName(Archivio))
            Next
        End If

        Dim Configurazione As New Configurazioni.ConfigurazioniSoftware With {.PercorsoFilesDB = Cartella, .PercorsoFilesXML = Cartella,
            .PercorsoFilesCostiRicavi = Cartella & "CostiRicavi" & IO.Path.DirectorySeparatorChar}
        Dim Lingue As New Lingue With {.ConfigurazioniSoftware = Configurazione}
        ' Lingue receives the configuration before LoadDescrizioni runs, and the texts it returns
        ' are stored back into that same configuration.
        Configurazione.DescrizioniInLingua = Lingue.LoadDescrizioni

        Dim Dipendenti As New Dipendenti With {.ConfigurazioniSoftware = Configurazione}
        Dipendenti.Load()
        Dim Dipendente As DipendenteClass = Dipendenti.GetDipendente_ByCognomeNome("Rossi", "Mario")
        ' A Codice of 0 means no employee matched, the same result DipendentiTest expects for an
        ' unknown name.
        If Dipendente.Codice = 0 Then
            Dim Riga As DataRow = Dipendenti.dtArchivio.NewRow
            ' GetFreeNumber gives one above the highest code in the table: 1 on an empty archive.
            Riga("Codice") = Dipendenti.GetFreeNumber
            Riga("Cognome") = "Rossi"
            Riga("Nome") = "Mario"
            Dipendenti.dtArchivio.Rows.Add(Riga)
            Dipendenti.SaveTable()
            ' The lookup is repeated after saving so that Dipendente holds the new row's code
            ' instead of the empty result.
            Dipendente = Dipendenti.GetDipendente_ByCognomeNome("Rossi", "Mario")
            Console.WriteLine("Employee added: " & Dipendente.Codice & " " & Dipendente.NomeCompleto)
        Else
            Console.WriteLine("Employee found: " & Dipendente.Codice & " " & Dipendente.NomeCompleto)
        End If

        Dim Commesse As New Commesse With {.ConfigurazioniSoftware = Configurazione}
        ' With ShowSede the list also holds the headquarters entry with Codice 0. Find returns
        ' Nothing when no description matches.
        Dim Commessa As CommessaClass = Commesse.Load(ShowSede:=True).Find(Function(c) c.Descrizione = "Cantiere Nord")
        If Commessa Is Nothing Then
            Dim Riga As DataRow = Commesse.dtArchivio.NewRow
            Riga("Codice") = Commesse.GetFreeNumber
            Riga("Descrizione") = "Cantiere Nord"
            Riga("Cliente") = "Alfa Srl"
            Commesse.dtArchivio.Rows.Add(Riga)
            Commesse.SaveTable()
            Commessa = Commesse.GetCommessa_ByCodice(CInt(Riga("Codice")))
            Console.WriteLine("Job order added: " & Commessa.Codice & " " & Commessa.Descrizione)
        Else
            Console.WriteLine("Job order found: " & Commessa.Codice & " " & Commessa.Descrizione)
        End If

        Dim Oggi As Date = Date.Today
        Dim Ore As New Ore With {.ConfigurazioniSoftware = Configurazione}
        ' Hours and minutes are passed separately, here 8 h 30 min, and the date is split into
        ' day, month and year.
        Ore.SaveOneDay(New List(Of OraClass) From {New OraClass With {.Dipendente = Dipendente.Codice, .Commessa = Commessa.Codice, .Ore = 8, .Minuti = 30}}, Oggi.Day, Oggi.Month, Oggi.Year)

        Dim CostiRicavi As New CostiRicavi With {.ConfigurazioniSoftware = Configurazione}
        ' A rate is added only when the employee has none, so running the program again adds no
        ' second rate. It starts on 1 Jan of the current year, so it covers today.
        If CostiRicavi.GetCostiRicavi_ForDipendente(Dipendente.Codice).Count = 0 Then
            CostiRicavi.Save(New List(Of CostoRicavoClass) From {New CostoRicavoClass With {.DipendenteID = Dipendente.Codice,
                .ID = CostiRicavi.FindFreeCode(Dipendente.Codice), .DataDa = New Date(Oggi.Year, 1, 1), .Costo = 20, .Ricavo = 32}})
            Console.WriteLine("Rate added: cost 20, revenue 32 an hour")
        End If

        ' Load(Oggi, Oggi) reads only today's hours. The totals for this employee and job order
        ' come back as dictionary values, one for each shift code.
        For Each Totale As OrariTotaliClass In Ore.GetTotaliForDipendenteCommessa(Ore.Load(Oggi, Oggi), Dipendente.Codice, Commessa.Codice, GetCostoRicavo:=True).Values
            Console.WriteLine(String.Format("{0:d}, shift {1}: {2} h {3} min, cost {4:0.00}, revenue {5:0.00}", Oggi, Totale.CodiceOrario, Totale.Ore, Totale.Minuti, Totale.Costo, Totale.Ricavo))
        Next

        Dim Aggiornamenti As New SoftwareUpdate With {.ConfigurazioniSoftware = Configurazione}
        ' SitoClass.WebUrl defaults to localhost:8089, where SitoAggiornamenti listens when
        ' started with that port.
        Console.WriteLine("New release downloaded: " & Aggiornamenti.CheckForNewUpdates())
    End Sub

End Module
