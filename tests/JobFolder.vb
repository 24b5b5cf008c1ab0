' The conversions share Console.Error and the CAD engine's session: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A source folder, a destination holding an empty Asson.dat, and the .e00 archive of a job, as the
''' host hands them to Convert; removed on Dispose.
''' </summary>
Friend Class JobFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Source As String = Path.Combine(Root, "source")
    Public ReadOnly Dest As String = Path.Combine(Root, "dest")
    Public ReadOnly Asson As String = Path.Combine(Dest, "Asson.dat")
    Public ReadOnly E00 As String = Path.Combine(Root, "lavoro.e00")

    Public Sub New()
        Directory.CreateDirectory(Source)
        Directory.CreateDirectory(Dest)
        File.WriteAllBytes(Asson, New Byte() {})
    End Sub

    ''' <summary>
    ''' Writes vobjProgetto into the .e00 archive as the job file.
    ''' </summary>
    Public Sub WriteJob(ByVal vobjProgetto As Progetto)
        Using lzipJob As ZipArchive = ZipFile.Open(E00, ZipArchiveMode.Create)
            Using lstmJob As Stream = lzipJob.CreateEntry(oledbProgetto.JOB_FILENAME).Open()
                Call New XmlSerializer(GetType(Progetto)).Serialize(lstmJob, vobjProgetto)
            End Using
        End Using
    End Sub

    Public Function Convert(ByVal blnFullConversion As Boolean, ByVal blnReportMessage As Boolean) As Integer
        Return New Ec700to601.Cnv700to601().Convert(Source, Dest, E00, blnFullConversion, blnReportMessage)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Runs vstrSql on the SQLite file vstrDb, with vobjValues as @p0, @p1, ..., and returns its rows.
    ''' </summary>
    Public Shared Function Rows(ByVal vstrDb As String, ByVal vstrSql As String, ByVal ParamArray vobjValues() As Object) As List(Of Object())
        Dim llstRows As New List(Of Object())
        Using lconDb As New SqliteConnection("Data Source=" & vstrDb)
            lconDb.Open()
            Using lcmdSql As New SqliteCommand(vstrSql, lconDb)
                For lintPar As Integer = 0 To vobjValues.Length - 1
                    lcmdSql.Parameters.AddWithValue("@p" & lintPar, vobjValues(lintPar))
                Next
                Using lrdrRows As SqliteDataReader = lcmdSql.ExecuteReader()
                    While lrdrRows.Read()
                        Dim lobjRow(lrdrRows.FieldCount - 1) As Object
                        lrdrRows.GetValues(lobjRow)
                        llstRows.Add(lobjRow)
                    End While
                End Using
            End Using
        End Using
        Return llstRows
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing when there is no row.
    ''' </summary>
    Public Shared Function Scalar(ByVal vstrDb As String, ByVal vstrSql As String, ByVal ParamArray vobjValues() As Object) As Object
        Dim llstRows As List(Of Object()) = Rows(vstrDb, vstrSql, vobjValues)
        Return If(llstRows.Count = 0, Nothing, llstRows(0)(0))
    End Function

    ''' <summary>
    ''' A job of two zones and three rooms: room 3 is heated and has winter and July results, room
    ''' 17 is not conditioned and has no winter result, room 9 is summer-only. Zone 1 has energy
    ''' results for January alone, zone 2 for none.
    ''' </summary>
    Public Shared Function SampleJob() As Progetto

        Dim lobjPrj As New Progetto With {.CommittDescr = New String("C"c, 95), .StudioDescr = "Studio Rossi"}
        lobjPrj.PrjSettings.AbilEstPot = True
        lobjPrj.DatiClima.DatiGeo.Mensili.Add(New ECClima.DatiMesi With { _
            .Grandezza = ECClima.eTpGr.c03TempMedia, .Valori = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}})

        Dim lobjCass As New StrutturaOpaca With {.Key = 21, .Numero = 1, .TipoElem = CalcoliStratigrafia.eTipoElem.Cassonetto, .Spessore = 70}
        lobjCass.Stratigrafia.Add(New Strato With {.NumStrato = 1, .Spessore = 20, .Materiale = New Materiale With { _
            .Codice = "E12", .TipoIntercapedine = CalcoliStratigrafia.eTipoInterc.NonVentilata}})
        lobjCass.Stratigrafia.Add(New Strato With {.NumStrato = 2, .Spessore = 50, .Materiale = New Materiale With {.Codice = "E15"}})
        Dim lobjPorta As New StrutturaOpaca With {.Key = 24, .Numero = 2, .TipoElem = CalcoliStratigrafia.eTipoElem.Opaco, .PortaOpaca = True, .Spessore = 50}
        lobjPorta.Stratigrafia.Add(New Strato With {.NumStrato = 1, .Spessore = 50})
        lobjPrj.ElementiTermici.AddRange({lobjCass, lobjPorta, _
            New StrutturaTrasparente With {.Key = 22, .Numero = 3, .TipoElem = CalcoliStratigrafia.eTipoElem.Trasparente, .L = 120, .H = 150}, _
            New PonteTermico With {.Key = 23, .Numero = 4, .TipoElem = CalcoliStratigrafia.eTipoElem.Ponte}})

        Dim lobjZona1 As New ZonaClimatizzata With {.Key = 101, .Numero = 1}
        lobjZona1.Locali.Add(New LocaleClimatizzato With {.Key = 3, .Numero = 1, .CalcoloIE = Energia_invernale_estiva.eCalcIE.Invernale, _
            .Heating = New DatiInvernali With {.θint_p = 20}})
        lobjZona1.Locali.Add(New LocaleClimatizzato With {.Key = 17, .Numero = 2, .CalcoloIE = Energia_invernale_estiva.eCalcIE.NonClimatizzato, _
            .Heating = New DatiInvernali With {.θint_p = 15}})
        Dim lobjZona2 As New ZonaClimatizzata With {.Key = 102, .Numero = 2}
        lobjZona2.Locali.Add(New LocaleClimatizzato With {.Key = 9, .Numero = 1, .CalcoloIE = Energia_invernale_estiva.eCalcIE.Estivo})
        lobjPrj.ZoneClimatizzate.AddRange({lobjZona1, lobjZona2})

        lobjPrj.CalcPowerWin.Rooms.Add(New Potenza_invernale.CalcPowerWin.DtPowerRoomRes With {.KeyLoc = 3, .ΦtrU = 200, .ΦtrN = 50})
        lobjPrj.CalcPowerWin.Rooms.Add(New Potenza_invernale.CalcPowerWin.DtPowerRoomRes With {.KeyLoc = 9})
        Dim lobjEnergia As New Energia_invernale_estiva.CalcEnergy.DtEnergyZoneRes With {.KeyZona = 101}
        lobjEnergia.Results.Add(New Energia_invernale_estiva.CalcEnergy.DtEnergyZoneResMese With {.Mese = ECClima.eMesi.Gennaio, .ggMese = 31, .Qht = 1000})
        lobjPrj.CalcEnergyWin.Results.Add(lobjEnergia)
        lobjPrj.CalcEnergyWin.Results.Add(New Energia_invernale_estiva.CalcEnergy.DtEnergyZoneRes With {.KeyZona = 102})
        Dim lobjLuglio As New Potenza_estiva.CMeseRis With {.Mese = ECClima.eMesi.Luglio}
        lobjLuglio.LocaliEdificio.Add(New Potenza_estiva.CLocaleRis With {.KeyLocale = 3, .OraMaxCarico = 15, .QglSMaxCarico = 100, .QglMaxCarico = 120})
        lobjPrj.CalcPowerSum.MesiRisultati.Add(lobjLuglio)
        Return lobjPrj

    End Function

End Class
