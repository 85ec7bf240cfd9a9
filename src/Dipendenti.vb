Public Class Dipendenti
    ''' <summary>
    ''' Must be assigned before any other member is used, since every file path is built by joining
    ''' its PercorsoFilesDB directly to a file name, and the hours migration walks its collGiorni.
    ''' No separator is inserted in the join, so PercorsoFilesDB needs to end with one.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    ''' <summary>
    ''' Used only for the existence checks that decide between reading a file and building an empty
    ''' table.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

#Region "Lista Dipendenti"
    ''' <summary>
    ''' FileArchivio joins this name to PercorsoFilesDB. SaveTable and the hours migration both
    ''' write the employee table to that path.
    ''' </summary>
    Private ReadOnly NomeXml As String = "Dipendenti.xml"
    Public ReadOnly Property FileArchivio() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property
    Private ReadOnly Property NomeFileDipendentiAllegati() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiAllegati.xml"
        End Get
    End Property

    ''' <summary>
    ''' The in-memory employee table that every lookup reads. It starts as an empty table, not
    ''' Nothing. So every lookup fills it on first use through its row-count test. LoadTable
    ''' replaces it with a new table, so references taken before a reload keep pointing at the old
    ''' one.
    ''' </summary>
    Private _dtArchivio As New DataTable
    Public Property dtArchivio() As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(ByVal value As DataTable)
            _dtArchivio = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the employee file with its schema into dtArchivio, then adds any column an older file
    ''' lacks, so readers can index every column without testing for it first. When the file is
    ''' missing, dtArchivio is left as it was.
    ''' </summary>
    Private Sub LoadTable()
        Dim ds As New DataSet

        If Me.FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) = True Then


            With ds
                .ReadXml(Me.FileArchivio)
                ' The file holds the single table that SaveTable wrote, so the first table is the
                ' employee table.
                Me.dtArchivio = .Tables(0)
            End With

            'Campi aggiunti su versioni successive
            If Me.dtArchivio.Columns.Contains("Foto") = False Then
                Me.dtArchivio.Columns.Add("Foto", GetType(String))
            End If
            ' DataLicenziamento is added together with DataAssunzione, and only when
            ' DataAssunzione is absent. ContrattoNote is handled the same way with
            ' ContrattoDescrizione.
            If Me.dtArchivio.Columns.Contains("DataAssunzione") = False Then
                Me.dtArchivio.Columns.Add("DataAssunzione", GetType(Date))
                Me.dtArchivio.Columns.Add("DataLicenziamento", GetType(Date))
            End If
            If Me.dtArchivio.Columns.Contains("ContrattoDescrizione") = False Then
                Me.dtArchivio.Columns.Add("ContrattoDescrizione", GetType(String))
                Me.dtArchivio.Columns.Add("ContrattoNote", GetType(String))
            End If
            If Me.dtArchivio.Columns.Contains("DataNascita") = False Then
                Me.dtArchivio.Columns.Add("DataNascita", GetType(Date))
            End If
            If Me.dtArchivio.Columns.Contains("TipoAssunzione") = False Then
                Me.dtArchivio.Columns.Add("TipoAssunzione", GetType(Integer)) 'I-A-P
            End If
            If Me.dtArchivio.Columns.Contains("Matricola") = False Then
                Me.dtArchivio.Columns.Add("Matricola", GetType(String))
            End If
            If Me.dtArchivio.Columns.Contains("Livello") = False Then
                Me.dtArchivio.Columns.Add("Livello", GetType(String))
            End If
            If Me.dtArchivio.Columns.Contains("Qualifica") = False Then
                Me.dtArchivio.Columns.Add("Qualifica", GetType(String))
            End If
            If Me.dtArchivio.Columns.Contains("AutorizzazioneSubAppalto") = False Then
                Me.dtArchivio.Columns.Add("AutorizzazioneSubAppalto", GetType(String))
            End If
            If Me.dtArchivio.Columns.Contains("GeneralitaCommittente") = False Then
                Me.dtArchivio.Columns.Add("GeneralitaCommittente", GetType(String))
            End If

            ' Clearing detaches dtArchivio from this DataSet. A DataTable can belong to only one
            ' DataSet at a time, and SaveTable later adds it to a new one.
            ds.Tables.Clear()
            ds.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns one DipendenteClass per current row, sorted by OrderBy, which is a DataView sort
    ''' expression such as "Cognome, Nome". With no file, the list is empty. Only the fields listed
    ''' below are copied into each object.
    ''' </summary>
    Public Function Load(Optional ByVal OrderBy As String = "") As System.Collections.Generic.List(Of DipendenteClass)
        Dim v As DataView
        Dim d As DipendenteClass
        Dim r As DataRowView

        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then
            LoadTable()
        End If


        Dim ListaDipendenti As New System.Collections.Generic.List(Of DipendenteClass)
        If dtArchivio.Rows.Count > 0 Then
            ' An empty sort string falls back to Codice ascending.
            If OrderBy.Length = 0 Then OrderBy = "Codice"
            v = New DataView(dtArchivio, String.Empty, OrderBy, DataViewRowState.CurrentRows)

            With v
                For Each r In v

                    d = New DipendenteClass
                    ' Codice is copied without a null test, so every row is expected to carry one.
                    d.Codice = r.Item("Codice")
                    ' A null column leaves the matching DipendenteClass property at its own
                    ' default.
                    If r.Item("Cognome") IsNot DBNull.Value Then d.Cognome = r.Item("Cognome").ToString
                    If r.Item("Nome") IsNot DBNull.Value Then d.Nome = r.Item("Nome").ToString
                    If r.Item("DataAssunzione") IsNot DBNull.Value Then d.DataAssunzione = r.Item("DataAssunzione")
                    If r.Item("DataLicenziamento") IsNot DBNull.Value Then d.DataLicenziamento = r.Item("DataLicenziamento")
                    If r.Item("DataNascita") IsNot DBNull.Value Then d.DataNascita = r.Item("DataNascita")
                    If r.Item("TipoAssunzione") IsNot DBNull.Value Then d.TipoAssunzione = r.Item("TipoAssunzione")
                    If r.Item("Matricola") IsNot DBNull.Value Then d.Matricola = r.Item("Matricola").ToString
                    If r.Item("Livello") IsNot DBNull.Value Then d.Livello = r.Item("Livello").ToString
                    If r.Item("Qualifica") IsNot DBNull.Value Then d.Qualifica = r.Item("Qualifica").ToString
                    If r.Item("AutorizzazioneSubAppalto") IsNot DBNull.Value Then d.AutorizzazioneSubAppalto = r.Item("AutorizzazioneSubAppalto").ToString
                    If r.Item("GeneralitaCommittente") IsNot DBNull.Value Then d.GeneralitaCommittente = r.Item("GeneralitaCommittente").ToString

                    ListaDipendenti.Add(d)

                Next

            End With
            v.Dispose()
        End If

        Return ListaDipendenti
    End Function

    ''' <summary>
    ''' Returns the live row inside dtArchivio, not a copy. Edits to it change the shared table and
    ''' are written to disk by SaveTable. Returns Nothing when no current row has that Codice.
    ''' </summary>
    Public Function GetDipendenteRow(ByVal CodiceDipendente As Integer) As DataRow
        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then Me.LoadTable()

        Dim v As New DataView(dtArchivio, "Codice = " & CodiceDipendente.ToString, String.Empty, DataViewRowState.CurrentRows)
        With v
            If v.Count > 0 Then Return v.Item(0).Row
        End With
        v.Dispose()

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the whole of dtArchivio with its schema. This way Date and Integer columns come back
    ''' typed on the next ReadXml rather than being inferred from the XML text. Clearing afterwards
    ''' releases the table for the next save or load.
    ''' </summary>
    Public Sub SaveTable()
        Dim ds As New DataSet

        With ds
            .Tables.Add(dtArchivio)
            .WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With

    End Sub


    ''' <summary>
    ''' Always returns a new object, never Nothing. An unmatched ID yields an object holding only
    ''' defaults, so callers must check its fields. Unlike Load, this also copies Foto.
    ''' </summary>
    Public Function GetDipendente_ByID(ByVal ID As Integer) As DipendenteClass

        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then
            LoadTable()
        End If

        Dim dip As New DipendenteClass
        Dim v As DataView

        ' The filter is a numeric comparison, e.g. ID 12 gives "Codice = 12". If several rows
        ' match, only the first is used.
        v = New DataView(dtArchivio, "Codice = " & ID, String.Empty, DataViewRowState.CurrentRows)
        With v
            If v.Count > 0 Then
                With dip
                    .Codice = v(0).Item("Codice")
                    If v.Item(0).Item("Cognome") IsNot DBNull.Value Then dip.Cognome = v.Item(0).Item("Cognome").ToString
                    If v.Item(0).Item("Nome") IsNot DBNull.Value Then dip.Nome = v.Item(0).Item("Nome").ToString

                    'Campi aggiunti su versioni successive
                    If v.Item(0).Item("Foto") IsNot DBNull.Value Then dip.Foto = v.Item(0).Item("Foto").ToString
                    If v.Item(0).Item("DataAssunzione") IsNot DBNull.Value Then dip.DataAssunzione = v.Item(0).Item("DataAssunzione")
                    If v.Item(0).Item("DataLicenziamento") IsNot DBNull.Value Then dip.DataLicenziamento = v.Item(0).Item("DataLicenziamento")
                    If v.Item(0).Item("DataNascita") IsNot DBNull.Value Then dip.DataNascita = v.Item(0).Item("DataNascita")
                    If v.Item(0).Item("TipoAssunzione") IsNot DBNull.Value Then dip.TipoAssunzione = v.Item(0).Item("TipoAssunzione")
                    If v.Item(0).Item("Matricola") IsNot DBNull.Value Then dip.Matricola = v.Item(0).Item("Matricola").ToString
                    If v.Item(0).Item("Livello") IsNot DBNull.Value Then dip.Livello = v.Item(0).Item("Livello").ToString
                    If v.Item(0).Item("Qualifica") IsNot DBNull.Value Then dip.Qualifica = v.Item(0).Item("Qualifica").ToString
                    If v.Item(0).Item("AutorizzazioneSubAppalto") IsNot DBNull.Value Then dip.AutorizzazioneSubAppalto = v.Item(0).Item("AutorizzazioneSubAppalto").ToString
                    If v.Item(0).Item("GeneralitaCommittente") IsNot DBNull.Value Then dip.GeneralitaCommittente = v.Item(0).Item("GeneralitaCommittente").ToString
                End With
            End If

        End With
        v.Dispose()

        Return dip
    End Function
    ''' <summary>
    ''' Matches the exact surname and name. Doubling single quotes keeps the filter literal intact,
    ''' e.g. D'Amico becomes 'D''Amico'. The comparison follows the table's CaseSensitive setting,
    ''' which is False by default. Only Codice, Cognome and Nome are copied, and no match yields an
    ''' empty object.
    ''' </summary>
    Public Function GetDipendente_ByCognomeNome(ByVal Cognome As String, ByVal Nome As String) As DipendenteClass

        If dtArchivio Is Nothing OrElse dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim dip As New DipendenteClass
        Dim v As DataView

        v = New DataView(dtArchivio, "Cognome = '" & Cognome.Replace("'", "''") & "' AND Nome = '" & Nome.Replace("'", "''") & "'", String.Empty, DataViewRowState.CurrentRows)
        With v
            If v.Count > 0 Then
                With dip
                    .Codice = v(0).Item("Codice")
                    If v.Item(0).Item("Cognome") IsNot DBNull.Value Then .Cognome = v.Item(0).Item("Cognome").ToString
                    If v.Item(0).Item("Nome") IsNot DBNull.Value Then .Nome = v.Item(0).Item("Nome").ToString
                End With
            End If

        End With
        v.Dispose()

        Return dip
    End Function

    ''' <summary>
    ''' Returns one more than the highest Codice and does not fill gaps, e.g. codes 1, 3 and 7 give
    ''' 8. An empty table gives 1. It reads dtArchivio as already loaded and does not call
    ''' LoadTable, so Load should have run first.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If dtArchivio.Rows.Count > 0 Then
            Dim vw As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            ' The descending sort puts the highest Codice first.
            Return CInt(vw(0).Row("Codice")) + 1
        Else
            Return 1
        End If
    End Function

#End Region

#Region "Orari Standard"
    ''' <summary>
    ''' Builds the standard-hours table in one of three ways: read the existing file; migrate the
    ''' per-day columns kept in the employee table; or start an empty table with the schema. A fresh
    ''' table is built on every call and nothing is cached.
    ''' </summary>
    Private Function LoadOreStandardTable() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim row As DataRow

        If Me.FunzioniFiles.File.TestaEsistenza(Me.NomeFileOreStandard) = True Then
            With ds
                .ReadXml(Me.NomeFileOreStandard)
                dt = .Tables(0)
            End With
            ' Files without CommessaCodice gain the column, and their existing rows get 0.
            ' Migrated rows receive the same value.
            If dt.Columns.Contains("CommessaCodice") = False Then
                dt.Columns.Add("CommessaCodice", GetType(Double))
                For Each row In dt.Rows
                    row.Item("CommessaCodice") = 0
                Next
            End If

        Else

            ' This schema serves both the migration and the empty-table case. The empty table is
            ' not written to disk until a save.
            With dt.Columns
                .Add("DipendenteCodice", GetType(Double))
                .Add("CommessaCodice", GetType(Double))
                .Add("OrarioCodice", GetType(Double))
                .Add("Giorno", GetType(Integer))
                .Add("Ore", GetType(Integer))
                .Add("Minuti", GetType(Integer))
            End With

            If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then LoadTable()
            With Me.dtArchivio
                ' OreOrdinarie_0 marks the layout where weekly hours were stored as columns of
                ' dtArchivio.
                If .Columns.Contains("OreOrdinarie_0") = True Then
                    Dim Ore, Minuti As Integer
                    Dim newR As DataRow

                    For Each row In .Rows

                        ' For each day key, the suffix from Stringa_Destra(kv.Key, 1) names the
                        ' OreOrdinarie_/MinutiOrdinari_ column pair and also becomes the Giorno
                        ' value.
                        For Each kv As KeyValuePair(Of String, String) In Me.ConfigurazioniSoftware.collGiorni
                            Ore = 0
                            If row.Item("OreOrdinarie_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1)) IsNot DBNull.Value Then
                                Ore = row.Item("OreOrdinarie_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1))
                            End If
                            Minuti = 0
                            If row.Item("MinutiOrdinari_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1)) IsNot DBNull.Value Then
                                Minuti = row.Item("MinutiOrdinari_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1))
                            End If

                            ' Days with zero hours and zero minutes produce no row. For example,
                            ' Codice 5 with OreOrdinarie_1 = 8 and MinutiOrdinari_1 = 30, for a
                            ' day whose suffix is 1, becomes the row 5, 0, 0, 1, 8, 30.
                            If Ore > 0 OrElse Minuti > 0 Then
                                newR = dt.Rows.Add
                                newR.Item("DipendenteCodice") = row.Item("Codice")
                                newR.Item("CommessaCodice") = 0
                                newR.Item("OrarioCodice") = 0
                                ' The suffix is a string, and the Integer column converts it on
                                ' assignment.
                                newR.Item("Giorno") = Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1)
                                newR.Item("Ore") = Ore
                                newR.Item("Minuti") = Minuti
                            End If
                        Next

                    Next

                    With ds
                        .Tables.Add(dt)
                        ' The new file is written before the legacy columns are dropped. Once it
                        ' exists, later calls take the first branch and the migration never runs
                        ' again.
                        .WriteXml(Me.NomeFileOreStandard, XmlWriteMode.WriteSchema)
                    End With

                    ' Drops the per-day columns, then rewrites the employee file so it no longer
                    ' carries them.
                    For Each kv As KeyValuePair(Of String, String) In Me.ConfigurazioniSoftware.collGiorni
                        .Columns.Remove("OreOrdinarie_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1))
                        .Columns.Remove("MinutiOrdinari_" & Me.FunzioniStringhe.Stringa_Destra(kv.Key, 1))
                    Next

                    'TABELLE DIPENDENTI
                    Dim ds1 As New DataSet
                    With ds1
                        .Tables.Add(Me.dtArchivio)
                        .WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
                        .Tables.Clear()
                        .Dispose()
                    End With
                    .Dispose()
                End If
            End With
        End If

        ' Detaches dt from ds so the save and delete methods can add it to their own DataSet.
        ds.Tables.Clear()
        ds.Dispose()

        Return dt
    End Function
    ''' <summary>
    ''' Returns this employee's standard hours, sorted by Giorno then OrarioCodice. The DirectCast
    ''' calls need the exact stored types: Double for OrarioCodice, Integer for Giorno, Ore and
    ''' Minuti. Both schema-written files and the fresh table provide these. The table belongs to
    ''' this call only, so it is disposed at the end.
    ''' </summary>
    Public Function LoadOreStandard(ByVal DipendenteCodice As Double) As System.Collections.Generic.List(Of OrarioStandardClass)
        Dim OreStandard As System.Collections.Generic.List(Of OrarioStandardClass)
        Dim itm As OrarioStandardClass
        Dim dt As DataTable
        Dim v As DataView
        Dim r As DataRowView

        OreStandard = New System.Collections.Generic.List(Of OrarioStandardClass)
        dt = Me.LoadOreStandardTable

        v = New DataView(dt, "DipendenteCodice = " & DipendenteCodice, "Giorno, OrarioCodice", DataViewRowState.CurrentRows)
        For Each r In v
            itm = New OrarioStandardClass
            itm.CodiceOrario = DirectCast(r.Item("OrarioCodice"), Double)
            itm.CommessaCodice = r.Item("CommessaCodice")
            itm.Giorno = DirectCast(r.Item("Giorno"), Integer)
            itm.Ore = DirectCast(r.Item("Ore"), Integer)
            itm.Minuti = DirectCast(r.Item("Minuti"), Integer)

            OreStandard.Add(itm)
        Next

        If Not v Is Nothing Then v.Dispose()
        If Not dt Is Nothing Then dt.Dispose()

        Return OreStandard
    End Function
    ''' <summary>
    ''' Replaces all of this employee's rows. DeleteOreStandard first writes the file without them,
    ''' then the file is reloaded, the list is appended and the file is written again. An empty list
    ''' just removes the rows. If the second write fails, the employee is left with no rows on disk.
    ''' </summary>
    Public Function SaveOreStandard(ByVal DipendenteCodice As Double, ByVal OreStandard As System.Collections.Generic.List(Of OrarioStandardClass)) As Boolean
        Me.DeleteOreStandard(DipendenteCodice)

        Dim ds As DataSet
        Dim dt As DataTable = Me.LoadOreStandardTable
        Dim r As DataRow

        For Each itm As OrarioStandardClass In OreStandard
            r = dt.Rows.Add

            r.Item("DipendenteCodice") = DipendenteCodice
            r.Item("CommessaCodice") = itm.CommessaCodice
            r.Item("OrarioCodice") = itm.CodiceOrario
            r.Item("Giorno") = itm.Giorno
            r.Item("Ore") = itm.Ore
            r.Item("Minuti") = itm.Minuti
        Next

        ds = New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileOreStandard, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With
        Return True
    End Function
    ''' <summary>
    ''' Reloads the file, removes every row for this employee, and rewrites the file even when
    ''' nothing matched. The only return value is True.
    ''' </summary>
    Public Function DeleteOreStandard(ByVal DipendenteCodice As Double) As Boolean
        Dim dt As DataTable = Me.LoadOreStandardTable
        Dim row As DataRow

        With dt
            ' The loop runs backwards so that removing a row does not shift rows not yet visited.
            ' Rows.Remove detaches the row rather than marking it deleted, so the written file no
            ' longer contains it.
            For i As Integer = .Rows.Count - 1 To 0 Step -1
                row = .Rows(i)

                If DirectCast(row.Item("DipendenteCodice"), Double) = DipendenteCodice Then
                    .Rows.Remove(row)
                End If
            Next
        End With

        Dim ds As New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileOreStandard, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With

        Return True
    End Function

    Private ReadOnly Property NomeFileOreStandard() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiOreStandard.xml"
        End Get
    End Property
#End Region

#Region "Contratti Dipendenti"
    ''' <summary>
    ''' Returns each contract description once, in sorted order, keeping the first spelling met. For
    ''' example, the sorted values "Full", "FULL " and "Part" give "Full" and "Part". Because
    ''' oldDescrizione starts empty, blank or null descriptions at the head of the sorted view are
    ''' never added.
    ''' </summary>
    Public Function GetContrattiDescrizioni(Optional ByVal ShowAll As Boolean = False) As System.Collections.Specialized.StringCollection
        If dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then LoadTable()

        Dim sCol As New System.Collections.Specialized.StringCollection
        Dim dv As New DataView(dtArchivio, String.Empty, "ContrattoDescrizione", DataViewRowState.CurrentRows)
        Dim oldDescrizione As String = String.Empty

        For Each row As DataRowView In dv
            ' Compares trimmed, upper-cased text with the previous row only. Duplicates are caught
            ' only when adjacent, which the sort on ContrattoDescrizione provides.
            If row("ContrattoDescrizione").ToString.Trim.ToUpper <> oldDescrizione Then
                sCol.Add(row("ContrattoDescrizione").ToString.Trim)
            End If
            oldDescrizione = row("ContrattoDescrizione").ToString.Trim.ToUpper
        Next

        Return sCol
    End Function
#End Region

#Region "Orari Residui"
    ''' <summary>
    ''' Returns this employee's leftover-hour entries, sorted by DataDa then DataA. Null columns
    ''' leave the OrarioResiduoClass defaults.
    ''' </summary>
    Public Function LoadOrariResidui(ByVal DipendenteCodice As Integer) As System.Collections.Generic.List(Of OrarioResiduoClass)
        Dim OrariResidui As System.Collections.Generic.List(Of OrarioResiduoClass)
        Dim itm As OrarioResiduoClass
        Dim dt As DataTable
        Dim v As DataView
        Dim r As DataRowView

        OrariResidui = New System.Collections.Generic.List(Of OrarioResiduoClass)
        dt = Me.LoadOrariResiduiTable

        ' The filter compares DipendenteCodice as a number, e.g. 7 gives "DipendenteCodice = 7".
        v = New DataView(dt, "DipendenteCodice = " & DipendenteCodice, "DataDa, DataA", DataViewRowState.CurrentRows)
        For Each r In v
            itm = New OrarioResiduoClass
            With itm
                If r.Item("DataDa") IsNot DBNull.Value Then .DataDa = r.Item("DataDa")
                If r.Item("DataA") IsNot DBNull.Value Then .DataA = r.Item("DataA")

                If r.Item("OrarioCodice") IsNot DBNull.Value Then .OrarioCodice = r.Item("OrarioCodice")
                If r.Item("Giorni") IsNot DBNull.Value Then .Giorni = r.Item("Giorni")
                If r.Item("Ore") IsNot DBNull.Value Then .Ore = r.Item("Ore")
                If r.Item("Minuti") IsNot DBNull.Value Then .Minuti = r.Item("Minuti")
            End With

            OrariResidui.Add(itm)
        Next

        If Not v Is Nothing Then v.Dispose()
        If Not dt Is Nothing Then dt.Dispose()

        Return OrariResidui
    End Function
    ''' <summary>
    ''' Uses the same replace-all pattern as SaveOreStandard: delete and write, then reload, append
    ''' and write again. An empty list clears the employee's entries.
    ''' </summary>
    Public Function SaveOrariResidui(ByVal DipendenteCodice As Integer, ByVal OrariResidui As System.Collections.Generic.List(Of OrarioResiduoClass)) As Boolean
        Me.DeleteOrariResidui(DipendenteCodice)

        Dim ds As DataSet
        Dim dt As DataTable = Me.LoadOrariResiduiTable
        Dim r As DataRow

        For Each itm As OrarioResiduoClass In OrariResidui
            r = dt.Rows.Add
            With r
                .Item("DipendenteCodice") = DipendenteCodice
                .Item("DataDa") = itm.DataDa
                .Item("DataA") = itm.DataA

                .Item("OrarioCodice") = itm.OrarioCodice
                .Item("Giorni") = itm.Giorni
                .Item("Ore") = itm.Ore
                .Item("Minuti") = itm.Minuti

            End With


        Next

        ds = New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileDipendentiOrariResidui, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With
        Return True
    End Function
    ''' <summary>
    ''' DirectCast to Integer matches the column type set by LoadOrariResiduiTable and kept in the
    ''' written schema. The loop runs backwards so removals do not skip rows.
    ''' </summary>
    Public Function DeleteOrariResidui(ByVal DipendenteCodice As Integer) As Boolean
        Dim dt As DataTable = Me.LoadOrariResiduiTable
        Dim row As DataRow

        With dt
            For i As Integer = .Rows.Count - 1 To 0 Step -1
                row = .Rows(i)

                If DirectCast(row.Item("DipendenteCodice"), Integer) = DipendenteCodice Then
                    .Rows.Remove(row)
                End If
            Next
        End With

        Dim ds As New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileDipendentiOrariResidui, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With

        Return True
    End Function
    ''' <summary>
    ''' Reads the leftover-hours file, or builds an empty table with its schema when the file is
    ''' missing. Nothing is written here. The file first appears on a save or delete.
    ''' </summary>
    Private Function LoadOrariResiduiTable() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable

        If Me.FunzioniFiles.File.TestaEsistenza(Me.NomeFileDipendentiOrariResidui) = True Then
            With ds
                .ReadXml(Me.NomeFileDipendentiOrariResidui)
                dt = .Tables(0)
            End With
        Else
            With dt.Columns
                .Add("ID", GetType(Double))

                .Add("DipendenteCodice", GetType(Integer))

                .Add("OrarioCodice", GetType(Double))
                .Add("DataDa", GetType(Date))
                .Add("DataA", GetType(Date))
                .Add("Giorni", GetType(Double))
                .Add("Ore", GetType(Integer))
                .Add("Minuti", GetType(Integer))
            End With
        End If

        ds.Tables.Clear()
        ds.Dispose()


        Return dt
    End Function
    Private ReadOnly Property NomeFileDipendentiOrariResidui() As String
        Get
            Return Me.ConfigurazioniSoftware.PercorsoFilesDB & "DipendentiOrariResidui.xml"
        End Get
    End Property
#End Region

#Region "Allegati"
    ''' <summary>
    ''' Reads the attachments file, or builds an empty table with DipendenteCodice, Descrizione and
    ''' FileName. Only these records are kept: no attached file is read, copied or deleted by this
    ''' region.
    ''' </summary>
    Private Function LoadAllegatiTable() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable

        If Me.FunzioniFiles.File.TestaEsistenza(Me.NomeFileDipendentiAllegati) = True Then
            With ds
                .ReadXml(Me.NomeFileDipendentiAllegati)
                dt = .Tables(0)
            End With
        Else

            With dt.Columns
                .Add("DipendenteCodice", GetType(Double))
                .Add("Descrizione", GetType(String))
                .Add("FileName", GetType(String))
            End With
        End If

        ds.Tables.Clear()
        ds.Dispose()

        Return dt
    End Function
    ''' <summary>
    ''' Returns the employee's attachments in the order stored in the table, since the view has no
    ''' sort. Rows with a null Descrizione or FileName leave that property at its default.
    ''' </summary>
    Public Function LoadAllegati(ByVal DipendenteCodice As Double) As System.Collections.Generic.List(Of AllegatoDipendenteClass)
        Dim Allegati As New System.Collections.Generic.List(Of AllegatoDipendenteClass)
        Dim itm As AllegatoDipendenteClass
        Dim dt As DataTable = Me.LoadAllegatiTable
        Dim v As DataView

        v = New DataView(dt, "DipendenteCodice = " & DipendenteCodice, String.Empty, DataViewRowState.CurrentRows)
        For Each r As DataRowView In v
            itm = New AllegatoDipendenteClass
            With itm
                If r.Item("Descrizione") IsNot DBNull.Value Then .Descrizione = r.Item("Descrizione").ToString
                If r.Item("FileName") IsNot DBNull.Value Then .FileName = r.Item("FileName").ToString
            End With

            Allegati.Add(itm)
        Next

        If Not v Is Nothing Then v.Dispose()
        If Not dt Is Nothing Then dt.Dispose()

        Return Allegati
    End Function
    ''' <summary>
    ''' Replaces the employee's attachment records: DeleteAllegati writes the file without them,
    ''' then the file is reloaded, the list is appended and the file is written again. Only
    ''' Descrizione and FileName are stored for each item.
    ''' </summary>
    Public Function SaveAllegati(ByVal DipendenteCodice As Double, ByVal Allegati As System.Collections.Generic.List(Of AllegatoDipendenteClass)) As Boolean
        Me.DeleteAllegati(DipendenteCodice)

        Dim ds As DataSet
        Dim dt As DataTable = Me.LoadAllegatiTable
        Dim r As DataRow

        For Each itm As AllegatoDipendenteClass In Allegati
            r = dt.Rows.Add

            r.Item("DipendenteCodice") = DipendenteCodice
            r.Item("Descrizione") = itm.Descrizione
            r.Item("FileName") = itm.FileName
        Next

        ds = New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileDipendentiAllegati, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With
        Return True
    End Function
    ''' <summary>
    ''' Removes all attachment records for this employee, walking backwards so removals do not skip
    ''' rows. The file is rewritten whether or not any row matched, and the method returns True.
    ''' </summary>
    Public Function DeleteAllegati(ByVal DipendenteCodice As Double) As Boolean
        Dim dt As DataTable = Me.LoadAllegatiTable
        Dim row As DataRow

        With dt
            For i As Integer = .Rows.Count - 1 To 0 Step -1
                row = .Rows(i)
                If DirectCast(row.Item("DipendenteCodice"), Double) = DipendenteCodice Then
                    .Rows.Remove(row)
                End If
            Next
        End With

        Dim ds As New DataSet
        With ds
            .Tables.Add(dt)
            .WriteXml(Me.NomeFileDipendentiAllegati, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With

        Return True
    End Function

#End Region

End Class
