' Stand-in for the update site, which can't be had here. It listens on this machine at the port
' given first on its command line, answers every request, and answers
' /Downloads2009/Release_<name>.php with the header RELEASE set to the release given second.
' Start: mono SitoAggiornamenti.exe 8089 1.1

Public Module SitoAggiornamenti

    Public Sub Main(ByVal Argomenti As String())
        Dim Porta As String = Argomenti(0)
        Dim Release As String = Argomenti(1)
        Dim Ascoltatore As New System.Net.HttpListener
        Ascoltatore.Prefixes.Add("http://localhost:" & Porta & "/")
        Ascoltatore.Start()
        Console.WriteLine("Update site on localhost:" & Porta & ", release " & Release)
        Do
            Dim Contesto As System.Net.HttpListenerContext = Ascoltatore.GetContext()
            With Contesto.Request.Url.AbsolutePath
                If .StartsWith("/Downloads2009/Release_") AndAlso .EndsWith(".php") Then Contesto.Response.AddHeader("RELEASE", Release)
            End With
            Contesto.Response.Close()
        Loop
    End Sub

End Module
