' Stand-in for the outside library Configurazioni: only the members that CommonObj calls.

Namespace Configurazioni

    ''' <summary>
    ''' The settings of one installation: the folders of the archives, the texts in the user's
    ''' language, the options saved between runs and the constants of the program.
    ''' </summary>
    Public Class ConfigurazioniSoftware

        ''' <summary>
        ''' Folders of the archives. Callers append file names to them, so each ends with a
        ''' directory separator.
        ''' </summary>
        Public PercorsoFilesDB As String = String.Empty
        Public PercorsoFilesXML As String = String.Empty
        Public PercorsoFilesCostiRicavi As String = String.Empty

        ''' <summary>
        ''' The texts of the user's language, keyed by number, as Lingue.LoadDescrizioni returns them.
        ''' </summary>
        Public DescrizioniInLingua As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' The weekdays: each key ends with the day's digit, 0 for Sunday to 6 for Saturday, and the
        ''' value is the day's name.
        ''' </summary>
        Public ReadOnly collGiorni As New Dictionary(Of String, String) From {
            {"Giorno0", "Domenica"}, {"Giorno1", "Lunedì"}, {"Giorno2", "Martedì"}, {"Giorno3", "Mercoledì"},
            {"Giorno4", "Giovedì"}, {"Giorno5", "Venerdì"}, {"Giorno6", "Sabato"}}

        Public ReadOnly Constants As New CostantiClass
        Public ReadOnly CurrentUser As New UtenteClass

        Private _CurrentOptions As OpzioniClass
        ''' <summary>
        ''' Read from Opzioni.xml in PercorsoFilesXML on first use, so the folders are set first.
        ''' </summary>
        Public ReadOnly Property CurrentOptions As OpzioniClass
            Get
                If _CurrentOptions Is Nothing Then _CurrentOptions = New OpzioniClass(Me.PercorsoFilesXML & "Opzioni.xml")
                Return _CurrentOptions
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The user's options. Save writes them to the file they were read from.
    ''' </summary>
    Public Class OpzioniClass
        Private ReadOnly NomeFile As String

        Public LinguaUtente As String = "ITALIANO"
        ''' <summary>
        ''' A DataView sort expression for the list of shift types.
        ''' </summary>
        Public OrariOrdineVisualizza As String = "Codice"
        Public DataTestAggiornamenti As Date = Nothing

        Friend Sub New(ByVal NomeFile As String)
            Me.NomeFile = NomeFile
            If Not System.IO.File.Exists(NomeFile) Then Return
            Dim ds As New DataSet
            ds.ReadXml(NomeFile)
            With ds.Tables(0).Rows(0)
                Me.LinguaUtente = .Item("LinguaUtente").ToString
                Me.OrariOrdineVisualizza = .Item("OrariOrdineVisualizza").ToString
                Me.DataTestAggiornamenti = CDate(.Item("DataTestAggiornamenti"))
            End With
            ds.Dispose()
        End Sub

        Public Sub Save()
            Dim dt As New DataTable("Opzioni")
            With dt.Columns
                .Add("LinguaUtente", GetType(String))
                .Add("OrariOrdineVisualizza", GetType(String))
                .Add("DataTestAggiornamenti", GetType(Date))
            End With
            dt.Rows.Add(Me.LinguaUtente, Me.OrariOrdineVisualizza, Me.DataTestAggiornamenti)
            Dim ds As New DataSet
            ds.Tables.Add(dt)
            ds.WriteXml(Me.NomeFile, XmlWriteMode.WriteSchema)
            ds.Dispose()
        End Sub
    End Class

    Public Class CostantiClass
        Public ReadOnly Site As New SitoClass
        Public ReadOnly Messages As New MessaggiClass
        Public ReadOnly Application As New ApplicazioneClass
    End Class

    Public Class SitoClass
        ''' <summary>
        ''' Host and port of the update site: by default the stand-in of stubs/SitoAggiornamenti
        ''' on this machine.
        ''' </summary>
        Public WebUrl As String = "localhost:8089"
    End Class

    ''' <summary>
    ''' Keys of DescrizioniInLingua.
    ''' </summary>
    Public Class MessaggiClass
        Public ReadOnly Attenzione As Integer = 1
        Public ReadOnly Connessione As Integer = 2
    End Class

    Public Class ApplicazioneClass
        Public NomeSoftware As String = "CommonObj"
        Public Release As String = "1.0"
    End Class

    Public Class UtenteClass
        Public Mail As String = String.Empty
    End Class

End Namespace
