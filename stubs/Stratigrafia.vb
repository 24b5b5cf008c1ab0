' Stand-in for Valvano.Stratigrafia: the kinds of thermal element, the layers of a structure and
' their materials, as the job file carries them.

Namespace Valvano.Stratigrafia

    Public Class CalcoliStratigrafia

        Public Enum eTipoTrasm
            Frontale
            Laterale
            Superiore
            OrizzInt
            OrizzEst
            TettoV
            Piedritto
            PiedrittoIng
        End Enum

        Public Enum eTipoElem
            Opaco
            Trasparente
            Cassonetto
            Ponte
            Sottofinestra
        End Enum

        Public Enum eTipoInterc
            Nessuna
            NonVentilata
        End Enum

    End Class

    ''' <summary>
    ''' One layer of a structure.
    ''' </summary>
    Public Class Strato
        Public Property NumStrato As Integer
        Public Property Spessore As Single
        Public Property Materiale As New Materiale()
    End Class

    ''' <summary>
    ''' The material of a layer. TipoIntercapedine is Nessuna for anything but a cavity.
    ''' </summary>
    Public Class Materiale
        Public Property Codice As String = ""
        Public Property Descrizione As String = ""
        Public Property TipoIntercapedine As CalcoliStratigrafia.eTipoInterc
        Public Property IMGPath As String
        Public Property Conduttivita As Single
        Public Property PercMaggCond As Integer
        Public Property Perm50 As Single
        Public Property Perm95 As Single
        Public Property CapacitaTermica As Single
        Public Property MassaVol As Single
        Public Property MassaSuperficiale As Single
        Public Property Resistenza As Single
        Public Property Trasmittanza As Single
        Public Property Spessore As Single
        Public Property CodDisegno As String = ""
        Public Property CodPannello As String = ""
        Public Property PassoMin As Integer
        Public Property PassoMax As Integer
        Public Property PassoStep As Integer
    End Class

End Namespace
