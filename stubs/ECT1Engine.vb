' Stand-in for the ECT1Engine calculation engine. The physics is not rebuilt: the job file that the
' .e00 archive unpacks (Progetto.xml, read with XmlSerializer) carries the job and the results of
' its last calculation; Compute checks that the job can be computed and joins the results to it.

Namespace ECT1Engine

    ''' <summary>
    ''' Reads the job file of a source folder into a Progetto.
    ''' </summary>
    Public Class oledbProgetto

        Public Const JOB_FILENAME As String = "Progetto.xml"

        Private mstrPathName As String
        Private mexLastError As Exception

        ''' <summary>
        ''' False, with the reason in GetLastError, when vstrFolder holds no job file.
        ''' </summary>
        Public Function OpenConnection(ByVal vstrFolder As String) As Boolean

            mstrPathName = Path.Combine(vstrFolder, JOB_FILENAME)
            If Not File.Exists(mstrPathName) Then
                mexLastError = New FileNotFoundException("Lavoro non trovato: " & mstrPathName)
                Return False
            End If
            Return True

        End Function

        ''' <summary>
        ''' Fills robjProgetto from the job file. False, with the reason in GetLastError, when the file
        ''' can't be read.
        ''' </summary>
        Public Function Load(ByVal robjProgetto As Progetto) As Boolean

            Try
                Dim lobjLetto As Progetto
                Using lstmJob As FileStream = File.OpenRead(mstrPathName)
                    lobjLetto = CType(New XmlSerializer(GetType(Progetto)).Deserialize(lstmJob), Progetto)
                End Using
                For Each lpiProp As Reflection.PropertyInfo In GetType(Progetto).GetProperties()
                    lpiProp.SetValue(robjProgetto, lpiProp.GetValue(lobjLetto, Nothing), Nothing)
                Next
                Return True
            Catch ex As Exception
                mexLastError = ex
                Return False
            End Try

        End Function

        Public Function GetLastError() As Exception
            Return mexLastError
        End Function

        Public Sub CloseConnection()
            mstrPathName = Nothing
        End Sub

    End Class

    Public Class Progetto

        Public Property PrjSettings As New PrjSettings()
        Public Property CommittDescr As String = ""
        Public Property CommittIndir As String = ""
        Public Property EdificioDescr As String = ""
        Public Property EdificioIndir As String = ""
        Public Property StudioDescr As String = ""
        Public Property StudioIndir As String = ""
        Public Property DatiClima As New DatiClima()
        Public Property ElementiTermici As New List(Of ElementoTermico)
        Public Property ZoneClimatizzate As New List(Of ZonaClimatizzata)
        Public Property Ombreggiamenti As New List(Of Ombreggiamento)
        Public Property CalcPowerWin As New Potenza_invernale.CalcPowerWin()
        Public Property CalcEnergyWin As New Energia_invernale_estiva.CalcEnergy()
        Public Property CalcPowerSum As New Potenza_estiva.CalcPowerSum()

        ''' <summary>
        ''' Every room of every zone, each joined to its zone.
        ''' </summary>
        Public Function LocaliClimatizzati() As IList(Of LocaleClimatizzato)

            Dim llstLocali As New List(Of LocaleClimatizzato)
            For Each lZona As ZonaClimatizzata In ZoneClimatizzate
                For Each lLocale As LocaleClimatizzato In lZona.Locali
                    lLocale.ZonaClimatizzata = lZona
                    llstLocali.Add(lLocale)
                Next
            Next
            Return llstLocali

        End Function

        ''' <summary>
        ''' False, with the reason in rstrMsg, when the job has no room to compute.
        ''' </summary>
        Friend Function CheckLocali(ByRef rstrMsg As String) As Boolean

            If LocaliClimatizzati().Count = 0 Then
                rstrMsg = "Nessun locale climatizzato nel lavoro."
                Return False
            End If
            Return True

        End Function

    End Class

    Public Class PrjSettings
        Public Property CoeffSicuzInv As Single
        Public Property CoeffSicuzEst As Single
        ''' <summary>
        ''' Enables the summer power calculation.
        ''' </summary>
        Public Property AbilEstPot As Boolean
    End Class

    Public Class DatiClima
        Public Property TempEstAdottata As Single
        Public Property TempEstProg As Single
        Public Property DatiGeo As New ECClima.DatiGeografici()
    End Class

    <XmlInclude(GetType(StrutturaOpaca)), XmlInclude(GetType(StrutturaTrasparente)), XmlInclude(GetType(PonteTermico))> _
    Public MustInherit Class ElementoTermico
        Public Property Key As Integer
        Public Property Numero As Integer
        Public Property Descrizione As String = ""
        Public Property TipoElem As CalcoliStratigrafia.eTipoElem
        Public Property TipoTrasm As CalcoliStratigrafia.eTipoTrasm
        Public Property Ue As Single
        ''' <summary>
        ''' Set when the structure is known by its Ue alone, without layers.
        ''' </summary>
        Public Property DatiNoti As Boolean
    End Class

    Public Class StrutturaOpaca
        Inherits ElementoTermico
        Public Property Spessore As Single
        Public Property Up As Single
        Public Property PortaOpaca As Boolean
        Public Property Stratigrafia As New List(Of Strato)
    End Class

    Public Class StrutturaTrasparente
        Inherits ElementoTermico
        Public Property L As Single
        Public Property H As Single
        Public Property Hsop As Single
        Public Property IdSottoF As Integer
        Public Property Hsott As Single
        Public Property IdCass As Integer
        Public Property Hcass As Single
    End Class

    Public Class PonteTermico
        Inherits ElementoTermico
    End Class

    Public Class Ombreggiamento
        Public Property Key As Integer
        Public Property Numero As Integer
        Public Property Descrizione As String = ""
    End Class

    Public Class ZonaClimatizzata
        Public Property Key As Integer
        Public Property Numero As Integer
        Public Property Locali As New List(Of LocaleClimatizzato)
    End Class

    Public Class LocaleClimatizzato
        Public Property Key As Integer
        Public Property Numero As Integer
        Public Property Descrizione As String = ""
        Public Property CalcoloIE As Energia_invernale_estiva.eCalcIE
        Public Property Hn As Single
        Public Property SPn As Single
        Public Property Cooling As New DatiEstivi()
        Public Property Heating As New DatiInvernali()

        ''' <summary>
        ''' The zone that holds the room, set by Progetto.LocaliClimatizzati.
        ''' </summary>
        <XmlIgnore()> _
        Public Property ZonaClimatizzata As ZonaClimatizzata

        Public ReadOnly Property NumeroZona As Integer
            Get
                Return ZonaClimatizzata.Numero
            End Get
        End Property
    End Class

    Public Class DatiEstivi
        Public Property TempIntBSecco As Single
        Public Property N_e As Single
    End Class

    Public Class DatiInvernali
        Public Property θint_p As Single
    End Class

End Namespace

Namespace ECT1Engine.Energia_invernale_estiva

    Public Enum eCalcIE
        NonClimatizzato
        Invernale
        Estivo
    End Enum

    ''' <summary>
    ''' The winter energy results of the job, one entry per zone.
    ''' </summary>
    Public Class CalcEnergy

        Public Property Results As New Valvano.EcBindingList(Of DtEnergyZoneRes)

        Public Function Compute(ByVal vobjProgetto As Progetto, ByRef rstrMsg As String) As Boolean
            Return vobjProgetto.CheckLocali(rstrMsg)
        End Function

        Public Class DtEnergyZoneRes
            Public Property KeyZona As Integer
            Public Property Results As New Valvano.EcBindingList(Of DtEnergyZoneResMese)
        End Class

        Public Class DtEnergyZoneResMese
            Public Property Mese As ECClima.eMesi
            Public Property ggMese As Single
            Public Property Qht As Single
        End Class

    End Class

End Namespace

Namespace ECT1Engine.Potenza_invernale

    ''' <summary>
    ''' The winter power results of the job, one entry per room that has one.
    ''' </summary>
    Public Class CalcPowerWin

        Public Property Rooms As New Valvano.EcBindingList(Of DtPowerRoomRes)

        Public Function Compute(ByVal vobjProgetto As Progetto, ByRef rstrMsg As String) As Boolean
            Return vobjProgetto.CheckLocali(rstrMsg)
        End Function

        Public Class DtPowerRoomRes
            Public Property KeyLoc As Integer
            Public Property ΦtrA As Single
            Public Property ΦtrT As Single
            Public Property ΦtrU As Single
            Public Property ΦtrN As Single
            Public Property ΦtrG As Single
            Public Property Φve As Single
            Public Property Φrh As Single
        End Class

    End Class

End Namespace

Namespace ECT1Engine.Potenza_estiva

    ''' <summary>
    ''' The tables the summer calculation reads; the stand-in has none to hold.
    ''' </summary>
    Public Class DatiCalcoloPotenzaEstiva
    End Class

    ''' <summary>
    ''' The summer power results of the job, month by month.
    ''' </summary>
    Public Class CalcPowerSum

        Public Property TableLib As DatiCalcoloPotenzaEstiva
        Public Property MesiRisultati As New List(Of CMeseRis)

        ''' <summary>
        ''' False, with the reason in rstrMsg, without TableLib or rooms. Joins each room result to
        ''' its room.
        ''' </summary>
        Public Function Compute(ByVal vobjProgetto As Progetto, ByRef rstrMsg As String) As Boolean

            If TableLib Is Nothing Then
                rstrMsg = "Tabelle del calcolo estivo mancanti."
                Return False
            End If
            If Not vobjProgetto.CheckLocali(rstrMsg) Then
                Return False
            End If

            Dim llstLocali As IList(Of LocaleClimatizzato) = vobjProgetto.LocaliClimatizzati()
            For Each lMese As CMeseRis In MesiRisultati
                For Each lLocaleRis As CLocaleRis In lMese.LocaliEdificio
                    lLocaleRis.Locale = llstLocali.FirstOrDefault(Function(lLocale As LocaleClimatizzato) lLocale.Key = lLocaleRis.KeyLocale)
                Next
            Next
            Return True

        End Function

    End Class

    Public Class CMeseRis
        Public Property Mese As ECClima.eMesi
        Public Property LocaliEdificio As New List(Of CLocaleRis)
    End Class

    ''' <summary>
    ''' The hour of maximum load of one room in one month, and the loads at that hour.
    ''' </summary>
    Public Class CLocaleRis
        Public Property KeyLocale As Integer
        <XmlIgnore()> _
        Public Property Locale As LocaleClimatizzato
        Public Property OraMaxCarico As Integer
        Public Property QglSMaxCarico As Single
        Public Property QglLMaxCarico As Single
        Public Property QglMaxCarico As Single
    End Class

End Namespace
