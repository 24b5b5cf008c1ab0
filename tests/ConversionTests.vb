''' <summary>
''' The tables of the 6.01 job, with and without floor plans, the cavity code rule, and the runs that
''' stop with 1.
''' </summary>
Public Class ConversionTests

    ''' <summary>
    ''' Runs the three-argument Convert on the sample job, with an empty IG database, then reads
    ''' back a value or two from each table it fills in Asson.dat.
    ''' </summary>
    <Fact>
    Public Sub FullConversionWritesEveryTable()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            ' An empty IG database: no floor plan to copy.
            File.WriteAllBytes(Path.Combine(lobjJob.Source, "Ec700IG.mdb"), New Byte() {})

            Assert.Equal(0, New Ec700to601.Cnv700to601().Convert(lobjJob.Source, lobjJob.Dest, lobjJob.E00))

            Dim lstrDb As String = lobjJob.Asson
            ' The sample job's client text is 95 characters, so the column keeps only the first
            ' 80.
            Assert.Equal(New String("C"c, 80), JobFolder.Scalar(lstrDb, "SELECT COMMITTENTE FROM Calcoli"))
            ' Monthly mean temperatures are 1 to 12, so GEN, SET and DIC read 1, 9 and 12; numbers
            ' are widened to Double so the arrays compare.
            Assert.Equal({"Tmed", 1.0, 9.0, 12.0}, JobFolder.Rows(lstrDb, "SELECT VARIABILE, GEN, [SET], DIC FROM Dati_Climatici")(0).Select(Function(o) If(TypeOf o Is String, o, CDbl(o))))
            ' Structure 21 is a roller shutter box: its non-ventilated E12 cavity layer becomes
            ' e5, while its E15 layer keeps its code.
            Assert.Equal({"e5", "E15"}, JobFolder.Rows(lstrDb, "SELECT CodMateriale FROM StrStrati WHERE Codice = @p0 ORDER BY Strato", 21).Select(Function(r) r(0)))
            ' Two zones times twelve months gives 24 rows, so zone 2 gets its months even with no
            ' energy results.
            Assert.Equal(24L, JobFolder.Scalar(lstrDb, "SELECT COUNT(*) FROM Ris_Zone_CCR"))
            ' Zone 1's January Qht of 1000 is found under ID_ZONA 1, its number, not under its key
            ' 101.
            Assert.Equal(1000.0, CDbl(JobFolder.Scalar(lstrDb, "SELECT Qh FROM Ris_Zone_CCR WHERE ID_ZONA = @p0 AND MESE = @p1", 1, 1)))
            ' February has no result in the job, so its row holds 0.
            Assert.Equal(0.0, CDbl(JobFolder.Scalar(lstrDb, "SELECT Qh FROM Ris_Zone_CCR WHERE ID_ZONA = @p0 AND MESE = @p1", 1, 2)))
            ' Keys 3, 9 and 17 are winter, summer and unconditioned rooms, giving I, E and an
            ' empty string.
            Assert.Equal({"I", "E", ""}, JobFolder.Rows(lstrDb, "SELECT Tipo_Calcolo FROM Locali_Gen ORDER BY ID_Locale").Select(Function(r) r(0)))
            ' Room 3 has ΦtrU 200 and ΦtrN 50: Qu reads 250, their sum, and Qn reads 50.
            Assert.Equal({20.0, 250.0, 50.0}, JobFolder.Rows(lstrDb, "SELECT Temp_Int, Qu, Qn FROM Locali_Inv WHERE ID_Locale = @p0", 3)(0).Select(Function(o) CDbl(o)))
            ' Room 17 has no winter power result: its set temperature of 15 is kept and both loads
            ' are 0.
            Assert.Equal({15.0, 0.0, 0.0}, JobFolder.Rows(lstrDb, "SELECT Temp_Int, Qu, Qn FROM Locali_Inv WHERE ID_Locale = @p0", 17)(0).Select(Function(o) CDbl(o)))
            Assert.Equal({3.0, 7.0, 15.0, 100.0, 120.0}, JobFolder.Rows(lstrDb, "SELECT ID_Locale, Mese, Ora, Qs, Qg FROM Ris_Locali_Est")(0).Select(Function(o) CDbl(o)))
        End Using
    End Sub

    <Fact>
    Public Sub GetOldCodStratoFromNewOneMapsCavityCodes()
        Dim lobjCnv As New Ec700to601.Cnv700to601()
        ' E10 maps by element type: e3 for opaque, e2 for a roller shutter box, e1 for a bridge;
        ' the input's letter case does not matter.
        Assert.Equal("e3", lobjCnv.GetOldCodStratoFromNewOne("E10", CalcoliStratigrafia.eTipoElem.Opaco))
        Assert.Equal("e2", lobjCnv.GetOldCodStratoFromNewOne("e10", CalcoliStratigrafia.eTipoElem.Cassonetto))
        Assert.Equal("e1", lobjCnv.GetOldCodStratoFromNewOne("e10", CalcoliStratigrafia.eTipoElem.Ponte))
        Assert.Equal("e6", lobjCnv.GetOldCodStratoFromNewOne("E15", CalcoliStratigrafia.eTipoElem.Opaco))
        Assert.Equal("e4", lobjCnv.GetOldCodStratoFromNewOne("e19", CalcoliStratigrafia.eTipoElem.Trasparente))
        Assert.Equal("e7", lobjCnv.GetOldCodStratoFromNewOne("E20", CalcoliStratigrafia.eTipoElem.Cassonetto))
        ' A code outside the mapped ones comes back unchanged.
        Assert.Equal("E21", lobjCnv.GetOldCodStratoFromNewOne("E21", CalcoliStratigrafia.eTipoElem.Opaco))
    End Sub

    <Fact>
    Public Sub JobWithoutRoomsReturnsOne()
        Using lobjJob As New JobFolder()
            Dim lobjPrj As Progetto = JobFolder.SampleJob()
            ' Every zone is emptied, so the job has no room at all.
            lobjPrj.ZoneClimatizzate.ForEach(Sub(z) z.Locali.Clear())
            lobjJob.WriteJob(lobjPrj)
            Assert.Equal(1, lobjJob.Convert(False, False))
        End Using
    End Sub

    <Fact>
    Public Sub DataOnlyConversionImportsNoFloorPlan()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            FloorPlanTests.WriteIgDatabase(lobjJob.Source, "1A")

            ' With the first flag False the IG database is ignored: zones are written but
            ' igDatiPiano stays empty.
            Assert.Equal(0, lobjJob.Convert(False, False))
            Assert.Equal(2L, JobFolder.Scalar(lobjJob.Asson, "SELECT COUNT(*) FROM [Zone]"))
            Assert.Equal(0L, JobFolder.Scalar(lobjJob.Asson, "SELECT COUNT(*) FROM igDatiPiano"))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableArchiveReturnsOne()
        Using lobjJob As New JobFolder()
            ' No WriteJob call: the .e00 is plain text, not a zip archive.
            File.WriteAllText(lobjJob.E00, "not an archive")
            Dim lswErr As New StringWriter()
            ' Console.Error is swapped for a StringWriter to catch the message; the Finally puts
            ' the old writer back so later tests are not affected.
            Dim ltwOld As TextWriter = Console.Error
            Console.SetError(lswErr)
            Try
                Assert.Equal(1, lobjJob.Convert(True, False))
            Finally
                Console.SetError(ltwOld)
            End Try
            ' The message is written even though the report flag is False.
            Assert.Contains("Errore in lettura lavoro", lswErr.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub DestinationWithoutAssonReturnsOne()
        Using lobjJob As New JobFolder()
            lobjJob.WriteJob(JobFolder.SampleJob())
            File.Delete(lobjJob.Asson)
            Assert.Equal(1, lobjJob.Convert(False, False))
        End Using
    End Sub

End Class
