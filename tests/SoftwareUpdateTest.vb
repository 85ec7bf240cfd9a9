''' <summary>
''' Checks when CheckForNewUpdates queries the update site and when it saves the last-check date.
''' Each test points the site URL at a local port, optionally serving a given release from
''' SitoAggiornamenti on a background thread. Controlla backdates the saved last check and runs the
''' check, and a fresh configuration read from the same folder shows whether a new date was saved. A
''' forced check or a check after thirty days reaches the site and records the date, a five-day-old
''' check does not query it, and a failed query thirty days on records nothing.
''' </summary>
Public Class SoftwareUpdateTest

    Private ReadOnly Configurazione As Configurazioni.ConfigurazioniSoftware = NuovaConfigurazione()

    ''' <summary>
    ''' Points the update site at a free port of this machine, where the site's stand-in answers
    ''' with the given release, or where nothing listens when none is given.
    ''' </summary>
    Private Sub PuntaAlSito(Optional ByVal Release As String = Nothing)
        ' Port 0 lets the system choose a free port, which is read and released so the site can
        ' bind it.
        Dim Libera As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libera.Start()
        Dim Porta As Integer = CType(Libera.LocalEndpoint, Net.IPEndPoint).Port
        Libera.Stop()
        Configurazione.Constants.Site.WebUrl = "localhost:" & Porta
        If Release Is Nothing Then Return
        ' A background thread does not keep the test process alive after the tests finish.
        Dim Sito As New Threading.Thread(Sub() SitoAggiornamenti.Main({Porta.ToString, Release})) With {.IsBackground = True}
        Sito.Start()
        ' Waits up to 50 × 100 ms for the site to accept a connection; after that it returns
        ' without failing.
        For Tentativo As Integer = 1 To 50
            Try
                Using Prova As New Net.Sockets.TcpClient("localhost", Porta)
                End Using
                Return
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Function Controlla(ByVal GiorniDallUltimoControllo As Integer, Optional ByVal ForceCheck As Boolean = False) As Boolean
        ' The backdated date is saved so it persists in the configuration files.
        Configurazione.CurrentOptions.DataTestAggiornamenti = Now.AddDays(-GiorniDallUltimoControllo)
        Configurazione.CurrentOptions.Save()
        Return New SoftwareUpdate With {.ConfigurazioniSoftware = Configurazione}.CheckForNewUpdates(ForceCheck)
    End Function

    ''' <summary>
    ''' A new configuration over the same XML folder shows only what CheckForNewUpdates actually
    ''' saved.
    ''' </summary>
    Private Function UltimoControlloSalvato() As Date
        Return New Configurazioni.ConfigurazioniSoftware With {.PercorsoFilesXML = Configurazione.PercorsoFilesXML}.CurrentOptions.DataTestAggiornamenti
    End Function

    <Fact>
    Public Sub UnControlloForzatoSullaStessaReleaseRegistraLaData()
        PuntaAlSito(Configurazione.Constants.Application.Release)
        ' The site offers the release already running, so no update is reported, yet the date is
        ' still recorded.
        Assert.False(Controlla(1, ForceCheck:=True))
        Assert.InRange(UltimoControlloSalvato, Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub IlSitoSiInterrogaSoloDopoDieciGiorni()
        PuntaAlSito(Configurazione.Constants.Application.Release)
        Assert.False(Controlla(5))
        ' The date still shows the five-day-old check, so the site was not queried.
        Assert.True(UltimoControlloSalvato < Now.AddDays(-4))
        Assert.False(Controlla(30))
        Assert.InRange(UltimoControlloSalvato, Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub SenzaSitoUnControlloEntroCentottantaGiorniNonRegistraNulla()
        PuntaAlSito()
        Assert.False(Controlla(30))
        Assert.True(UltimoControlloSalvato < Now.AddDays(-29))
    End Sub

End Class
