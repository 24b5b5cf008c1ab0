' Stand-in for the ECClima climate library. It is a plain stand-in: the climate data travel in the
' job file, so nothing is loaded here.

Namespace ECClima

    Public Enum eMesi
        Gennaio = 1
        Febbraio
        Marzo
        Aprile
        Maggio
        Giugno
        Luglio
        Agosto
        Settembre
        Ottobre
        Novembre
        Dicembre
    End Enum

    ''' <summary>
    ''' The kinds of monthly climate data.
    ''' </summary>
    Public Enum eTpGr
        c03TempMedia = 3
    End Enum

    Public Module ItalyLib

        ''' <summary>
        ''' Nothing to load: the climate data come with the job.
        ''' </summary>
        Public Function Initialize() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Initialize does not fail, so there is no error to give.
        ''' </summary>
        Public Function GetLastError() As Exception
            Return Nothing
        End Function

    End Module

    ''' <summary>
    ''' Twelve monthly values of one kind, January first.
    ''' </summary>
    Public Class DatiMesi
        Public Property Grandezza As eTpGr
        Public Property Valori As Single() = New Single(11) {}

        Public Function Valore(ByVal veMese As eMesi) As Single
            Return Valori(veMese - eMesi.Gennaio)
        End Function
    End Class

    ''' <summary>
    ''' The climate data of the job's place.
    ''' </summary>
    Public Class DatiGeografici
        Public Property Mensili As New List(Of DatiMesi)

        ''' <summary>
        ''' The monthly values of the kind veGrandezza, else Nothing.
        ''' </summary>
        Public Function DettagliMensili(ByVal veGrandezza As eTpGr) As DatiMesi
            Return Mensili.Find(Function(lobjDati As DatiMesi) lobjDati.Grandezza = veGrandezza)
        End Function
    End Class

End Namespace
