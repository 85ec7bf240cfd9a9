''' <summary>
''' A new data folder that starts from the archives shipped with the library, and the settings
''' that point at it, with the texts of the user's language loaded as a caller loads them.
''' </summary>
Public Module Archivio

    Public Function NuovaConfigurazione() As Configurazioni.ConfigurazioniSoftware
        Dim Cartella As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(Cartella & "CostiRicavi")
        For Each FileArchivio As String In IO.Directory.GetFiles(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Archivi"))
            IO.File.Copy(FileArchivio, Cartella & IO.Path.GetFileName(FileArchivio))
        Next
        Dim Configurazione As New Configurazioni.ConfigurazioniSoftware With {.PercorsoFilesDB = Cartella, .PercorsoFilesXML = Cartella,
            .PercorsoFilesCostiRicavi = Cartella & "CostiRicavi" & IO.Path.DirectorySeparatorChar}
        Configurazione.DescrizioniInLingua = New Lingue With {.ConfigurazioniSoftware = Configurazione}.LoadDescrizioni
        Return Configurazione
    End Function

    ''' <summary>
    ''' Writes a table with its schema, as the library writes its archives.
    ''' </summary>
    Public Sub ScriviTabella(ByVal NomeFile As String, ByVal Tabella As DataTable)
        Dim ds As New DataSet
        ds.Tables.Add(Tabella)
        ds.WriteXml(NomeFile, XmlWriteMode.WriteSchema)
        ds.Tables.Clear()
    End Sub

End Module
