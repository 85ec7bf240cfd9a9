' Keeps time entries in one XML file per month, stored as "GestioneOrari MM.xml" inside a folder
' named after the year under ConfigurazioniSoftware.PercorsoFilesDB. LoadTable reads one month
' file, or builds an empty table with the expected columns. Load walks every month between two
' dates and turns the filtered rows into OraClass objects. GetTotaliForDipendenteCommessa sums
' such a list into OrariTotaliClass totals, and SaveOneDay rewrites one day of a month file.
' ConfigurazioniSoftware must be set before Load or SaveOneDay is called, because every file path
' is built from it.
Option Explicit On
Option Strict On

Public Class Ore

#Region "Declarations"

    ''' <summary>
    ''' The year is appended to PercorsoFilesDB with no separator in between, so the year folder is
    ''' only a subfolder when this path ends with one.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

#End Region

#Region "Methods and Functions"

    ''' <summary>
    ''' Returns the first table of the file and adds Giorni, Note or Commessa when the file lacks
    ''' them, so Load and SaveOneDay can always read and write every column. Existing rows get 0 in
    ''' an added Giorni or Commessa column, and Note is left null. A missing file gives an empty
    ''' table with the full schema, which lets SaveOneDay start a new month.
    ''' </summary>
    Private Function LoadTable(ByVal NomeFile As String) As DataTable

        Dim RisultatoTabella As New DataTable

        If FunzioniFiles.File.TestaEsistenza(NomeFile) = True Then
            Dim aDataSet As New DataSet
            With aDataSet
                .ReadXml(NomeFile)
                RisultatoTabella = .Tables(0)
            End With

            If RisultatoTabella.Columns.Contains("Giorni") = False Then
                RisultatoTabella.Columns.Add("Giorni", GetType(Double))
                For Each aRiga As System.Data.DataRow In RisultatoTabella.Rows
                    aRiga("Giorni") = 0
                Next
            End If
            If RisultatoTabella.Columns.Contains("Note") = False Then
                RisultatoTabella.Columns.Add("Note", GetType(String))
            End If
            If RisultatoTabella.Columns.Contains("Commessa") = False Then
                RisultatoTabella.Columns.Add("Commessa", GetType(Integer))
                For Each aRiga As System.Data.DataRow In RisultatoTabella.Rows
                    aRiga("Commessa") = 0
                Next
            End If

            ' Clearing the tables detaches the returned table from this DataSet; a DataTable can
            ' belong to only one DataSet, and SaveOneDay adds it to its own.
            aDataSet.Tables.Clear()
            aDataSet.Dispose()
        Else
            With RisultatoTabella
                With .Columns
                    .Add("Dipendente", GetType(Double))
                    .Add("Commessa", GetType(Integer))
                    .Add("Giorno", GetType(Integer))
                    .Add("CodiceOrario", GetType(Double))
                    .Add("Giorni", GetType(Double))
                    .Add("Ore", GetType(Integer))
                    .Add("Minuti", GetType(Integer))
                    .Add("Note", GetType(String))
                End With
            End With
        End If

        Return RisultatoTabella

    End Function

    ''' <summary>
    ''' Reads every month file from DataDa's month to DataA's month and keeps rows within the day
    ''' bounds and the optional employee and code filters. Months with no file are skipped silently.
    ''' The results come in year and month order, and each month's rows are sorted by day, employee
    ''' and code.
    ''' </summary>
    Public Function Load(ByVal DataDa As Date, ByVal DataA As Date, Optional ByVal OnlyMoreThanZero As Boolean = True, Optional ByVal Dipendente As Integer = 0, Optional ByVal OrarioCodice As Double = 0) As List(Of OraClass)

        Dim RisultatoListaOre As New List(Of OraClass)
        Dim aMeseDa As Integer, aMeseA As Integer

        For aAnno As Integer = DataDa.Year To DataA.Year

            aMeseDa = DataDa.Month
            aMeseA = DataA.Month
            ' Sets the month range for each year. Take 15 November of year Y to 10 February of
            ' Y+2: year Y reads months 11 to 12, year Y+1 reads 1 to 12, and year Y+2 reads 1 to
            ' 2.
            If aAnno <> DataA.Year Then
                If aAnno > DataDa.Year Then
                    aMeseDa = 1
                End If
                aMeseA = 12
            Else
                If DataDa.Year <> DataA.Year Then
                    aMeseDa = 1
                End If
            End If

            For aMese As Integer = aMeseDa To aMeseA
                Dim aNomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & aAnno & "\GestioneOrari " & aMese.ToString.PadLeft(2, "0"c) & ".xml"
                If FunzioniFiles.File.TestaEsistenza(aNomeFile) = True Then
                    Dim aTabella As DataTable = LoadTable(aNomeFile)
                    Dim aFiltroSql As String = String.Empty
                    ' Day bounds apply only in the first and last month, so middle months are read
                    ' whole; when both dates fall in the same month, both bounds apply.
                    If aAnno = DataDa.Year AndAlso aMese = DataDa.Month Then aFiltroSql &= "Giorno >= " & DataDa.Day & " AND "
                    If aAnno = DataA.Year AndAlso aMese = DataA.Month Then aFiltroSql &= "Giorno <= " & DataA.Day & " AND "
                    If Dipendente > 0 Then aFiltroSql &= "Dipendente = " & Dipendente & " AND "
                    ' The code filter compares against OrarioCodice rounded to an integer by CInt.
                    If OrarioCodice > 0 Then aFiltroSql &= "CodiceOrario = " & CInt(OrarioCodice) & " AND "
                    ' Strips the trailing " AND " (five characters); an empty filter makes the
                    ' DataView show every row.
                    If aFiltroSql.Length > 0 Then aFiltroSql = aFiltroSql.Substring(0, aFiltroSql.Length - 5)
                    Dim aDataView As New System.Data.DataView(aTabella, aFiltroSql, "Giorno, Dipendente, CodiceOrario", System.Data.DataViewRowState.CurrentRows)
                    For Each aRiga As System.Data.DataRowView In aDataView
                        Dim aGiorni As Double = 0 : Dim aOre As Integer = 0 : Dim aMinuti As Integer = 0
                        If aRiga("Giorni") Is DBNull.Value = False Then aGiorni = CDbl(aRiga("Giorni"))
                        If aRiga("Ore") Is DBNull.Value = False Then aOre = CInt(aRiga("Ore"))
                        If aRiga("Minuti") Is DBNull.Value = False Then aMinuti = CInt(aRiga("Minuti"))
                        ' A null quantity counts as 0, so with OnlyMoreThanZero a row is dropped
                        ' only when days, hours and minutes are all zero, negative or null.
                        If OnlyMoreThanZero = True Then
                            If aGiorni <= 0 AndAlso aOre <= 0 AndAlso aMinuti <= 0 Then Continue For
                        End If
                        Dim aTmpOraClass As New OraClass
                        With aTmpOraClass
                            ' Anno and Mese come from the file being read, not from the row, which
                            ' stores only the day.
                            .Anno = aAnno
                            .Mese = aMese
                            .Dipendente = CDbl(aRiga("Dipendente"))
                            .Commessa = CInt(aRiga("Commessa"))
                            .Giorno = CInt(aRiga("Giorno"))
                            .CodiceOrario = CDbl(aRiga("CodiceOrario"))
                            .Giorni = aGiorni
                            .Ore = aOre
                            .Minuti = aMinuti
                            If aRiga("Note") Is DBNull.Value = False Then .Note = aRiga("Note").ToString
                        End With
                        RisultatoListaOre.Add(aTmpOraClass)
                    Next
                    aDataView.Dispose()
                End If
            Next

        Next

        Return RisultatoListaOre

    End Function

    ''' <summary>
    ''' Sums the entries that pass the filters. With Commessa = -1 and Dipendente &gt; 0, it takes
    ''' every job of that employee. With Dipendente = 0 and Commessa &gt; -1, it takes every
    ''' employee on that job. Otherwise an entry needs both values equal to the arguments, so the
    ''' defaults 0 and -1 match only entries with employee 0 and job -1. Totals are keyed by
    ''' schedule code; when both an employee and a job are given, the key also carries both, for
    ''' example code 3, employee 12, job 7 gives "3_12_7".
    ''' </summary>
    Public Function GetTotaliForDipendenteCommessa(ByVal OreInArchivio As List(Of OraClass), Optional ByVal Dipendente As Integer = 0, Optional ByVal Commessa As Integer = -1, Optional ByVal DataDa As Date = Nothing, Optional ByVal DataA As Date = Nothing, Optional ByVal OrarioCodice As Double = 0, Optional ByVal GetCostoRicavo As Boolean = False) As Dictionary(Of String, OrariTotaliClass)

        ' Built on every call, but used only when GetCostoRicavo is True.
        Dim MyCostiRicavi As New CostiRicavi With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}     'costruisco anche la classe costiricavi, mi servira' per caricare costi e ricavi

        Dim RisultatoOrariTotali As New Dictionary(Of String, OrariTotaliClass)

        For Each aOra As OraClass In OreInArchivio

            'se commessa e' -1 mi interessano tutte le ore di tutte le commesse del dipendente
            If Commessa = -1 AndAlso Dipendente > 0 AndAlso aOra.Dipendente = Dipendente Then
            ElseIf Dipendente = 0 AndAlso Commessa > -1 AndAlso aOra.Commessa = Commessa Then
                'hanno gia tutti superato il test
            ElseIf aOra.Dipendente = Dipendente AndAlso aOra.Commessa = Commessa Then
                'hanno gia tutti superato il test
            Else
                Continue For
            End If

            'controllo se la data e' nel mio intervallo o se mi interessano tutte le date.
            Dim aDataFromData As New Date(aOra.Anno, aOra.Mese, aOra.Giorno, New Globalization.GregorianCalendar)
            ' A Nothing date is Date.MinValue, meaning no bound. Entry dates are at midnight, so a
            ' DataA carrying a time of day still includes that day, while a DataDa after midnight
            ' excludes its own day.
            If DataDa = Nothing OrElse aDataFromData >= DataDa Then
            Else
                Continue For
            End If
            If DataA = Nothing OrElse aDataFromData <= DataA Then
            Else
                Continue For
            End If

            If OrarioCodice = 0 OrElse aOra.CodiceOrario = OrarioCodice Then
            Else
                Continue For
            End If

            Dim aChiaveElementoDizionario As String = aOra.CodiceOrario.ToString
            If Dipendente > 0 AndAlso Commessa > -1 Then aChiaveElementoDizionario &= "_" & aOra.Dipendente.ToString & "_" & aOra.Commessa.ToString
            Dim TmpOrariTotaliClass As OrariTotaliClass
            If RisultatoOrariTotali.ContainsKey(aChiaveElementoDizionario) Then
                TmpOrariTotaliClass = RisultatoOrariTotali.Item(aChiaveElementoDizionario)
            Else
                TmpOrariTotaliClass = New OrariTotaliClass
                TmpOrariTotaliClass.CodiceOrario = aOra.CodiceOrario
                RisultatoOrariTotali.Add(aChiaveElementoDizionario, TmpOrariTotaliClass)
            End If
            With TmpOrariTotaliClass
                ' Minutes are added raw and never carried into hours: entries of 40 and 30 minutes
                ' give Minuti 70 with Ore unchanged.
                .Giorni += aOra.Giorni
                .Ore += aOra.Ore
                .Minuti += aOra.Minuti
                If GetCostoRicavo = True Then
                    Dim MyOrarioTotale As OrariTotaliClass = MyCostiRicavi.GetCostoRicavo_ForDate(CInt(aOra.Dipendente), aOra.CodiceOrario, aDataFromData, aOra.Commessa)
                    ' Entries with days are priced per day; otherwise hours plus minutes over 60
                    ' are used. For example, 2 hours 30 minutes at a rate of 20 gives 2.5 × 20 =
                    ' 50.
                    If aOra.Giorni > 0 Then
                        .Costo += aOra.Giorni * MyOrarioTotale.Costo
                        .Ricavo += aOra.Giorni * MyOrarioTotale.Ricavo
                    Else
                        .Costo += (aOra.Ore + ((aOra.Minuti) / 60)) * MyOrarioTotale.Costo
                        .Ricavo += (aOra.Ore + ((aOra.Minuti) / 60)) * MyOrarioTotale.Ricavo
                    End If
                End If
            End With

        Next

        Return RisultatoOrariTotali

    End Function

    ''' <summary>
    ''' Replaces every row of the given day in that month file, for all employees, with OreLista.
    ''' The caller must therefore pass the day's full list. Each row's day comes from the Giorno
    ''' argument, not from the OraClass. The file is written with its schema so the column types
    ''' survive the next load.
    ''' </summary>
    Public Sub SaveOneDay(ByVal OreLista As List(Of OraClass), ByVal Giorno As Integer, ByVal Mese As Integer, ByVal Anno As Integer)

        Dim aNomeFile As String = ConfigurazioniSoftware.PercorsoFilesDB & Anno & "\GestioneOrari " & Mese.ToString.PadLeft(2, "0"c) & ".xml"
        Dim aDsOre As New DataSet
        Dim aTabellaOre As DataTable = LoadTable(aNomeFile)
        ' This works because LoadTable returns a table that is either new or already detached from
        ' its own DataSet.
        aDsOre.Tables.Add(aTabellaOre)

        ' Runs backwards so that removing a row does not shift the rows still to be checked.
        For aIndexRiga As Integer = aTabellaOre.Rows.Count - 1 To 0 Step -1
            Dim aRiga As DataRow = aTabellaOre.Rows(aIndexRiga)
            If CInt(aRiga("Giorno")) = Giorno Then
                aTabellaOre.Rows.Remove(aRiga)
            End If
        Next

        For Each aOraClass As OraClass In OreLista
            ' Calling Rows.Add with no values appends a blank row, which is then filled column by
            ' column.
            Dim aRiga As DataRow = aTabellaOre.Rows.Add()
            With aRiga
                .Item("Dipendente") = aOraClass.Dipendente
                .Item("Commessa") = aOraClass.Commessa
                .Item("Giorno") = Giorno
                .Item("CodiceOrario") = aOraClass.CodiceOrario
                .Item("Giorni") = aOraClass.Giorni
                .Item("Ore") = aOraClass.Ore
                .Item("Minuti") = aOraClass.Minuti
                .Item("Note") = aOraClass.Note
            End With
        Next

        ' The year folder must exist before WriteXml, which replaces the whole month file with the
        ' table in memory.
        FunzioniFiles.Directory.Create(ConfigurazioniSoftware.PercorsoFilesDB & Anno)
        aDsOre.WriteXml(aNomeFile, XmlWriteMode.WriteSchema)

    End Sub

#End Region

End Class

#Region "OraClass"

''' <summary>
''' Holds one time entry: employee, job, date split into parts, schedule code and quantity as days,
''' hours and minutes. Each setter assigns only when the value differs, which has no other effect.
''' </summary>
Public Class OraClass

#Region "Declarations"

    Public Property Dipendente() As Double
        Get
            Return _Dipendente
        End Get
        Set(ByVal value As Double)
            If value <> _Dipendente Then
                _Dipendente = value
            End If
        End Set
    End Property
    Private _Dipendente As Double

    Public Property Commessa() As Integer = 0

    Public Property Giorno() As Integer
        Get
            Return _Giorno
        End Get
        Set(ByVal value As Integer)
            If value <> _Giorno Then
                _Giorno = value
            End If
        End Set
    End Property
    Private _Giorno As Integer = 0

    Public Property Mese() As Integer
        Get
            Return _Mese
        End Get
        Set(ByVal value As Integer)
            If value <> _Mese Then
                _Mese = value
            End If
        End Set
    End Property
    Private _Mese As Integer = 0

    Public Property Anno() As Integer
        Get
            Return _Anno
        End Get
        Set(ByVal value As Integer)
            If value <> _Anno Then
                _Anno = value
            End If
        End Set
    End Property
    Private _Anno As Integer = 0

    Public Property CodiceOrario() As Double
        Get
            Return _CodiceOrario
        End Get
        Set(ByVal value As Double)
            If value <> _CodiceOrario Then
                _CodiceOrario = value
            End If
        End Set
    End Property
    Private _CodiceOrario As Double

    Public Property Giorni() As Double
        Get
            Return _Giorni
        End Get
        Set(ByVal value As Double)
            If value <> _Giorni Then
                _Giorni = value
            End If
        End Set
    End Property
    Private _Giorni As Double

    Public Property Ore() As Integer
        Get
            Return _Ore
        End Get
        Set(ByVal value As Integer)
            If value <> _Ore Then
                _Ore = value
            End If
        End Set
    End Property
    Private _Ore As Integer = 0

    Public Property Minuti() As Integer
        Get
            Return _Minuti
        End Get
        Set(ByVal value As Integer)
            If value <> _Minuti Then
                _Minuti = value
            End If
        End Set
    End Property
    Private _Minuti As Integer = 0

    ''' <summary>
    ''' VB string comparison treats Nothing as equal to an empty string, so assigning Nothing while
    ''' Note is empty leaves String.Empty in place.
    ''' </summary>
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
    Private _Note As String = String.Empty

#End Region

End Class

''' <summary>
''' Accumulator filled by GetTotaliForDipendenteCommessa, where each field is only ever increased.
''' Ore and Minuti are kept apart and are not normalised.
''' </summary>
Public Class OrariTotaliClass

#Region "Declarations"

    Public Property CodiceOrario() As Double
        Get
            Return _CodiceOrario
        End Get
        Set(ByVal value As Double)
            If value <> _CodiceOrario Then
                _CodiceOrario = value
            End If
        End Set
    End Property
    Private _CodiceOrario As Double

    Public Property Ore() As Integer
        Get
            Return _Ore
        End Get
        Set(ByVal Value As Integer)
            _Ore = Value
        End Set
    End Property
    Private _Ore As Integer = 0

    Public Property Minuti() As Integer
        Get
            Return _Minuti
        End Get
        Set(ByVal Value As Integer)
            _Minuti = Value
        End Set
    End Property
    Private _Minuti As Integer = 0

    Public Property Giorni() As Double
        Get
            Return _Giorni
        End Get
        Set(ByVal Value As Double)
            _Giorni = Value
        End Set
    End Property
    Private _Giorni As Double = 0

    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal Value As Double)
            _Costo = Value
        End Set
    End Property
    Private _Costo As Double = 0

    Public Property Ricavo() As Double
        Get
            Return _Ricavo
        End Get
        Set(ByVal Value As Double)
            _Ricavo = Value
        End Set
    End Property
    Private _Ricavo As Double = 0

#End Region

End Class

#End Region
