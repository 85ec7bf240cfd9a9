Option Explicit On
Imports Configurazioni
Imports FunzioniComuni

Public Class Lingue

  Public ConfigurazioniSoftware As ConfigurazioniSoftware
  Private ReadOnly FunzioniFiles As New GestioneFiles
  Private ReadOnly NomeXML As String = "Lingue.xml"
  ''' <summary>
  ''' PercorsoFilesXML is joined to the file name by plain concatenation, so it must end with a
  ''' path separator. ConfigurazioniSoftware must be assigned before any load, or this property
  ''' throws.
  ''' </summary>
  Private ReadOnly Property FileArchivio() As String
    Get
      Return Me.ConfigurazioniSoftware.PercorsoFilesXML & Me.NomeXML
    End Get
  End Property

  ''' <summary>
  ''' Returns an empty list when the file does not exist. Otherwise it returns one entry per row
  ''' of the Lingue table, with ID from Progressivo and the trimmed LINGUA text.
  ''' </summary>
  Public Function Load() As List(Of GenericListClass)
    Dim Lista As New List(Of GenericListClass)
    If Me.FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) Then
      Dim ds As New DataSet
      Dim dt As DataTable
      With ds
        .ReadXml(Me.FileArchivio)
        dt = .Tables("Lingue")
      End With

      Dim Elemento As GenericListClass
      Dim dr As DataRow
      For Each dr In dt.Rows
        Elemento = New GenericListClass
        Elemento.ID = CInt(dr("Progressivo"))
        Elemento.Descrizione = dr("LINGUA").ToString.Trim
        Lista.Add(Elemento)
      Next
      dt.Dispose()
      ds.Dispose()
    End If
    Return Lista
  End Function

  Public Function LoadDescrizioni() As Dictionary(Of Integer, String)
    Dim Lista As New Dictionary(Of Integer, String)
    If Not Me.FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) Then Return Lista
    Dim ds As New DataSet
    Dim dtLingue As DataTable
    Dim dtDescr As DataTable
    With ds
      .ReadXml(Me.FileArchivio)
      dtLingue = .Tables("Lingue")
      dtDescr = .Tables("Descrizioni")
    End With
    Dim LinguaSelezionata As String = ""
    Dim dr As DataRow
    Dim drDescr As DataRow
    For Each dr In dtLingue.Rows
      ' Matches the user language case-insensitively. The matching row's Progressivo picks which
      ' Descrizioni column to read, so Progressivo 2 selects column Lingua2.
      If dr("LINGUA").ToString.ToUpper = Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente.ToUpper() Then
        LinguaSelezionata = "Lingua" & dr("Progressivo").ToString
        Exit For
      End If
    Next
    ' With no matching language, the first language column is used.
    If LinguaSelezionata = String.Empty Then LinguaSelezionata = "Lingua1"
    For Each drDescr In dtDescr.Rows
      ' Dictionary.Add throws on a repeated key, so Progressivo must be unique in Descrizioni.
      Lista.Add(CInt(drDescr("Progressivo")), drDescr(LinguaSelezionata).ToString)
    Next

    dtLingue.Dispose()
    dtDescr.Dispose()
    ds.Dispose()
    Return Lista
  End Function

End Class
