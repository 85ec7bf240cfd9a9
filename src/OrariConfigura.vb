Option Explicit On
Imports FunzioniComuni
Imports Configurazioni

''' <summary>
''' Keeps the shift setup table in dtArchivio as an in-memory cache of the XML file. LoadTable
''' reads it and upgrades older files; Load and the lookups read from the cache; callers edit
''' rows through GetOrarioConfiguraRow; SaveTable writes the whole table back.
''' ConfigurazioniSoftware must be set first.
''' </summary>
Public Class OrariConfigurazione

    Public ConfigurazioniSoftware as ConfigurazioniSoftware

    Private FunzioniStringhe As New FormattaStringhe
    Private FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' FileArchivio joins this name to PercorsoFilesDB.
    ''' </summary>
    Public Readonly NomeXml As String = "OrariConfigura.xml"
    ''' <summary>
    ''' Filled by Load with the same objects it returns, keyed by Codice, and rebuilt on every
    ''' Load call.
    ''' </summary>
    Public ReadOnly OrariConfigura_List As New Dictionary(Of Double, OrarioConfigurazioneClass)

    ''' <summary>
    ''' Starts as an empty table rather than Nothing, so the Nothing checks elsewhere only
    ''' matter once a caller assigns Nothing.
    ''' </summary>
    Private _dtArchivio As New DataTable
    Public Property dtArchivio() As DataTable
        Set(ByVal value As DataTable)
            _dtArchivio = value
        End Set
        Get
            Return _dtArchivio
        End Get
    End Property

    Public ReadOnly Property FileArchivio() As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & NomeXml
        End Get
    End Property

    ''' <summary>
    ''' When the file is missing, dtArchivio is returned unchanged. Only the first table in the
    ''' file is used.
    ''' </summary>
    Private Function LoadTable() As DataTable
        Dim ds As New DataSet
        If FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) Then

            With ds
                .ReadXml(Me.FileArchivio)
                Me.dtArchivio = .Tables(0)
            End With

      
      'CODICE PATCH PER AGGIUNTA DEL CAMPO HasDefault
      If Not Me.dtArchivio.Columns.Contains("HasDefault") Then
          ' Older files lack this column. After adding it, only the row with Codice 0
          ' gets True, and the DataSet is written back with its schema so the next read
          ' finds a Boolean column.
          Me.dtArchivio.Columns.Add("HasDefault",GetType(Boolean))
          Dim dr As DataRow
          For Each dr In Me.dtArchivio.Rows
              If CInt(dr("Codice")) = 0 Then
                  dr("HasDefault") = True
              Else
                  dr("HasDefault") = False
              End If
          Next
          ds.WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
      End If

            'CODICE PATCH PER AGGIUNTA DEL CAMPO DefinisciGiorni
            If Not Me.dtArchivio.Columns.Contains("DefinisciGiorni") Then
                ' Each upgrade block writes the file on its own, so a file missing all three
                ' columns is written three times. It ends with all three columns, and every
                ' row is False for the two later ones.
                Me.dtArchivio.Columns.Add("DefinisciGiorni", GetType(Boolean))
                Dim dr As DataRow
                For Each dr In Me.dtArchivio.Rows
                    dr("DefinisciGiorni") = False
                Next
                ds.WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
            End If

            'CODICE PATCH PER AGGIUNTA DEL CAMPO HasResiduo
            If Not Me.dtArchivio.Columns.Contains("HasResiduo") Then
                Me.dtArchivio.Columns.Add("HasResiduo", GetType(Boolean))
                Dim dr As DataRow
                For Each dr In Me.dtArchivio.Rows
                    dr("HasResiduo") = False
                Next
                ds.WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
            End If

            ' Removing the table from ds detaches dtArchivio, so it survives the disposal and
            ' can later be added to the DataSet in SaveTable. A DataTable that belongs to
            ' another DataSet cannot be added.
            ds.Tables.Clear()
            ds.Dispose()
        End If
        Return Me.dtArchivio
    End Function

    Public Function Load(Optional ByVal OrderBy As String = "", Optional ByVal OnlyWithResiduo As Boolean = False) As List(Of OrarioConfigurazioneClass)
        ' The file is read only when the cache is Nothing or empty. A populated dtArchivio is
        ' reused, so later changes to the file are not seen.
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then LoadTable()
        Me.OrariConfigura_List.Clear()
        Dim Lista As New List(Of OrarioConfigurazioneClass)
        Dim dv As DataView
        If OrderBy.Length = 0 Then OrderBy = ConfigurazioniSoftware.CurrentOptions.OrariOrdineVisualizza
        Dim StringSelect As String = String.Empty
        ' The Boolean column name alone serves as the filter expression, keeping only rows
        ' where HasResiduo is True; an empty string keeps all rows.
        If OnlyWithResiduo Then StringSelect = "HasResiduo"
        dv = New DataView(Me.dtArchivio, StringSelect, OrderBy, DataViewRowState.CurrentRows)
        Dim orario As OrarioConfigurazioneClass
        Dim dr As DataRowView
        For Each dr In dv
            orario = New OrarioConfigurazioneClass
            ' DirectCast needs the stored types to match exactly. Codice must be a Double
            ' column and the three flag columns must hold Booleans; a DBNull in any of them
            ' throws InvalidCastException.
            orario.Codice = DirectCast(dr("Codice"), Double)
            orario.Descrizione = dr("Descrizione").ToString()
            orario.ColoreSfondo = dr("ColoreSfondo").ToString()
            orario.ColoreTesto = dr("ColoreTesto").ToString()

            'CODICE PATCH PER AGGIUNTA DEL CAMPO HasDefault
            orario.HasDefault = DirectCast(dr("HasDefault"), Boolean)

            'CODICE PATCH PER AGGIUNTA DEL CAMPO DefinisciGiorni
            orario.HasGiorniDefinition = DirectCast(dr("DefinisciGiorni"), Boolean)

            'CODICE PATCH PER AGGIUNTA DEL CAMPO HasResiduo
            orario.HasResiduo = DirectCast(dr("HasResiduo"), Boolean)

            Lista.Add(orario)
            ' Dictionary.Add throws on a repeated Codice, so codes must be unique in the
            ' table.
            Me.OrariConfigura_List.Add(orario.Codice, orario)
        Next
        If dv IsNot Nothing Then dv.Dispose()
        Return Lista
    End Function

    Public Function GetOrarioConfiguraRow(ByVal CodiceOrarioConfigura As Integer) As DataRow
        ' Like Load, this reloads when dtArchivio is Nothing or empty. The returned DataRow is
        ' the live row of dtArchivio, so edits to it are written by the next SaveTable. No
        ' match returns Nothing.
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim dv As New DataView(Me.dtArchivio, "Codice = " & CodiceOrarioConfigura.ToString, String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then Return dv.Item(0).Row()
        dv.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Never returns Nothing: with no matching row, the result is a new object with Codice 0.
    ''' Null columns keep the defaults, and ColoreSfondo, ColoreTesto and HasDefault are not
    ''' read here.
    ''' </summary>
    Public Function GetOrarioConfigura_ByID(ByVal ID As Double) As OrarioConfigurazioneClass
        If Me.dtArchivio Is Nothing OrElse Me.dtArchivio.Rows.Count = 0 Then LoadTable()
        Dim Orario As New OrarioConfigurazioneClass
        Dim dv As New DataView(Me.dtArchivio, "Codice = " & ID.ToString(Globalization.CultureInfo.InvariantCulture), String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            With Orario
                .Codice = CDbl(dv(0)("Codice"))
                If Not dv(0)("Descrizione") Is System.DBNull.Value Then .Descrizione = dv(0)("Descrizione").ToString
                If Not dv(0)("DefinisciGiorni") Is System.DBNull.Value Then .HasGiorniDefinition = DirectCast(dv(0)("DefinisciGiorni"), Boolean)
                If (Not dv(0)("HasResiduo") Is System.DBNull.Value) Then .HasResiduo = DirectCast(dv(0)("HasResiduo"), Boolean)
            End With
        End If
        dv.Dispose()
        Return Orario
    End Function

    ''' <summary>
    ''' Returns the highest Codice plus one, so codes 0, 3 and 7 give 8, and an empty table
    ''' gives 1. It does not load the file, so dtArchivio must already be loaded.
    ''' </summary>
    Public Function GetFreeNumber() As Integer
        If Me.dtArchivio.Rows.Count > 0 Then
            Dim dvArchivio As New DataView(dtArchivio, String.Empty, "Codice DESC", DataViewRowState.CurrentRows)
            Return CInt(dvArchivio(0).Row.Item("Codice")) + 1
        Else
            Return 1
        End If
    End Function

    Public Sub SaveTable()
        Dim dsSave As New DataSet
        ' dtArchivio must not belong to another DataSet here. That holds after LoadTable and
        ' after an earlier SaveTable, because both clear their DataSet's tables.
        dsSave.Tables.Add(dtArchivio)
        dsSave.WriteXml(Me.FileArchivio, XmlWriteMode.WriteSchema)
        dsSave.Tables.Clear()
        dsSave.Dispose()
    End Sub

End Class

Public Class OrarioConfigurazioneClass

    Private _Codice As Double = 0.0
    Public Property Codice() As Double
        Get
            Return _Codice
        End Get
        Set(ByVal value As Double)
            If value <> _Codice Then _Codice = value
        End Set
    End Property

    Private _Descrizione As String = String.Empty
    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            If value <> _Descrizione Then _Descrizione = value
        End Set
    End Property

    Private _HasGiorniDefinition As Boolean = False
    Public Property HasGiorniDefinition() As Boolean
        Get
            Return _HasGiorniDefinition
        End Get
        Set(ByVal value As Boolean)
            _HasGiorniDefinition = value
        End Set
    End Property

    Private _HasDefault As Boolean = False
    Public Property HasDefault() As Boolean
        Get
            Return _HasDefault
        End Get
        Set(ByVal value As Boolean)
            _HasDefault = value
        End Set
    End Property

    Private _HasResiduo As Boolean = False
    Public Property HasResiduo() As Boolean
        Get
            Return _HasResiduo
        End Get
        Set(ByVal value As Boolean)
            _HasResiduo = value
        End Set
    End Property

    Private _ColoreSfondo As String = String.Empty
    Public Property ColoreSfondo() As String
        Get
            Return _ColoreSfondo
        End Get
        Set(ByVal value As String)
            If value <> _ColoreSfondo Then _ColoreSfondo = value
        End Set
    End Property

    Private _ColoreTesto As String = String.Empty
    Public Property ColoreTesto() As String
        Get
            Return _ColoreTesto
        End Get
        Set(ByVal value As String)
            If value <> _ColoreTesto Then _ColoreTesto = value
        End Set
    End Property

End Class
