''' <summary>
''' OximeterRecordingFile's parsers, logs and XML file, without a device. Reports are read back
''' as their lines' numbers, whatever the separators.
''' </summary>
Public Class RecordingFileTests

    Private Shared Function Numbers(ByVal report As String) As String()
        Return report.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1) _
            .Select(Function(line) String.Join(" ", Regex.Matches(line, "\d+(\.\d+)?").Cast(Of Match)().Select(Function(m) m.Value))).ToArray()
    End Function

    <Fact>
    Public Sub EachCsvLayoutParsesIntoTheReportAndTheStudyTimes()
        Dim series As New OximeterRecordingFile With {.RawData = "title" & vbCrLf & "columns" & vbCrLf &
            """03/01/24"",""22:15:00"","" 96.2"","" 72"",""N""" & vbCrLf & """03/01/24"",""22:15:01"","" 95.0"","" 74"",""X""" & vbCrLf}
        Dim seriesData As New SleepData()
        Dim events As New OximeterRecordingFile With {.RawData = "a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf & "d" & vbCrLf &
            "96.5,72,N,2024-03-01 22:15:00" & vbCrLf & ",,,2024-03-01 22:15:03" & vbCrLf & "95,70,,2024-03-01 22:15:04" & vbCrLf & ",,,2024-03-01 22:15:04" & vbCrLf}
        Dim eventData As New SleepData()
        Dim header As New OximeterRecordingFile With {.RawData = "Recording started: 2024-03-02 00:30:00" & vbCrLf & "a" & vbCrLf & "b" & vbCrLf &
            "00:30:00 96 70" & vbCrLf & "23:59:00 95 71" & vbCrLf & "00:01:00 94 72" & vbCrLf}
        Dim headerData As New SleepData()

        Assert.Equal({"96.2 72 0", "95.0 74 3"}, Numbers(series.ParseSeriesCsv(seriesData)))
        Assert.Equal({"96.5 72 0", "0.0 0 3", "0.0 0 3", "0.0 0 3", "95.0 70 0", "0.0 0 3"}, Numbers(events.ParseEventCsv(eventData)))
        Assert.Equal({"96.0 70 0", "95.0 71 0", "94.0 72 0"}, Numbers(header.ParseHeaderDate(headerData)))
        Assert.Equal({#3/1/2024 10:15:00 PM#, #3/1/2024 10:15:01 PM#, #3/1/2024 10:15:00 PM#, #3/1/2024 10:15:04 PM#, #3/2/2024 12:30:00 AM#, #3/3/2024 12:01:00 AM#},
                     {seriesData.StartDate, seriesData.EndDate, eventData.StartDate, eventData.EndDate, headerData.StartDate, headerData.EndDate})
    End Sub

    <Fact>
    Public Sub SaveLogFilesWritesOneLogASignal()
        Dim recording As New OximeterRecordingFile With {.RawData = "a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf & "d" & vbCrLf &
            "96.5,72,N,2099-03-01 22:15:00" & vbCrLf & "95,70,Q,2099-03-01 22:15:01" & vbCrLf}
        recording.ParseEventCsv(New SleepData())

        recording.SaveLogFiles()

        Dim logs = IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "20990301_221500*", IO.SearchOption.AllDirectories)
        Assert.Equal(3, logs.Length)
        Assert.Equal({{"96.5", "95.0"}, {"72", "70"}, {"0", "1"}}.Cast(Of String)(),
                     logs.OrderBy(Function(f) If(f.Contains("SpO2"), 0, If(f.Contains("Pulse"), 1, 2))).SelectMany(Function(f) Numbers(IO.File.ReadAllText(f))))
    End Sub

    <Fact>
    Public Sub ARecordingSavedAsXmlLoadsBack()
        Dim recording As New OximeterRecordingFile With {.RecordingId = 2, .MainsFrequency = 60, .ExpectedBlockCount = 1, .SampleCount = 8,
            .RawData = Chr(3) & Chr(194) & Chr(72) & Chr(0) & Chr(3) & Chr(200) & Chr(73) & Chr(83), .StartTime = #3/1/2024 10:15:00 PM#}
        recording.InterpretOximeterRecordingRawData(New SleepData With {.StartDate = recording.StartTime})
        Dim path = IO.Path.GetTempFileName()

        Assert.True(recording.SaveRecordingAsFile(path))
        Dim loaded = CType(recording.LoadFromFile(path), OximeterRecordingFile)

        Assert.Equal(recording.RawData, loaded.RawData)
        Assert.Equal(8, loaded.DataLength)
        Assert.Equal(recording.StartTime, loaded.StartTime)
        Assert.Equal(recording.Signals.Select(Function(s) s.SignalType), loaded.Signals.Select(Function(s) s.SignalType))
        Assert.Equal(recording.Signals.SelectMany(Function(s) s.Samples), loaded.Signals.SelectMany(Function(s) s.Samples))
    End Sub
End Class
