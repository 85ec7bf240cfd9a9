Option Explicit On


''' <summary>
''' Holds one employee's personal and employment data. String fields start empty, except Cognome
''' and Nome, which start as Nothing. The three dates use Date.MinValue to mean "not set", and
''' IsAttivo relies on that.
''' </summary>
Public Class DipendenteClass

    Private _Codice As Integer = 0
    Private _Cognome As String
    Private _Nome As String
    Private _Foto As String = String.Empty
    Private _DataAssunzione As DateTime = Date.MinValue
    Private _DataLicenziamento As DateTime = Date.MinValue
    Private _DataNascita As DateTime = Date.MinValue
    Private _TipoAssunzione As Integer = 0
    Private _Matricola As String = String.Empty
    Private _Livello As String = String.Empty
    Private _Qualifica As String = String.Empty
    Private _AutorizzazioneSubAppalto As String = String.Empty
    Private _GeneralitaCommittente As String = String.Empty

    Public Property Codice As Integer
        Set(ByVal value As Integer)
            If Not (value = Me._Codice) Then Me._Codice = value
        End Set
        Get
            Return Me._Codice
        End Get
    End Property
    Public Property Cognome As String
        Set(ByVal value As String)
            ' VB string equality treats Nothing and an empty string as equal. So assigning
            ' String.Empty while _Cognome is still Nothing leaves it Nothing, and the same
            ' holds for every string setter in this class.
            If Not (value = Me._Cognome) Then Me._Cognome = value
        End Set
        Get
            Return Me._Cognome
        End Get
    End Property
    Public Property Nome As String
        Set(ByVal value As String)
            If Not (value = Me._Nome) Then Me._Nome = value
        End Set
        Get
            Return Me._Nome
        End Get
    End Property
    Public ReadOnly Property NomeCompleto As String
        Get
            ' The & operator turns Nothing into an empty string. With neither part set the
            ' result is a single space, and with only Cognome set it ends with a trailing
            ' space.
            Return Me._Cognome & " " & Me._Nome
        End Get
    End Property
    Public Property Foto As String
        Set(ByVal value As String)
            If Not (value = Me._Foto) Then Me._Foto = value
        End Set
        Get
            Return Me._Foto
        End Get
    End Property
    Public Property DataAssunzione As DateTime
        Set(ByVal value As DateTime)
            ' Dates are assigned without any comparison. Date.MinValue here means no hire
            ' date, and IsAttivo then treats the employee as hired from the start.
            Me._DataAssunzione = value
        End Set
        Get
            Return Me._DataAssunzione
        End Get
    End Property
    Public Property DataLicenziamento As DateTime
        Set(ByVal value As DateTime)
            ' Date.MinValue means not terminated, and IsAttivo then places no upper bound on
            ' the active period.
            Me._DataLicenziamento = value
        End Set
        Get
            Return Me._DataLicenziamento
        End Get
    End Property
    Public Property DataNascita As DateTime
        Set(ByVal value As DateTime)
            Me._DataNascita = value
        End Set
        Get
            Return Me._DataNascita
        End Get
    End Property
    ''' <summary>
    ''' A plain numeric code with 0 as default; nothing in this class interprets its values.
    ''' </summary>
    Public Property TipoAssunzione As Integer
        Set(ByVal value As Integer)
            If Not (value = Me._TipoAssunzione) Then Me._TipoAssunzione = value
        End Set
        Get
            Return Me._TipoAssunzione
        End Get
    End Property
    Public Property Matricola As String
        Set(ByVal value As String)
            If Not (value = Me._Matricola) Then Me._Matricola = value
        End Set
        Get
            Return Me._Matricola
        End Get
    End Property
    Public Property Livello As String
        Set(ByVal value As String)
            If Not (value = Me._Livello) Then Me._Livello = value
        End Set
        Get
            Return Me._Livello
        End Get
    End Property
    Public Property Qualifica As String
        Set(ByVal value As String)
            If Not (value = Me._Qualifica) Then Me._Qualifica = value
        End Set
        Get
            Return Me._Qualifica
        End Get
    End Property
    Public Property AutorizzazioneSubAppalto As String
        Set(ByVal value As String)
            If Not (value = Me._AutorizzazioneSubAppalto) Then Me._AutorizzazioneSubAppalto = value
        End Set
        Get
            Return Me._AutorizzazioneSubAppalto
        End Get
    End Property
    Public Property GeneralitaCommittente As String
        Set(ByVal value As String)
            If Not (value = Me._GeneralitaCommittente) Then Me._GeneralitaCommittente = value
        End Set
        Get
            Return Me._GeneralitaCommittente
        End Get
    End Property

    ''' <summary>
    ''' A default indexed property, so an instance can be queried as dipendente(someDate). Both
    ''' bounds are inclusive: hired on day 10 and terminated on day 20 of a month means active
    ''' on days 10 through 20 and inactive on day 21.
    ''' </summary>
    Default Public ReadOnly Property IsAttivo(ByVal DataConsiderata As DateTime) As Boolean
        Get
            If (Me.DataAssunzione = Date.MinValue OrElse Me.DataAssunzione <= DataConsiderata) AndAlso (Me.DataLicenziamento = Date.MinValue OrElse Me.DataLicenziamento >= DataConsiderata) Then
                Return True
            ElseIf Me.DataAssunzione = Me.DataLicenziamento AndAlso Me.DataAssunzione = DataConsiderata Then
                Return True
            End If
            Return False
        End Get
    End Property
End Class


''' <summary>
''' Plain holder for an hours-and-minutes amount tied to a CommessaCodice, a CodiceOrario and a
''' Giorno. CodiceOrario is a Double, the same type as OrarioConfigurazioneClass.Codice. No
''' setter checks ranges, so Ore and Minuti are stored exactly as given.
''' </summary>
Public Class OrarioStandardClass

    Private _CommessaCodice As Integer = 0
    Property CommessaCodice As Integer
        Set(ByVal Value As Integer)
            _CommessaCodice = Value
        End Set
        Get
            Return _CommessaCodice
        End Get
    End Property
    Private _CodiceOrario As Double = 0.0
    Property CodiceOrario As Double
        Set(ByVal Value As Double)
            _CodiceOrario = Value
        End Set
        Get
            Return _CodiceOrario
        End Get
    End Property
    Private _Giorno As Integer = 0
    Property Giorno As Integer
        Set(ByVal Value As Integer)
            _Giorno = Value
        End Set
        Get
            Return _Giorno
        End Get
    End Property
    Private _Ore As Integer = 0
    Property Ore As Integer
        Set(ByVal Value As Integer)
            _Ore = Value
        End Set
        Get
            Return _Ore
        End Get
    End Property
    Private _Minuti As Integer = 0
    Property Minuti As Integer
        Set(ByVal Value As Integer)
            _Minuti = Value
        End Set
        Get
            Return _Minuti
        End Get
    End Property

End Class


''' <summary>
''' Holds an amount of days, hours and minutes between DataDa and DataA for one OrarioCodice.
''' Both dates default to Date.MinValue, and nothing checks that DataDa comes before DataA or
''' carries Minuti above 59 into hours.
''' </summary>
Public Class OrarioResiduoClass
    Private _DataDa As Date = Date.MinValue
    Property DataDa As Date
        Set(ByVal Value As Date)
            _DataDa = Value
        End Set
        Get
            Return _DataDa
        End Get
    End Property

    Private _DataA As Date = Date.MinValue
    Property DataA As Date
        Set(ByVal Value As Date)
            _DataA = Value
        End Set
        Get
            Return _DataA
        End Get
    End Property

    Private _OrarioCodice As Double = 0.0
    Property OrarioCodice As Double
        Set(ByVal Value As Double)
            _OrarioCodice = Value
        End Set
        Get
            Return _OrarioCodice
        End Get
    End Property

    ''' <summary>
    ''' There is no initializer, but a Double field still starts at 0; Giorni is fractional, so
    ''' partial days can be stored.
    ''' </summary>
    Private _Giorni As Double
    Property Giorni As Double
        Set(ByVal Value As Double)
            If Not Value = _Giorni Then _Giorni = Value
        End Set
        Get
            Return _Giorni
        End Get
    End Property

    Private _Ore As Integer = 0
    Property Ore As Integer
        Set(ByVal Value As Integer)
            If Not Value = _Ore Then _Ore = Value
        End Set
        Get
            Return _Ore
        End Get
    End Property

    Private _Minuti As Integer = 0
    Property Minuti As Integer
        Set(ByVal Value As Integer)
            If Not Value = _Minuti Then _Minuti = Value
        End Set
        Get
            Return _Minuti
        End Get
    End Property

End Class
