Imports System.Data
Imports System.Xml

Public Class CostiRicavi

    ''' <summary>
    ''' Supplies PercorsoFilesCostiRicavi, the folder holding one XML file per employee. It must end
    ''' with a directory separator, because file names are appended to it directly.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

#Region " Variables..."

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' Cache of one rate table per employee ID, filled by OpenDataBase and written back by
    ''' SaveTable.
    ''' </summary>
    Private dtCostiRicavi As New Dictionary(Of Integer, DataTable)

#End Region

#Region " Dati Costi/Ricavi "

    ''' <summary>
    ''' Makes sure the employee's table is in the cache. It reads the file when one exists,
    ''' otherwise it creates an empty table with the rate columns. Unless ForceOpening is set, an
    ''' employee already cached is not re-read.
    ''' </summary>
    Public Sub OpenDataBase(ByVal DipendenteID As Integer, Optional ByVal ForceOpening As Boolean = False)
        ' The file is named after the ID padded to five digits: employee 42 uses "00042.xml".
        Dim DbFilePath As String = ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, CChar("0")) & ".xml"
        If Not ForceOpening AndAlso dtCostiRicavi.ContainsKey(DipendenteID) Then
            'Già caricata
        Else
            If FunzioniFiles.File.TestaEsistenza(DbFilePath) Then
                Dim ds As New DataSet
                With ds
                    .ReadXml(DbFilePath)
                    ' The old entry is removed first, because Dictionary.Add throws on an existing
                    ' key during a forced reopen.
                    If dtCostiRicavi.ContainsKey(DipendenteID) Then dtCostiRicavi.Remove(DipendenteID)
                    dtCostiRicavi.Add(DipendenteID, .Tables(0))
                End With
                ' Detaches the loaded table so SaveTable can add it to a new DataSet later.
                ds.Tables.Clear()
                ds.Dispose()
            Else
                ' The indexer both adds and replaces, so a forced reopen with no file leaves an
                ' empty table. Nothing is written until SaveTable runs.
                dtCostiRicavi(DipendenteID) = New DataTable
                With dtCostiRicavi(DipendenteID).Columns
                    .Add("ID", GetType(Integer))
                    .Add("DataDa", GetType(Date))
                    .Add("CommessaID", GetType(Integer))
                    .Add("OrarioID", GetType(Double))
                    .Add("Costo", GetType(Double))
                    .Add("Ricavo", GetType(Double))
                End With
            End If
        End If

    End Sub

    ''' <summary>
    ''' Caches every employee that has a file in the rates folder.
    ''' </summary>
    Public Sub LoadAllCostiRicaviDipendenti()
        For Each DbFilePath As String In System.IO.Directory.GetFiles(ConfigurazioniSoftware.PercorsoFilesCostiRicavi)
            ' Each file name must be a number, such as "00042" giving 42. Any other file in the
            ' folder makes CInt throw.
            OpenDataBase(CInt(System.IO.Path.GetFileNameWithoutExtension(DbFilePath)))
        Next
    End Sub

    ''' <summary>
    ''' Lists all of the employee's rate rows as new objects.
    ''' </summary>
    Public Function GetCostiRicavi_ForDipendente(ByVal DipendenteID As Integer, Optional ByVal DataValidita As Date = Nothing) As List(Of CostoRicavoClass)
        OpenDataBase(DipendenteID)
        Dim toReturn As New List(Of CostoRicavoClass)
        If dtCostiRicavi.ContainsKey(DipendenteID) Then
            ' Newest DataDa first, then by ID and by CommessaID. DataDa, ID and CommessaID are
            ' converted without a null check, so they must always be filled in.
            Dim dv As New DataView(dtCostiRicavi(DipendenteID), String.Empty, "DataDa DESC, ID, CommessaID", DataViewRowState.CurrentRows)
            For Each dvRow As DataRowView In dv
                Dim NewCostoRicavo As New CostoRicavoClass
                With dvRow
                    NewCostoRicavo.DipendenteID = DipendenteID
                    NewCostoRicavo.ID = CInt(.Item("ID"))
                    NewCostoRicavo.DataDa = CDate(.Item("DataDa"))
                    NewCostoRicavo.CommessaID = CInt(.Item("CommessaID"))

                    If .Item("OrarioID") IsNot DBNull.Value Then NewCostoRicavo.OrarioID = CDbl(.Item("OrarioID"))
                    If .Item("Costo") IsNot DBNull.Value Then NewCostoRicavo.Costo = CDbl(.Item("Costo"))
                    If .Item("Ricavo") IsNot DBNull.Value Then NewCostoRicavo.Ricavo = CDbl(.Item("Ricavo"))

                End With
                toReturn.Add(NewCostoRicavo)
            Next
            dv.Dispose()
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Finds the rate in force on DataValidita for the employee and work schedule. A rate for the
    ''' given job order is preferred over a general one, whose CommessaID is -1. When nothing
    ''' matches, the OrariTotaliClass is returned as constructed.
    ''' </summary>
    Public Function GetCostoRicavo_ForDate(ByVal DipendenteID As Integer, ByVal OrarioID As Double, ByVal DataValidita As Date, Optional ByVal CommessaID As Integer = -1) As OrariTotaliClass
        OpenDataBase(DipendenteID)
        Dim toReturn As New OrariTotaliClass
        If dtCostiRicavi.ContainsKey(DipendenteID) Then
            ' DataView expressions take dates between # signs in month/day/year order. With the
            ' default CommessaID of -1, only general rates can match.
            Dim SQLQuery As String = "DataDa <= #" & DataValidita.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "# AND (CommessaID = " & CommessaID & " OR CommessaID = -1) AND OrarioID = " & OrarioID.ToString(Globalization.CultureInfo.InvariantCulture)
            ' The job order's own rates sort before -1, then the most recent start date wins. Rows
            ' (-1, day 1, 20), (5, day 10, 25) and (5, day 20, 30), queried for job 5 on day 15,
            ' leave the first two, and (5, day 10) comes first, giving a cost of 25.
            Dim dv As New DataView(Me.dtCostiRicavi(DipendenteID), SQLQuery, "CommessaID DESC, DataDa DESC, ID", DataViewRowState.CurrentRows)
            If dv.Count > 0 Then
                With dv(0)
                    If .Item("Costo") IsNot DBNull.Value Then
                        toReturn.Costo = CDbl(.Item("Costo"))
                    End If
                    If .Item("Ricavo") IsNot DBNull.Value Then
                        toReturn.Ricavo = CDbl(.Item("Ricavo"))
                    End If

                End With
            End If
            dv.Dispose()
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Applies a batch of edits. Each entry with a positive ID first removes the stored rows with
    ''' that ID, then the entry is re-added unless Elimina is set. Afterwards each affected
    ''' employee's file is written once.
    ''' </summary>
    Public Sub Save(ByVal CostiRicaviToSave As List(Of CostoRicavoClass))
        Dim DipendentiChanged As New List(Of Integer)
        Dim idEliminated As New List(Of String)
        For Each CostoRicavo As CostoRicavoClass In CostiRicaviToSave
            If Not Me.dtCostiRicavi.ContainsKey(CostoRicavo.DipendenteID) Then OpenDataBase(CostoRicavo.DipendenteID)
            If Not DipendentiChanged.Contains(CostoRicavo.DipendenteID) Then DipendentiChanged.Add(CostoRicavo.DipendenteID)
            With Me.dtCostiRicavi(CostoRicavo.DipendenteID)
                'Cancello i record vecchi
                If Not idEliminated.Contains(CostoRicavo.DipendenteID & "_" & CostoRicavo.ID) AndAlso .Rows.Count > 0 AndAlso CostoRicavo.ID > 0 Then
                    For n_row As Integer = .Rows.Count - 1 To 0 Step -1
                        Dim thisRow As DataRow = .Rows(n_row)
                        If CInt(thisRow.Item("ID")) = CostoRicavo.ID Then
                            .Rows.Remove(thisRow)
                        End If
                    Next
                    ' Recorded so later entries with the same employee and ID skip the removal.
                    idEliminated.Add(CostoRicavo.DipendenteID & "_" & CostoRicavo.ID)
                End If
            End With
            ' An entry marked Elimina has only its old rows removed, so it disappears from the
            ' file.
            If Not CostoRicavo.Elimina Then
                Dim NewRow As DataRow = dtCostiRicavi(CostoRicavo.DipendenteID).Rows.Add()
                NewRow.Item("ID") = CostoRicavo.ID
                With NewRow
                    .Item("DataDa") = CostoRicavo.DataDa
                    .Item("CommessaID") = CostoRicavo.CommessaID
                    .Item("OrarioID") = CostoRicavo.OrarioID
                    .Item("Costo") = CostoRicavo.Costo
                    .Item("Ricavo") = CostoRicavo.Ricavo
                End With
            End If
        Next

        For Each DipendenteID As Integer In DipendentiChanged
            SaveTable(DipendenteID)
        Next
    End Sub

    ''' <summary>
    ''' Writes the employee's cached table over the file, schema included, so OpenDataBase gets the
    ''' column types back.
    ''' </summary>
    Private Sub SaveTable(ByVal DipendenteID As Integer)
        Dim ds As New DataSet
        With ds
            .Tables.Add(dtCostiRicavi(DipendenteID))
            .WriteXml(ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, CChar("0")) & ".xml", XmlWriteMode.WriteSchema)
        End With
        ' Detaches the cached table so it can be added to a DataSet again on the next save.
        ds.Tables.Clear()
        ds.Dispose()
    End Sub

    ''' <summary>
    ''' Marks every rate row returned for the employee as Elimina and passes them to Save. It then
    ''' disposes and drops the cached table and deletes the employee's file.
    ''' </summary>
    Public Sub DeleteForDipendente(ByVal DipendenteID As Integer)
        Dim CostiRicavi As List(Of CostoRicavoClass) = Me.GetCostiRicavi_ForDipendente(DipendenteID)
        For Each Costo_Ricavo As CostoRicavoClass In CostiRicavi
            Costo_Ricavo.Elimina = True
        Next
        Save(CostiRicavi)
        If Me.dtCostiRicavi.ContainsKey(DipendenteID) Then Me.dtCostiRicavi(DipendenteID).Dispose()
        Me.dtCostiRicavi.Remove(DipendenteID)
        FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.PercorsoFilesCostiRicavi & DipendenteID.ToString.PadLeft(5, CChar("0")) & ".xml")
    End Sub

    ''' <summary>
    ''' Returns one more than the highest ID in the employee's cached table: IDs 2 and 9 give 10. It
    ''' does not open the file, so OpenDataBase must run first, or 1 is returned.
    ''' </summary>
    Public Function FindFreeCode(ByVal DipendenteID As Integer) As Integer
        If dtCostiRicavi.ContainsKey(DipendenteID) AndAlso dtCostiRicavi(DipendenteID).Rows.Count > 0 Then
            Dim dv As New DataView(dtCostiRicavi(DipendenteID), String.Empty, "ID DESC", DataViewRowState.CurrentRows)
            Return CInt(dv.Item(0).Row("ID")) + 1
        Else
            Return 1
        End If
    End Function

#End Region

End Class

''' <summary>
''' One dated rate row of an employee, and also the unit of work that Save receives.
''' </summary>
Public Class CostoRicavoClass

    Private _DipendenteID As Integer = 0
    Private _ID As Integer = 0
    Private _DataDa As Date = Nothing
    ''' <summary>
    ''' -1 marks a rate that applies to every job order, as the query in GetCostoRicavo_ForDate
    ''' expects.
    ''' </summary>
    Private _CommessaID As Integer = -1
    Private _OrarioID As Double = 0
    Private _Costo As Double = 0
    Private _Ricavo As Double = 0
    ''' <summary>
    ''' When set, Save removes the row with this ID and does not write it back.
    ''' </summary>
    Private _Elimina As Boolean = False

    Public Property DipendenteID() As Integer
        Get
            Return _DipendenteID
        End Get
        Set(ByVal value As Integer)
            If value <> _DipendenteID Then
                _DipendenteID = value
            End If
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Public Property DataDa() As Date
        Get
            Return _DataDa
        End Get
        Set(ByVal value As Date)
            _DataDa = value
        End Set
    End Property

    Public Property CommessaID() As Integer
        Get
            Return _CommessaID
        End Get
        Set(ByVal value As Integer)
            _CommessaID = value
        End Set
    End Property

    Public Property OrarioID() As Double
        Get
            Return _OrarioID
        End Get
        Set(ByVal value As Double)
            _OrarioID = value
        End Set
    End Property

    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property

    Public Property Ricavo() As Double
        Get
            Return _Ricavo
        End Get
        Set(ByVal value As Double)
            _Ricavo = value
        End Set
    End Property

    Public Property Elimina() As Boolean
        Get
            Return _Elimina
        End Get
        Set(ByVal value As Boolean)
            If value <> _Elimina Then
                _Elimina = value
            End If
        End Set
    End Property

End Class
