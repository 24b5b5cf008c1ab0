''' <summary>
''' The floor plans of a full conversion: from the IG database and from the CAD drawing.
''' </summary>
Public Class FloorPlanTests

    ''' <summary>
    ''' Writes Ec700IG.mdb in vstrSource: floors 1 and 2, and one room on floor 1 per id.
    ''' </summary>
    Friend Shared Sub WriteIgDatabase(ByVal vstrSource As String, ByVal ParamArray vstrRoomIds() As String)
        ' Rows creates the SQLite file on first open and runs DDL and inserts too, whose readers
        ' simply return no rows.
        Dim lstrDb As String = Path.Combine(vstrSource, "Ec700IG.mdb")
        JobFolder.Rows(lstrDb, "CREATE TABLE igDatiPiano (ID_PIANO INTEGER, PIANO INTEGER, DESCRIZIONE TEXT, ALTEZZA REAL, " & _
            "UniMisura REAL, DimXSfondo REAL, DimYSfondo REAL, BaseXSfondo REAL, BaseYSfondo REAL, StepXGriglia REAL, " & _
            "StepYGriglia REAL, DwgSfondo TEXT, BmpSfondo TEXT, SnapXGriglia REAL, SnapYGriglia REAL)")
        JobFolder.Rows(lstrDb, "CREATE TABLE ecgLocali (ID_PIANO INTEGER, ID TEXT, ZONA INTEGER, LOCALE INTEGER, DESCRIZIONE TEXT)")
        ' Both floors use their number for ID_PIANO and PIANO, since @p0 is bound once and used
        ' twice, with height 2.7.
        For lintPiano As Integer = 1 To 2
            JobFolder.Rows(lstrDb, "INSERT INTO igDatiPiano (ID_PIANO, PIANO, DESCRIZIONE, ALTEZZA) VALUES (@p0, @p0, @p1, @p2)", lintPiano, "Piano " & lintPiano, 2.7)
        Next
        For Each lstrId As String In vstrRoomIds
            ' Every room goes to floor 1 with zone and room 1 and the same description, so a
            ' repeated id gives a duplicate row.
            JobFolder.Rows(lstrDb, "INSERT INTO ecgLocali VALUES (@p0, @p1, @p0, @p0, @p2)", 1, lstrId, "Sala d'attesa")
        Next
    End Sub

    <Fact>
    Public Sub IgDatabaseFloorsAreCopied()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            ' Both IG rooms land on floor 1; floor 2 has none but is still copied.
            WriteIgDatabase(lobjJob.Source, "1A", "2B")

            Assert.Equal(0, lobjJob.Convert(True, False))
            Assert.Equal({"Piano 1", "Piano 2"}, JobFolder.Rows(lobjJob.Asson, "SELECT DESCRIZIONE FROM igDatiPiano ORDER BY PIANO").Select(Function(r) r(0)))
            Assert.Equal({"1A", "2B"}, JobFolder.Rows(lobjJob.Asson, "SELECT ID FROM ecgLocali ORDER BY ID").Select(Function(r) r(0)))
            ' Scalar reads only the first row; both rooms share this description.
            Assert.Equal("Sala d'attesa", JobFolder.Scalar(lobjJob.Asson, "SELECT DESCRIZIONE FROM ecgLocali"))
        End Using
    End Sub

    <Fact>
    Public Sub RepeatedIgRoomReturnsMinusOne()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            ' The id 1A appears twice on floor 1.
            WriteIgDatabase(lobjJob.Source, "1A", "1A")
            ' A repeated room returns -1, apart from the 1 returned by the failures in
            ' ConversionTests.
            Assert.Equal(-1, lobjJob.Convert(True, False))
        End Using
    End Sub

    <Fact>
    Public Sub CadDrawingFloorsAndGroupRoomsAreWritten()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            ' A stale floor folder, which the conversion must delete.
            Directory.CreateDirectory(Path.Combine(lobjJob.Source, "PIANO9"))
            ' Floor 1: room FF groups with the job's room 1 of zone 1 (key 3); room 1000 is joined
            ' to it through holes.
            Dim llstPiani As New List(Of EcCadEngine.ecIgDatiPiano611) From { _
                New EcCadEngine.ecIgDatiPiano611 With {.Nr = 1, .Name = "Terra", .RoomsLst = New List(Of EcCadEngine.ecIgDatiLocale611) From { _
                    New EcCadEngine.ecIgDatiLocale611 With {.Id = 255, .ZoneNumber = 1, .RoomNumber = 5, .RoomGroupNumber = 1, .Height = 2.5, .NetArea = 12}, _
                    New EcCadEngine.ecIgDatiLocale611 With {.Id = 4096, .ZoneNumber = 1, .Status = EcCadEngine.ecIgDatiLocale611.eStatus.ConnectedByHoles}}}, _
                New EcCadEngine.ecIgDatiPiano611 With {.Nr = 2, .Name = "Primo", .RoomsLst = New List(Of EcCadEngine.ecIgDatiLocale611) From { _
                    New EcCadEngine.ecIgDatiLocale611 With {.Id = 10, .ZoneNumber = 2}}}}
            ' The drawing is the floor list serialized as XML into EcCad700.dx in the source
            ' folder.
            Using lstmDrawing As FileStream = File.Create(Path.Combine(lobjJob.Source, "EcCad700.dx"))
                Call New XmlSerializer(llstPiani.GetType()).Serialize(lstmDrawing, llstPiani)
            End Using

            Assert.Equal(0, lobjJob.Convert(True, False))

            Dim lstrDb As String = lobjJob.Asson
            Assert.Equal({"Terra", "Primo"}, JobFolder.Rows(lstrDb, "SELECT DESCRIZIONE FROM igDatiPiano ORDER BY ID_PIANO").Select(Function(r) r(0)))
            ' Room ids are written as hex text: 4096 gives 1000, 255 gives FF and 10 gives A;
            ' sorted as text, 1000 comes before FF on floor 1.
            Assert.Equal({"1000", "FF", "A"}, JobFolder.Rows(lstrDb, "SELECT ID FROM ecgLocali ORDER BY ID_PIANO, ID").Select(Function(r) r(0)))
            ' The job's highest room key is 17: the group room takes 18.
            Assert.Equal({1.0, 5.0, 2.5, 12.0}, JobFolder.Rows(lstrDb, "SELECT ID_Zona, Progr, Altezza, Superf_Pianta_Calc FROM Locali_Gen WHERE ID_Locale = @p0", 18)(0).Select(Function(o) CDbl(o)))
            ' The new group room is marked heated, as room 3 is.
            Assert.Equal("I", JobFolder.Scalar(lstrDb, "SELECT Tipo_Calcolo FROM Locali_Gen WHERE ID_Locale = @p0", 18))
            ' The group room is written with no air changes.
            Assert.Equal(0.0, CDbl(JobFolder.Scalar(lstrDb, "SELECT Ricambi FROM Locali_Est WHERE ID_Locale = @p0", 18)))
            ' It takes room 3's set temperature of 20 but not its load: Qu is 0.
            Assert.Equal({20.0, 0.0}, JobFolder.Rows(lstrDb, "SELECT Temp_Int, Qu FROM Locali_Inv WHERE ID_Locale = @p0", 18)(0).Select(Function(o) CDbl(o)))
            ' Its summer row has room 3's July hour 15 but a Qs of 0.
            Assert.Equal({7.0, 15.0, 0.0}, JobFolder.Rows(lstrDb, "SELECT Mese, Ora, Qs FROM Ris_Locali_Est WHERE ID_Locale = @p0", 18)(0).Select(Function(o) CDbl(o)))
            ' Three job rooms plus the one group room: rooms 4096 and 10 add no room.
            Assert.Equal(4L, JobFolder.Scalar(lstrDb, "SELECT COUNT(*) FROM Locali_Gen"))

            ' The stale PIANO9 folder is gone after the conversion.
            Assert.False(Directory.Exists(Path.Combine(lobjJob.Source, "PIANO9")))
            Dim lobjStrutture As EcCadProject
            ' The structures written for the floors are read back from PIANO2 as an EcCadProject.
            Using lstmStrutture As FileStream = File.OpenRead(Path.Combine(lobjJob.Source, "PIANO2", EcCadEngine.STRUCT_FILENAME))
                lobjStrutture = CType(New XmlSerializer(GetType(EcCadProject)).Deserialize(lstmStrutture), EcCadProject)
            End Using
            ' Structure 21 is the roller shutter box.
            Dim lobjCass = CType(lobjStrutture.ThermStructures.Single(Function(s) s.DbKey = 21), EcCadEngine.ecStrOp)
            Assert.Equal(EcCadEngine.ecTermStructKind611.RollerShutterBox, lobjCass.Kind)
            ' Its layers of 20 and 50 read as 0.02 and 0.05, divided by 1000, rounded to six
            ' places to absorb floating error.
            Assert.Equal({0.02, 0.05}, lobjCass.Layers.Select(Function(l) Math.Round(l.Thickness, 6)))
            ' Key 24 is the opaque structure marked PortaOpaca.
            Assert.Equal(EcCadEngine.ecTermStructKind611.OpaquePorta, lobjStrutture.ThermStructures.Single(Function(s) s.DbKey = 24).Kind)
            Dim lobjFinestra = CType(lobjStrutture.ThermStructures.Single(Function(s) s.DbKey = 22), EcCadEngine.ecStrTrasp)
            ' The window's L of 120 and H of 150 become 1.2 and 1.5, divided by 100.
            Assert.Equal({1.2, 1.5}, {Math.Round(lobjFinestra.Width, 6), Math.Round(lobjFinestra.Height, 6)})
            ' Key 23 is the job's thermal bridge.
            Assert.Equal(EcCadEngine.ecTermStructKind611.ThermalBridge, lobjStrutture.ThermStructures.Single(Function(s) s.DbKey = 23).Kind)
        End Using
    End Sub

End Class
