Option Explicit On


''' <summary>
''' Pairs a free-text Descrizione with the FileName of an employee attachment. Both start as
''' empty strings, and the setters store any value without checks.
''' </summary>
Public Class AllegatoDipendenteClass

    Private _Descrizione As String = String.Empty
    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal value As String)
            _Descrizione = value
        End Set
    End Property

    Private _FileName As String = String.Empty
    Property FileName() As String
        Set(ByVal value As String)
            _FileName = value
        End Set
        Get
            Return _FileName
        End Get
    End Property
End Class
