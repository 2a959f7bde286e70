''' <summary>
''' OximeterDevice against the FTDI stand-in (stubs/ftd2xx): two emulated oximeters, each holding
''' the recordings of the stand-in's recordings.txt. The second one is erased by its test.
''' </summary>
Public Class DeviceTests

    Private Shared ReadOnly Oximeters As List(Of IOximeter) = OximeterDevice.FindOximeters()

    Private Shared ReadOnly Recording2SpO2 As Single() = {96.2, 96.5, 97.0, 96.8, 95.5, 94.1, 93.0, 92.5, 93.8, 93.8, 95.0, 0.0, 96.0, 96.3, 96.6, 96.7}

    Private Shared Function Samples(ByVal recording As IOximeterRecording, ByVal type As OximeterSignalType) As List(Of Single)
        Return recording.GetSignalBySignalType(type).Samples
    End Function

    Private Shared Function Study(ByVal device As IOximeter, ByVal ParamArray numbers() As Integer) As SleepStudy
        Dim result As New SleepStudy()
        Dim recordings = device.GetRecordings()
        For Each number In numbers
            result.Add(recordings(number - 1))
        Next
        Return result
    End Function

    <Fact>
    Public Sub FindsTheConnectedOximeters()
        Assert.Equal({"SIM00001", "SIM00002"}, Oximeters.Select(Function(o) o.SerialNumber))
        Assert.All(Oximeters, Sub(o) Assert.Equal("Stand-in Oximeter", o.Description))
        Assert.True(Oximeters(0).IsConnected)
    End Sub

    <Fact>
    Public Sub ListsTheRecordingsOfTheDirectory()
        Dim recordings = Oximeters(0).GetRecordings()

        Assert.Equal({#3/2/2024 1:00:00 AM#, #3/1/2024 10:15:00 PM#, #3/2/2024 6:00:00 AM#}, recordings.Select(Function(r) r.StartTime))
        Assert.Equal({#3/2/2024 1:00:24 AM#, #3/1/2024 10:15:16 PM#, #3/2/2024 6:01:36 AM#}, recordings.Select(Function(r) r.EndTime))
    End Sub

    <Fact>
    Public Sub DownloadsAndInterpretsAStudyAt60And50HzMains()
        Dim device = Oximeters(0)
        Dim progress As Integer
        AddHandler device.IOximeterDownloadStatusChanged, Sub(sender, e) progress += 1

        Dim recordings = device.GetAndInterpretRecordings(Study(device, 2, 1))
        Dim sixty = recordings(0), fifty = recordings(1)

        Assert.True(sixty.DataSuccessfullyDownloaded AndAlso fifty.DataSuccessfullyDownloaded)
        Assert.Equal(Recording2SpO2, Samples(sixty, OximeterSignalType.SPO2))
        Assert.Equal(New Single() {72, 72, 73, 74, 75, 77, 78, 80, 79, 79, 76, 0, 74, 73, 72, 72}, Samples(sixty, OximeterSignalType.Pulse))
        Assert.Equal(New Single() {0, 0, 0, 0, 1, 1, 2, 0, 0, 0, 1, 3, 0, 0, 0, 0}, Samples(sixty, OximeterSignalType.OximetryArtifact))
        Assert.Equal(1.0, sixty.GetSignalBySignalType(OximeterSignalType.SPO2).SampleRate)
        Dim pleth = sixty.GetSignalBySignalType(OximeterSignalType.Pleth)
        Assert.Equal(32.0, pleth.SampleRate)
        Assert.Equal(16 * 32, pleth.Samples.Count)
        Assert.Equal(New Single() {-1000, -1100, -1300, -1400}, pleth.Samples.Take(4))
        Dim kept = Enumerable.Range(0, 25).Where(Function(i) i <> 13)
        Assert.Equal(kept.Select(Function(i) CSng((950 + i) / 10)), Samples(fifty, OximeterSignalType.SPO2))
        Assert.Equal(kept.Select(Function(i) CSng(60 + i)), Samples(fifty, OximeterSignalType.Pulse))
        Assert.Equal(1.0, fifty.GetSignalBySignalType(OximeterSignalType.SPO2).SampleRate)
        Assert.Null(fifty.GetSignalBySignalType(OximeterSignalType.Pleth))
        Assert.True(progress > 0)
    End Sub

    <Fact>
    Public Sub APacketWithAWrongChecksumIsSentAgain()
        Dim device = Oximeters(0)
        Dim log = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("FTDISTUB_BADSUM", "1")
        Environment.SetEnvironmentVariable("FTDISTUB_LOG", log)
        Try
            Dim recording = device.GetAndInterpretRecordings(Study(device, 2))(0)

            Assert.True(recording.DataSuccessfullyDownloaded)
            Assert.Equal(Recording2SpO2, Samples(recording, OximeterSignalType.SPO2))
            Assert.Equal({"resend SIM00001"}, IO.File.ReadAllLines(log))
        Finally
            Environment.SetEnvironmentVariable("FTDISTUB_BADSUM", Nothing)
            Environment.SetEnvironmentVariable("FTDISTUB_LOG", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub SetsClockBodyAndSyncTimeAndErases()
        Dim device = CType(Oximeters(1), OximeterDevice)
        Dim log = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("FTDISTUB_LOG", log)
        Try
            device.Clock = #5/6/2024 10:15:30 PM#
            device.Body = 300
            device.SetSyncTime(#7:05:00 AM#)

            Assert.True(device.Clear())
            Assert.Empty(device.GetRecordings())
            Assert.Equal(300, device.Body)
            Assert.Equal({"clock SIM00002 2024-05-06 22:15:30", "body SIM00002 300", "sync SIM00002 07:05", "erase SIM00002"}, IO.File.ReadAllLines(log))
        Finally
            Environment.SetEnvironmentVariable("FTDISTUB_LOG", Nothing)
        End Try
    End Sub
End Class
