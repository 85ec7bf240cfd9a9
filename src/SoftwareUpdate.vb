' Decides, from the days since the last recorded check, whether to ask the product web site for a
' newer release, and offers the user the update. A forced check tests at once. After more than 180
' days it tests when the site is reachable, and otherwise keeps asking whether to retry. After
' more than 10 days it tests silently, and only when the site is reachable. TestAggiornamento does
' the request and the prompts, and Salva_TestAggiornamento stores the check date.
Option Explicit On
Option Strict On

Imports System.Windows.Forms

Public Class SoftwareUpdate

#Region "Declarations"

    ''' <summary>
    ''' Must be assigned before CheckForNewUpdates; it supplies the site address, the messages, the
    ''' options and the check date.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly FunzioniWeb As New FunzioniComuni.GestioneWeb

    Public ReadOnly Property HasUpdates() As Boolean
        Get
            Return _HasUpdates
        End Get
    End Property
    Private _HasUpdates As Boolean = False

#End Region

#Region "Methods and Functions"

    ''' <summary>
    ''' For example, a last check 200 days ago takes the first branch, 30 days the second, and 5
    ''' days does nothing. The date is stored only after a successful test, so a failed test is
    ''' retried on the next call. The one exception is the unreachable-site prompt, which stores the
    ''' date whatever the user chooses.
    ''' </summary>
    Public Function CheckForNewUpdates(Optional ByVal ForceCheck As Boolean = False) As Boolean
        Try

            If ForceCheck = True Then
                If TestAggiornamento() = True Then
                    Salva_TestAggiornamento()
                End If
                ' Exit Try skips the day-count logic and goes straight to the Return.
                Exit Try
            End If

            Dim Days As Long = DateDiff(DateInterval.Day, ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti, Now)

            If Days > 180L Then

                If FunzioniWeb.WebSiteIsAvailable("http://" & ConfigurazioniSoftware.Constants.Site.WebUrl) = True Then
                    If TestAggiornamento() = True Then
                        Salva_TestAggiornamento()
                    End If
                Else
                    ' Choosing No ends the prompt. Choosing Yes while the site is still down shows
                    ' a connection error and asks again. Choosing Yes once the site answers runs
                    ' the test and leaves the loop either way, showing message 139 if the test
                    ' failed.
                    Do
                        Select Case MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua.Item(136) & System.Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua.Item(137) & System.Environment.NewLine & System.Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(138), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                            Case System.Windows.Forms.DialogResult.No
                                Exit Do
                            Case System.Windows.Forms.DialogResult.Yes
                                If FunzioniWeb.WebSiteIsAvailable("http://" & ConfigurazioniSoftware.Constants.Site.WebUrl) = False Then
                                    With ConfigurazioniSoftware
                                        MessageBox.Show(.DescrizioniInLingua(.Constants.Messages.Connessione), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End With
                                Else
                                    If TestAggiornamento() = True Then
                                        Exit Do
                                    Else
                                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(139), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Exit Do
                                    End If
                                End If
                        End Select
                    Loop
                    Salva_TestAggiornamento()
                End If

            ElseIf Days > 10L Then
                If FunzioniWeb.WebSiteIsAvailable("http://" & ConfigurazioniSoftware.Constants.Site.WebUrl) = True Then
                    If TestAggiornamento() = True Then
                        Salva_TestAggiornamento()
                    End If
                End If
            End If

        Catch ex As Exception
        Finally
        End Try
        ' An exception raised inside the Try is swallowed, and the method returns whatever
        ' HasUpdates holds at that point.
        Return HasUpdates
    End Function

    ''' <summary>
    ''' Returns True when the request and the header comparison complete, whether or not a new
    ''' release exists. It returns False on any exception, such as the 10-second timeout, or a
    ''' missing RELEASE header, where Get returns Nothing and Trim throws.
    ''' </summary>
    Private Function TestAggiornamento() As Boolean

        Try
            With ConfigurazioniSoftware

                Dim aUri As New Uri("http://" & .Constants.Site.WebUrl & "/Downloads2009/Release_" & ConfigurazioniSoftware.Constants.Application.NomeSoftware & ".php")
                Dim aRequest As Net.WebRequest = Net.WebRequest.Create(aUri)
                aRequest.Timeout = 10000
                Dim aResponse As Net.WebResponse = aRequest.GetResponse

                ' Any difference between the strings counts as an update; there is no ordering of
                ' versions.
                If .Constants.Application.Release <> aResponse.Headers.Get("RELEASE").Trim Then
                    If MessageBox.Show(.DescrizioniInLingua(140) & Environment.NewLine & .DescrizioniInLingua(141), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                        MessageBox.Show(.DescrizioniInLingua(142) & Environment.NewLine & .DescrizioniInLingua(143), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        ' Italian users get the update page, with the product name and the escaped
                        ' user email in the query; everyone else gets the installer URL opened
                        ' directly.
                        If .CurrentOptions.LinguaUtente = "ITALIANO" Then
                            Dim SbUrl As New Text.StringBuilder
                            SbUrl.Append("http://" & .Constants.Site.WebUrl & "/it/update.aspx?")
                            SbUrl.Append("p=" & .Constants.Application.NomeSoftware)
                            SbUrl.Append("&Email=" & Uri.EscapeDataString(.CurrentUser.Mail))
                            Process.Start(SbUrl.ToString)
                        Else
                            Process.Start("http://" & .Constants.Site.WebUrl & "/downloads2009/updates/" & ConfigurazioniSoftware.Constants.Application.NomeSoftware & ".exe")
                        End If
                        ' Set only when the user accepts the update, so declining leaves
                        ' HasUpdates False.
                        _HasUpdates = True
                    End If
                End If
                aResponse.Close()

            End With
            Return True

        Catch ex As Exception
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Stamps Now and saves the options, so the 10- and 180-day intervals restart from this moment.
    ''' </summary>
    Private Sub Salva_TestAggiornamento()
        ConfigurazioniSoftware.CurrentOptions.DataTestAggiornamenti = Now
        ConfigurazioniSoftware.CurrentOptions.Save()
    End Sub

#End Region

End Class
