' Stand-in for the outside library FunzioniComuni: only the members that CommonObj calls.

Namespace FunzioniComuni

    Public Class GestioneFiles
        Public ReadOnly File As New FileClass
        Public ReadOnly Directory As New DirectoryClass

        Public Class FileClass
            Public Function TestaEsistenza(ByVal Percorso As String) As Boolean
                Return System.IO.File.Exists(Percorso)
            End Function

            Public Sub Delete(ByVal Percorso As String)
                System.IO.File.Delete(Percorso)
            End Sub
        End Class

        Public Class DirectoryClass
            ''' <summary>
            ''' Makes the folder when it is missing.
            ''' </summary>
            Public Sub Create(ByVal Percorso As String)
                System.IO.Directory.CreateDirectory(Percorso)
            End Sub
        End Class
    End Class

    Public Class FormattaStringhe
        ''' <summary>
        ''' The rightmost Lunghezza characters of Testo.
        ''' </summary>
        Public Function Stringa_Destra(ByVal Testo As String, ByVal Lunghezza As Integer) As String
            Return Right(Testo, Lunghezza)
        End Function
    End Class

    Public Class GestioneWeb
        ''' <summary>
        ''' True when a request to the address gets any answer, an error page included; False when
        ''' none comes within five seconds.
        ''' </summary>
        Public Function WebSiteIsAvailable(ByVal Url As String) As Boolean
            Dim Richiesta As System.Net.WebRequest = System.Net.WebRequest.Create(Url)
            Richiesta.Timeout = 5000
            Try
                Richiesta.GetResponse().Close()
                Return True
            Catch ex As System.Net.WebException
                Return ex.Response IsNot Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' One entry of a pick list.
    ''' </summary>
    Public Class GenericListClass
        Public Property ID As Integer
        Public Property Descrizione As String = String.Empty
    End Class

End Namespace
