Imports System.Data
Imports System.Xml

Public Class Commesse

    ''' <summary>
    ''' Supplies PercorsoFilesDB, the folder both XML paths below are built from, and
    ''' DescrizioniInLingua for the ShowSede entry. It must be assigned before any method that
    ''' touches the files runs.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

#Region " Variables..."

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    Private ReadOnly NomeXml As String = "Commesse.xml"
    Public ReadOnly Property FileArchivio As String
        Get
            ' The path is plain string concatenation, so PercorsoFilesDB must already end with a
            ' directory separator.
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    Private ReadOnly Property NomeFileCommesseAllegati As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & "CommesseAllegati.xml"
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt by every Load call and keyed by Codice. It holds the same objects as the list Load
    ''' returns, so a change made through one shows in the other. Keys are Double while Codice is
    ''' Integer, so the key is widened on Add and on lookup.
    ''' </summary>
    Public ReadOnly Commesse_List As New Dictionary(Of Double, CommessaClass)

#End Region

#Region " Database Tables..."

    ''' <summary>
    ''' Starts as an empty table with no columns. LoadTable either replaces it with the table read
    ''' from disk or gives it its columns.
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
    ''' Fills dtArchivio from the XML file if the file exists, otherwise gives the empty in-memory
    ''' table its column layout. Every reader below calls this when the table looks unloaded.
    ''' </summary>
    Public Sub LoadTable()
        Dim ds As New DataSet
        If FunzioniFiles.File.TestaEsistenza(FileArchivio) Then
            With ds
                ' The file is written by SaveTable together with its schema, so ReadXml restores
                ' the Double and Date column types along with the rows.
                .ReadXml(FileArchivio)
                Me.dtArchivio = .Tables(0)
            End With
            ' When the stored file has no DipendentiValidi column, one is added. Its cells are
            ' DBNull, which Load turns into an empty list.
            If Not Me.dtArchivio.Columns.Contains("DipendentiValidi") Then Me.dtArchivio.Columns.Add("DipendentiValidi", GetType(String))
            ' A DataTable can belong to only one DataSet at a time. Clearing detaches the loaded
            ' table so SaveTable can later add it to a new DataSet.
            ds.Tables.Clear()
            ds.Dispose()
        ElseIf Not Me.dtArchivio.Columns.Contains("Codice") Then
            With Me.dtArchivio.Columns
                .Add("Codice", GetType(Double))
                .Add("Descrizione", GetType(String))
                .Add("Cliente", GetType(String))
                .Add("OrariValidi", GetType(String))
                .Add("DipendentiValidi", GetType(String))
                .Add("DataInizio", GetType(Date))
                .Add("DataFine", GetType(Date))
                .Add("Note", GetType(String))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh CommessaClass for every row, in OrderBy order. The same objects are returned
    ''' and stored in Commesse_List. With ShowSede, a code-0 entry is placed first regardless of the
    ''' sort.
    ''' </summary>
    Public Function Load(Optional ByVal OrderBy As String = "", Optional ByVal ShowSede As Boolean = False) As List(Of CommessaClass)
        ' The table is re-read only when it is empty, so rows already in memory, including changes
        ' not yet saved, take precedence over the file.
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then Me.LoadTable()

        ' Cleared first because Dictionary.Add throws on a key that is already present.
        Me.Commesse_List.Clear()

        Dim CommesseToReturn As New List(Of CommessaClass)

        'Creo la sede come commessa
        If ShowSede Then
            Dim NewCommessa As New CommessaClass
            With NewCommessa
                .Codice = 0
                .Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(791) 'Sede Aziendale
            End With
            CommesseToReturn.Add(NewCommessa)
            ' With ShowSede set, no stored row may have Codice 0, since the second Add of key 0
            ' would throw.
            Me.Commesse_List.Add(NewCommessa.Codice, NewCommessa)
        End If

        ' OrderBy is a DataView sort expression such as "Descrizione DESC". An empty value falls
        ' back to ascending Codice.
        If OrderBy.Length = 0 Then OrderBy = "Codice"
        Dim dv As New DataView(Me.dtArchivio, String.Empty, OrderBy, DataViewRowState.CurrentRows)
        For Each row As DataRowView In dv
            Dim CommessaToAdd As New CommessaClass
            With row
                ' The column is Double, so CType rounds a stored value to the nearest Integer.
                CommessaToAdd.Codice = CType(.Item("Codice"), Integer)

                ' A null column leaves the class default: an empty string, or Nothing for dates,
                ' which IsAttiva treats as an open bound.
                If .Item("Descrizione") IsNot DBNull.Value Then CommessaToAdd.Descrizione = .Item("Descrizione").ToString
                If .Item("Cliente") IsNot DBNull.Value Then CommessaToAdd.Cliente = .Item("Cliente").ToString
                If .Item("DataInizio") IsNot DBNull.Value Then CommessaToAdd.DataInizio = CDate(.Item("DataInizio"))
                If .Item("DataFine") IsNot DBNull.Value Then CommessaToAdd.DataFine = CDate(.Item("DataFine"))
                If .Item("Note") IsNot DBNull.Value Then CommessaToAdd.Note = .Item("Note").ToString


                Dim OrariFromRow As New List(Of Integer)
                ' The IDs are stored as a comma list. "3,5,,7" gives [3, 5, 7], because empty
                ' pieces are skipped, and a DBNull cell gives an empty list.
                For Each OrarioID As String In .Item("OrariValidi").ToString.Split(CChar(","))
                    If OrarioID.Trim.Length > 0 Then OrariFromRow.Add(CInt(OrarioID))
                Next
                CommessaToAdd.OrariValidi = OrariFromRow

                Dim DipendentiFromRow As New List(Of Integer)
                For Each DipendenteID As String In .Item("DipendentiValidi").ToString.Split(CChar(","))
                    If DipendenteID.Trim.Length > 0 Then DipendentiFromRow.Add(CInt(DipendenteID))
                Next
                CommessaToAdd.DipendentiValidi = DipendentiFromRow

            End With

            CommesseToReturn.Add(CommessaToAdd)
            ' Stored Codice values must be unique, or Add throws here partway through the loop.
            Me.Commesse_List.Add(CommessaToAdd.Codice, CommessaToAdd)

        Next
        dv.Dispose()
        Return CommesseToReturn
    End Function

    ''' <summary>
    ''' Returns the live DataRow for the code, or Nothing when no row matches. Editing the returned
    ''' row edits dtArchivio directly, and the change is written at the next SaveTable.
    ''' </summary>
    Public Function GetCommessaRow(ByVal CodiceCommessa As Integer) As DataRow
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then Me.LoadTable()

        ' The filter compares the Double column with the Integer code, so 5 matches a stored 5.0.
        Dim dv As New DataView(Me.dtArchivio, "Codice = " & CodiceCommessa.ToString, String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            Return dv.Item(0).Row
        End If
        dv.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the whole of dtArchivio over the XML file, schema included, so LoadTable gets the
    ''' same column types back.
    ''' </summary>
    Public Sub SaveTable()
        Dim ds As New DataSet
        With ds
            .Tables.Add(Me.dtArchivio)
            .WriteXml(FileArchivio, XmlWriteMode.WriteSchema)
            ' Detaches dtArchivio so it can be added to another DataSet on the next save.
            .Tables.Clear()
            .Dispose()
        End With
    End Sub

#End Region

#Region " Functions..."

    ''' <summary>
    ''' Reads the first row whose Codice matches into a new CommessaClass. When nothing matches, the
    ''' returned object keeps its defaults: Codice 0, empty strings and Nothing for both ID lists.
    ''' </summary>
    Public Function GetCommessa_ByCodice(ByVal Codice As Integer) As CommessaClass
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then Me.LoadTable()
        Dim toReturn As New CommessaClass

        Dim dv As New DataView(Me.dtArchivio, "Codice = " & Codice, String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            With toReturn
                .Codice = CInt(dv.Item(0).Item("Codice"))

                If dv(0).Item("Descrizione") IsNot DBNull.Value Then .Descrizione = dv(0).Item("Descrizione").ToString
                If dv(0).Item("Cliente") IsNot DBNull.Value Then .Cliente = dv(0).Item("Cliente").ToString
                If dv(0).Item("DataInizio") IsNot DBNull.Value Then .DataInizio = CDate(dv(0).Item("DataInizio"))
                If dv(0).Item("DataFine") IsNot DBNull.Value Then .DataFine = CDate(dv(0).Item("DataFine"))
                If dv(0).Item("Note") IsNot DBNull.Value Then .Note = dv(0).Item("Note").ToString

                Dim OrariFromRow As New List(Of Integer)

                For Each OrarioID As String In dv(0).Item("OrariValidi").ToString.Split(CChar(","))
                    If OrarioID.Trim.Length > 0 Then OrariFromRow.Add(CInt(OrarioID))
                Next
                .OrariValidi = OrariFromRow

                Dim DipendentiFromRow As New List(Of Integer)
                For Each DipendenteID As String In dv(0).Item("DipendentiValidi").ToString.Split(CChar(","))
                    If DipendenteID.Trim.Length > 0 Then DipendentiFromRow.Add(CInt(DipendenteID))
                Next
                .DipendentiValidi = DipendentiFromRow

            End With
        End If
        dv.Dispose()
        Return toReturn
    End Function

    ''' <summary>
    ''' Returns one more than the highest Codice in memory, so gaps are never reused: codes 3, 7 and
    ''' 5 give 8. It does not load the table, so LoadTable or Load must run first, or an unloaded
    ''' archive yields 1.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If dtArchivio.Rows.Count > 0 Then
            Dim dv As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            Return CInt(dv.Item(0).Row("Codice")) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Returns each client name once, trimmed, in sort order, for filling pick lists.
    ''' </summary>
    Public Function GetClienti(Optional ByVal ShowAll As Boolean = False) As Specialized.StringCollection
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then Me.LoadTable()

        Dim toReturn As New Specialized.StringCollection

        Dim dv As New DataView(Me.dtArchivio, String.Empty, "Cliente", DataViewRowState.CurrentRows)

        Dim PrevCliente As String = String.Empty
        For Each dvRow As DataRowView In dv
            ' Duplicates are dropped by comparing each name with the one before it, upper-cased
            ' and trimmed, which relies on the Cliente sort. "alfa", "ALFA " and "beta" give
            ' "alfa" and "beta". Blank or null names trim to the empty starting value, so the ones
            ' that sort first add nothing.
            If dvRow.Item("Cliente").ToString.Trim.ToUpper <> PrevCliente Then
                toReturn.Add(dvRow.Item("Cliente").ToString.Trim)
            End If
            PrevCliente = dvRow.Item("Cliente").ToString.Trim.ToUpper
        Next

        Return toReturn
    End Function

#End Region

#Region " Allegati Commesse "

    ''' <summary>
    ''' Reads the attachments file into a new table on every call; nothing is cached. When no file
    ''' exists, an empty table with the expected columns is returned.
    ''' </summary>
    Private Function LoadAllegatiTable() As DataTable
        Dim ds As New DataSet, dtToReturn As New DataTable
        If FunzioniFiles.File.TestaEsistenza(Me.NomeFileCommesseAllegati) Then
            With ds
                .ReadXml(Me.NomeFileCommesseAllegati)
                dtToReturn = .Tables(0)
            End With
        Else
            With dtToReturn.Columns
                .Add("CommessaCodice", GetType(Double))
                .Add("Descrizione", GetType(String))
                .Add("FileName", GetType(String))
            End With
        End If
        ' Detaches the read table from its DataSet so the caller can add it to another one when
        ' writing.
        ds.Tables.Clear()
        ds.Dispose()
        Return dtToReturn
    End Function

    ''' <summary>
    ''' Returns the attachments of one job order in file order. An unknown code gives an empty list.
    ''' </summary>
    Public Function LoadAllegati(ByVal CommessaCodice As Integer) As List(Of AllegatoCommessaClass)
        Dim toReturn As New List(Of AllegatoCommessaClass)

        Dim dtToReturn As DataTable = Me.LoadAllegatiTable
        Dim dv As New DataView(dtToReturn, "CommessaCodice = " & CommessaCodice, String.Empty, DataViewRowState.CurrentRows)
        Dim NewAllegato As AllegatoCommessaClass
        For Each dvrow As DataRowView In dv
            NewAllegato = New AllegatoCommessaClass
            With NewAllegato
                If dvrow.Item("Descrizione") IsNot DBNull.Value Then .Descrizione = dvrow.Item("Descrizione").ToString
                If dvrow.Item("FileName") IsNot DBNull.Value Then .FileName = dvrow.Item("FileName").ToString
            End With
            toReturn.Add(NewAllegato)
        Next
        If dv IsNot Nothing Then dv.Dispose()
        ' The table was read only for this call, so it is disposed here.
        If dtToReturn IsNot Nothing Then dtToReturn.Dispose()
        Return toReturn
    End Function

    ''' <summary>
    ''' Replaces every attachment of the job order with the given list. An empty list therefore just
    ''' removes them all.
    ''' </summary>
    Public Function SaveAllegati(ByVal CommessaCodice As Integer, ByVal Allegati As List(Of AllegatoCommessaClass)) As Boolean
        ' Must run before the reload below. DeleteAllegati rewrites the file without this job's
        ' rows, so the reload starts from the pruned data.
        Call Me.DeleteAllegati(CommessaCodice)
        Dim dtAllegati As DataTable = Me.LoadAllegatiTable

        Dim NewAllegatoRow As DataRow

        For Each Allegato As AllegatoCommessaClass In Allegati
            ' Rows.Add() with no values appends an empty row, which is then filled in column by
            ' column.
            NewAllegatoRow = dtAllegati.Rows.Add()
            NewAllegatoRow.Item("CommessaCodice") = CommessaCodice
            NewAllegatoRow.Item("Descrizione") = Allegato.Descrizione
            NewAllegatoRow.Item("FileName") = Allegato.FileName
        Next
        Dim ds As New DataSet
        With ds
            .Tables.Add(dtAllegati)
            ' The file holds every job order's attachments, so the whole table is written back,
            ' not just the new rows.
            .WriteXml(Me.NomeFileCommesseAllegati, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With

        Return True
    End Function

    ''' <summary>
    ''' Removes every attachment row of the job order and rewrites the file. It returns True whether
    ''' or not any rows were found.
    ''' </summary>
    Public Function DeleteAllegati(ByVal CommessaCodice As Double) As Boolean
        Dim dtAllegati As DataTable = Me.LoadAllegatiTable
        'Cancello gli allegati vecchi
        With dtAllegati
            ' The loop walks backwards so that removing a row does not shift an unvisited row into
            ' the current index.
            For n_row As Integer = .Rows.Count - 1 To 0 Step -1
                Dim thisRow As DataRow = .Rows(n_row)
                ' DirectCast needs the cell to hold a boxed Double, which the column type written
                ' with the schema ensures.
                If DirectCast(thisRow.Item("CommessaCodice"), Double) = CommessaCodice Then
                    .Rows.Remove(thisRow)
                End If
            Next
        End With
        Dim ds As New DataSet
        With ds
            .Tables.Add(dtAllegati)
            .WriteXml(Me.NomeFileCommesseAllegati, XmlWriteMode.WriteSchema)
            .Tables.Clear()
            .Dispose()
        End With
        Return True
    End Function

#End Region

End Class

''' <summary>
''' In-memory copy of one job order. It is filled by Commesse and holds no link back to the table.
''' </summary>
Public Class CommessaClass
    Private _Codice As Integer = 0
    Private _Descrizione As String = String.Empty
    Private _Cliente As String = String.Empty
    ''' <summary>
    ''' Both ID lists are Nothing until assigned; Load assigns them for every row.
    ''' </summary>
    Private _OrariValidi As List(Of Integer)
    Private _DipendentiValidi As List(Of Integer)
    ''' <summary>
    ''' Nothing for a Date is its minimum value, and IsAttiva reads that as "no bound on this side".
    ''' </summary>
    Private _DataInizio As Date = Nothing
    Private _DataFine As Date = Nothing
    Private _Note As String = String.Empty


    Public Property Codice() As Integer
        Get
            Return _Codice
        End Get
        Set(ByVal value As Integer)
            If value <> _Codice Then
                _Codice = value
            End If
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            If value <> _Descrizione Then
                _Descrizione = value
            End If
        End Set
    End Property

    Public Property Cliente() As String
        Get
            Return _Cliente
        End Get
        Set(ByVal value As String)
            If value <> _Cliente Then
                _Cliente = value
            End If
        End Set
    End Property

    Public Property OrariValidi() As List(Of Integer)
        Get
            Return _OrariValidi
        End Get
        Set(ByVal value As List(Of Integer))
            _OrariValidi = value
        End Set
    End Property

    Public Property DipendentiValidi() As List(Of Integer)
        Get
            Return _DipendentiValidi
        End Get
        Set(ByVal value As List(Of Integer))
            _DipendentiValidi = value
        End Set
    End Property

    Public Property DataInizio() As Date
        Get
            Return _DataInizio
        End Get
        Set(ByVal value As Date)
            _DataInizio = value
        End Set
    End Property

    Public Property DataFine() As Date
        Get
            Return _DataFine
        End Get
        Set(ByVal value As Date)
            _DataFine = value
        End Set
    End Property

    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal value As String)
            If value <> _Note Then
                _Note = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when DataConsiderata falls within the inclusive start–end range, where an unset date
    ''' leaves that side open. Start and end on the 10th and 20th give True on the 15th or the 20th
    ''' and False on the 25th.
    ''' </summary>
    Public ReadOnly Property IsAttiva(ByVal DataConsiderata As Date) As Boolean
        Get
            ' Equal start and end dates make the job order active on that day only.
            If (Me.DataInizio = Nothing OrElse Me.DataInizio <= DataConsiderata) AndAlso (Me.DataFine = Nothing OrElse Me.DataFine >= DataConsiderata) OrElse (Me.DataInizio = Me.DataFine AndAlso Me.DataInizio = DataConsiderata) Then Return True
            Return False
        End Get
    End Property

End Class

''' <summary>
''' One attached file with its description. The job order it belongs to is passed separately to
''' SaveAllegati.
''' </summary>
Public Class AllegatoCommessaClass
    Private _Descrizione As String = String.Empty
    Private _FileName As String = String.Empty


    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            _Descrizione = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
End Class
