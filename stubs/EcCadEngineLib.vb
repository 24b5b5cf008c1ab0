' Stand-in for the EcCadEngineLib CAD engine. A CAD system is not rebuilt: the drawing is an XML
' list of floors and their rooms (read with XmlSerializer), and the export writes the structures it
' is handed into each floor's folder (PIANO<Nr>/Strutture.xml), so that they can be read back.

Namespace EcCadEngineLib

    ''' <summary>
    ''' The thermal and shadow structures handed to the export.
    ''' </summary>
    Public Class EcCadProject
        Public ReadOnly Property ThermStructures As New List(Of EcCadEngine.ecThermStruct)
        Public ReadOnly Property ShadowsStructures As New List(Of EcCadEngine.ecShadowStruct)
    End Class

    Public Class EcCadEngine

        Public Const STRUCT_FILENAME As String = "Strutture.xml"

        Private Shared mblnInitialized As Boolean

        Public Class ecEngineSettings
        End Class

        Public Enum ecTermStructDirection611 As Byte
            UndefinedWall = 0
            Front
            Side
            Super
            Bottom
            Top
            Roof
            HalfPillar
            Pillar
        End Enum

        Public Enum ecTermStructKind611 As Byte
            Undefined = 0
            Opaque
            OpaquePorta
            Transparent
            Finestr
            RollerShutterBox
            ThermalBridge
            UnderWindow
        End Enum

        <XmlInclude(GetType(ecStrOp)), XmlInclude(GetType(ecStrTrasp))> _
        Public Class ecThermStruct
            Public Property DbKey As Integer
            Public Property Kind As ecTermStructKind611
            Public Property Direction As ecTermStructDirection611
            Public Property Number As UInteger
            Public Property Description As String
            <XmlIgnore()> _
            Public Property Color As Color
            Public Property Ue As Double

            Public Sub New()
            End Sub

            Public Sub New( _
                        ByVal vintDbKey As Integer, _
                        ByVal veKind As ecTermStructKind611, _
                        ByVal veDirection As ecTermStructDirection611, _
                        ByVal vuintNumber As UInteger, _
                        ByVal vstrDescription As String, _
                        ByVal vColor As Color, _
                        ByVal vdblUe As Double)
                DbKey = vintDbKey
                Kind = veKind
                Direction = veDirection
                Number = vuintNumber
                Description = vstrDescription
                Color = vColor
                Ue = vdblUe
            End Sub
        End Class

        ''' <summary>
        ''' An opaque structure: its thickness and layers in metres.
        ''' </summary>
        Public Class ecStrOp
            Inherits ecThermStruct
            Public Property Thickness As Double
            Public ReadOnly Property Layers As New List(Of ecStrOpLayer)

            Public Sub New()
            End Sub

            Public Sub New( _
                        ByVal vintDbKey As Integer, _
                        ByVal veKind As ecTermStructKind611, _
                        ByVal veDirection As ecTermStructDirection611, _
                        ByVal vuintNumber As UInteger, _
                        ByVal vstrDescription As String, _
                        ByVal vColor As Color, _
                        ByVal vdblUe As Double, _
                        ByVal vdblThickness As Double)
                MyBase.New(vintDbKey, veKind, veDirection, vuintNumber, vstrDescription, vColor, vdblUe)
                Thickness = vdblThickness
            End Sub
        End Class

        Public Class ecStrOpLayer
            Public Property Thickness As Double
            Public Property Description As String

            Public Sub New()
            End Sub

            Public Sub New(ByVal vdblThickness As Double, ByVal vstrDescription As String)
                Thickness = vdblThickness
                Description = vstrDescription
            End Sub
        End Class

        ''' <summary>
        ''' A transparent structure: its sizes in metres, and the under-window and roller shutter box
        ''' that go with it.
        ''' </summary>
        Public Class ecStrTrasp
            Inherits ecThermStruct
            Public Property Width As Double
            Public Property Height As Double
            Public Property FanlightHeight As Double
            Public Property UnderWindowDbKey As Integer
            Public Property UnderWindowHeight As Double
            Public Property RollerShutterBoxDbKey As Integer
            Public Property RollerShutterBoxHeight As Double

            Public Sub New()
            End Sub

            Public Sub New( _
                        ByVal vintDbKey As Integer, _
                        ByVal veKind As ecTermStructKind611, _
                        ByVal veDirection As ecTermStructDirection611, _
                        ByVal vuintNumber As UInteger, _
                        ByVal vstrDescription As String, _
                        ByVal vColor As Color, _
                        ByVal vdblUe As Double, _
                        ByVal vdblWidth As Double, _
                        ByVal vdblHeight As Double)
                MyBase.New(vintDbKey, veKind, veDirection, vuintNumber, vstrDescription, vColor, vdblUe)
                Width = vdblWidth
                Height = vdblHeight
            End Sub
        End Class

        Public Class ecShadowStruct
            Public Property DbKey As Integer
            Public Property Number As UInteger
            Public Property Description As String

            Public Sub New()
            End Sub

            Public Sub New(ByVal vintDbKey As Integer, ByVal vuintNumber As UInteger, ByVal vstrDescription As String)
                DbKey = vintDbKey
                Number = vuintNumber
                Description = vstrDescription
            End Sub
        End Class

        ''' <summary>
        ''' One floor of the drawing and its rooms.
        ''' </summary>
        Public Class ecIgDatiPiano611
            Public Property Nr As Integer
            Public Property Name As String = ""
            Public Property Height As Double
            Public Property UM As Double
            Public Property DimX As Double
            Public Property DimY As Double
            Public Property PosX As Double
            Public Property PosY As Double
            Public Property StepGrigliaX As Double
            Public Property StepGrigliaY As Double
            Public Property SnapGrigliaX As Double
            Public Property SnapGrigliaY As Double
            Public Property RoomsLst As List(Of ecIgDatiLocale611)
        End Class

        ''' <summary>
        ''' One room of a floor. RoomGroupNumber, when above 0, names the job's room whose group it
        ''' belongs to.
        ''' </summary>
        Public Class ecIgDatiLocale611

            Public Enum eStatus
                Normal
                ConnectedByHoles
                Connected2
                ConnectedByHoles2
            End Enum

            Public Property Id As Integer
            Public Property Name As String = ""
            Public Property ZoneNumber As Integer
            Public Property RoomNumber As Integer
            Public Property RoomGroupNumber As Integer
            Public Property Height As Double
            Public Property NetArea As Double
            Public Property Status As eStatus
        End Class

        Public Shared Function ecInitializeCAD(ByVal vobjSettings As ecEngineSettings, ByVal rsbError As StringBuilder) As Boolean
            mblnInitialized = True
            Return True
        End Function

        Public Shared Sub ecTerminateCAD()
            mblnInitialized = False
        End Sub

        ''' <summary>
        ''' Reads the floors of the drawing vstrDrawing into rlstPiani and writes the structures it is
        ''' handed into PIANO&lt;Nr&gt; of vstrFolder for each floor. False, with the reason in
        ''' rsbError, when the CAD is not initialized or the drawing can't be read.
        ''' </summary>
        Public Shared Function ecExport2EC611( _
                        ByVal vstrDrawing As String, _
                        ByVal vlstTherm As List(Of ecThermStruct), _
                        ByVal vlstShadows As List(Of ecShadowStruct), _
                        ByVal vhWnd As IntPtr, _
                        ByVal vstrDll As String, _
                        ByVal vstrFolder As String, _
                        ByVal rlstPiani As List(Of ecIgDatiPiano611), _
                        ByVal rsbError As StringBuilder _
                        ) As Boolean

            If Not mblnInitialized Then
                rsbError.Append("CAD non inizializzato.")
                Return False
            End If

            Try
                Dim llstPiani As List(Of ecIgDatiPiano611)
                Using lstmDrawing As FileStream = File.OpenRead(vstrDrawing)
                    llstPiani = CType(New XmlSerializer(GetType(List(Of ecIgDatiPiano611))).Deserialize(lstmDrawing), List(Of ecIgDatiPiano611))
                End Using

                Dim lobjStrutture As New EcCadProject()
                lobjStrutture.ThermStructures.AddRange(vlstTherm)
                lobjStrutture.ShadowsStructures.AddRange(vlstShadows)
                Dim lxsStrutture As New XmlSerializer(GetType(EcCadProject))
                For Each lobjPiano As ecIgDatiPiano611 In llstPiani
                    Dim lstrFolder As String = Path.Combine(vstrFolder, "PIANO" & lobjPiano.Nr)
                    Directory.CreateDirectory(lstrFolder)
                    Using lstmStrutture As FileStream = File.Create(Path.Combine(lstrFolder, STRUCT_FILENAME))
                        lxsStrutture.Serialize(lstmStrutture, lobjStrutture)
                    End Using
                Next

                rlstPiani.AddRange(llstPiani)
                Return True
            Catch ex As Exception
                rsbError.Append(ex.Message)
                Return False
            End Try

        End Function

    End Class

End Namespace
