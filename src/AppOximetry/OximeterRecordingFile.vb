' Decodes an oximeter recording, held as a string of characters, into SpO2, pulse, artifact and
' optional pleth signals, and builds text reports and logs from the same readings.
' InterpretOximeterRecordingRawData reads four-character binary records and resamples them in
' fixed-size segments chosen by the mains frequency. It then derives the sampling rates from
' ExpectedBlockCount. ParseSeriesCsv, ParseEventCsv and ParseHeaderDate instead read text lines
' from RawData and only feed the reports and logs. Every path appends to the shared PrimaryReport
' and log strings, so one instance should be parsed once, and SaveLogFiles needs the sleep data
' that a parse call stores first.
Imports DalroLor
Imports Localization
Imports System.Xml.Serialization

''' <summary>
''' Minolta300i OximeterRecording class.
''' </summary>
Public Class OximeterRecordingFile
    Inherits IOximeterRecording

    'Properties
    Public RecordingId As Short
    Public RecordedAt As Date
    ''' <summary>
    ''' Holds four characters per record: ComputeDurationSeconds divides it by 4 to get a record
    ''' count.
    ''' </summary>
    Public SampleCount As Long
    ''' <summary>
    ''' Source text for every parser, either packed four-character binary records or comma- or
    ''' space-separated text lines. DataLength is derived from it.
    ''' </summary>
    Public RawData As String
    ''' <summary>
    ''' Must be 50 or 60 for InterpretOximeterRecordingRawData, which otherwise throws
    ''' InvalidDataException. It also selects the duration factor in ComputeDurationSeconds, where
    ''' any other value is treated like 60.
    ''' </summary>
    Public MainsFrequency As Byte
    Public PaddingLength As Long
    ''' <summary>
    ''' Optional pleth stream of four-character big-endian values. When it is Nothing or empty, no
    ''' Pleth signal is created.
    ''' </summary>
    Public SecondaryRawData As String
    Public SecondaryMainsFrequency As Byte
    ''' <summary>
    ''' Number of blocks the recording should cover. It is the divisor for the SpO2, pulse and
    ''' artifact sample rate, and times 32 it is the exact length forced on the Pleth signal.
    ''' </summary>
    Public ExpectedBlockCount As Long
    Public ReservedFlag As Byte
    'Human readable data
    Public PrimaryReport As String = StringTable.GetString1()
    Public CountReport As String = StringTable.GetString1()
    Public SaturationLog As String = StringTable.GetString30()
    Public PulseLog As String = StringTable.GetString31()
    Public QualityLog As String = StringTable.GetString32()
    'Class members
    Private sleepDataUPE As PatientSafety.SleepData

    'Constructors
    Public Sub New()

    End Sub
    'Methods
    Protected Overrides Sub OnDownloadStatusChanged(ByVal e As OximeterDownloadStatusEventArgs)
        MyBase.OnDownloadStatusChanged(e)
    End Sub


    ''' <summary>
    ''' Excluded from XML because the value is computed from RawData and the setter rejects any
    ''' other value.
    ''' </summary>
    <XmlIgnore>
    Public Overrides Property DataLength As Long
        Get
            ' Len returns 0 when RawData is Nothing, so the getter does not throw on an unloaded
            ' instance.
            Return Len(RawData)
        End Get
        Set(value As Long)
            ' The setter only accepts the current RawData length, and only then forwards it to the
            ' base. Any other value throws.
            If value = Len(RawData) Then
                MyBase.DataLength = Len(RawData)
            Else
                Throw New NotSupportedException(StringTable.GetString33())
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds one report line from the formatted SpO2, the pulse and the status text from
    ''' InterpretOximeterRecordingStatusCode_520, joined by one separator. It appends that line to
    ''' PrimaryReport and also returns it. The ByRef arguments are read but not changed.
    ''' </summary>
    Private Function InterpretOximeterRecordingSPO2_520(ByRef SpO2 As Double, ByRef Pulse As Integer, ByRef LOX As String) As String
        Dim Result As String = StringTable.GetString1()
        Result = Format(SpO2, StringTable.GetString34()) & StringTable.GetString35() & Pulse.ToString & StringTable.GetString35() & InterpretOximeterRecordingStatusCode_520(SpO2, Pulse, LOX)
        PrimaryReport = PrimaryReport & Result & StringTable.GetString36()
        Return Result
    End Function

    Private Function InterpretOximeterRecordingSPO2Excursions_520(ByRef SPO2Excursion As Integer) As String
        Dim Result As String = StringTable.GetString1()
        Result = SPO2Excursion.ToString


        CountReport = CountReport & Result & StringTable.GetString36()


        Return Result
    End Function

    ''' <summary>
    ''' Appends one sample to each of the three logs, one line per call, so line n of every log
    ''' describes the same reading. SaveLogFiles later writes these logs.
    ''' </summary>
    Private Sub AddSignalValueSpO2_520(ByRef SpO2 As Double, ByRef Pulse As Integer, ByRef LOX As String)
        SaturationLog &= Format(SpO2, StringTable.GetString34()) & StringTable.GetString36()
        PulseLog &= Pulse.ToString & StringTable.GetString36()
        QualityLog &= InterpretOximeterRecordingStatusCode_520(SpO2, Pulse, LOX) & StringTable.GetString36()
    End Sub

    Public Sub SaveLogFiles()
        ' sleepDataUPE is set only by the parse methods, and XML loading does not restore it
        ' because it is private, so this throws until a parse has run on the instance.
        If IsNothing(sleepDataUPE) Then Throw New NotSupportedException(StringTable.GetString37())
        ' Creating the directory first lets the three saves succeed on a first run.
        ' CreateDirectory does nothing when the directory exists.
        IO.Directory.CreateDirectory(ReportUtilities.StoragePath)
        ' The three file names share the start date formatted the same way and differ only by
        ' suffix, which keeps the logs of one recording together.
        ReportUtilities.SaveEncryptedFile(ReportUtilities.StoragePath & sleepDataUPE.StartDate.ToString(StringTable.GetString38()) & StringTable.GetString39(), SaturationLog, False)
        ReportUtilities.SaveEncryptedFile(ReportUtilities.StoragePath & sleepDataUPE.StartDate.ToString(StringTable.GetString38()) & StringTable.GetString40(), PulseLog, False)
        ReportUtilities.SaveEncryptedFile(ReportUtilities.StoragePath & sleepDataUPE.StartDate.ToString(StringTable.GetString38()) & StringTable.GetString41(), QualityLog, False)
    End Sub

    ''' <summary>
    ''' Maps a sample to status text in two stages. First LOX selects one of three texts: empty or
    ''' blank-equivalent, one of two listed codes, or anything else. Then a zero SpO2, a zero pulse
    ''' or one further code overrides the result with a fourth text. LOX must not be Nothing,
    ''' because Equals is called on it.
    ''' </summary>
    Private Function InterpretOximeterRecordingStatusCode_520(ByRef SPO2 As Double, ByRef Pulse As Integer, ByRef LOX As String) As String
        'the status byte contains data quality information

        Dim result As String
        result = LOX
        ' Or does not short-circuit, so Trim is evaluated even when LOX is empty, which is
        ' harmless for an empty string.
        If LOX.Equals(String.Empty) Or LOX.Trim.Equals(StringTable.GetString42()) Then
            result = StringTable.GetString43()
        ElseIf LOX = StringTable.GetString26() Or LOX = StringTable.GetString44() Then
            result = StringTable.GetString45()
        Else
            result = StringTable.GetString46()
        End If
        If SPO2 = 0 Or Pulse = 0 Or LOX = StringTable.GetString47() Then
            result = StringTable.GetString48()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Integer form of the status mapping, with codes 0, 1 and 2 for the three LOX cases and 3 for
    ''' the zero or marker override. The initial -1 is always overwritten by a branch. Keep the
    ''' conditions in step with InterpretOximeterRecordingStatusCode_520, because one feeds the
    ''' artifact signal and the other the reports.
    ''' </summary>
    Private Function InterpretOximeterRecordingStatusCodeInteger(ByRef SPO2 As Double, ByRef Pulse As Integer, ByRef LOX As String) As Integer
        'the status byte contains data quality information

        Dim result As Integer = -1
        If LOX.Equals(String.Empty) Or LOX.Trim.Equals(StringTable.GetString42()) Then
            result = 0
        ElseIf LOX = StringTable.GetString26() Or LOX = StringTable.GetString44() Then
            result = 1
        Else
            result = 2
        End If
        If SPO2 = 0 Or Pulse = 0 Or LOX = StringTable.GetString47() Then
            result = 3
        End If

        Return result
    End Function

    ''' <summary>
    ''' Stores the sleep data, decodes every four-character record into the SpO2, pulse and artifact
    ''' signals, and resamples them per segment. It then decodes and length-fixes the optional pleth
    ''' stream, sets the sample rates and prepends headers to both reports. It returns PrimaryReport
    ''' and raises progress events along the way.
    ''' </summary>
    Public Overrides Function InterpretOximeterRecordingRawData(sleepDataUPE As PatientSafety.SleepData) As String
        Me.sleepDataUPE = sleepDataUPE
        Dim statusByte As Integer = 0
        Dim SpO2 As Double
        Dim pulseRate As Integer = 0
        Dim byteCount As Long
        Dim signalSampleCount As Integer = 0
        Dim plethSampleCount As Integer = 0
        Dim SamplingRate As Double = 0
        Dim PulseSamplingRate As Double = 0
        Dim humanReadableData As String = StringTable.GetString1()
        Dim sampleRate As Integer = 0

        ' sampleRate only chooses which resampling branch runs below. It is not stored on the
        ' signals.
        If MainsFrequency = 50 Then
            sampleRate = 50
        ElseIf MainsFrequency = 60 Then
            sampleRate = 60
        Else
            Throw New IO.InvalidDataException(StringTable.GetString49())
        End If

        Signals.Add(New OximeterSignal(OximeterSignalType.SpO2))
        Signals.Add(New OximeterSignal(OximeterSignalType.Pulse))
        Signals.Add(New OximeterSignal(OximeterSignalType.OximetryArtifact))

        Dim numberOfStatesInCurrentSegment As Integer = 0
        ' Each record is four characters. The first two are SpO2 in tenths as a big-endian
        ' 16-bit value, the third is read into pulseRate and the fourth into statusByte. RawData's length
        ' must be a multiple of four; otherwise Mid returns an empty string for the last
        ' record and Asc throws.
        For byteCount = 1 To RawData.Length Step 4
            ' byteCount - 1 steps by 4, so this fires at byteCount 1, 101, 201 and so on, that is
            ' once every 25 records.
            If (byteCount - 1) Mod 100 = 0 Then
                OnDownloadStatusChanged(New OximeterDownloadStatusEventArgs(RecordingId, byteCount, byteCount, RawData.Length))
            End If

            ' Example: characters with codes 3 and 200 give 3 * 256 + 200 = 968, which becomes an
            ' SpO2 of 96.8 below.
            Dim SpO2value As Integer = (Asc(Mid(RawData, byteCount, 1)) * 256) + Asc(Mid(RawData, byteCount + 1, 1))

            pulseRate = Asc(Mid(RawData, byteCount + 2, 1))
            statusByte = Asc(Mid(RawData, byteCount + 3, 1))
            SpO2 = SpO2value / 10
            humanReadableData = humanReadableData & CStr(SpO2) & StringTable.GetString35() & CStr(pulseRate) & IIf(statusByte = 0, String.Empty, StringTable.GetString35() & Chr(statusByte)) & StringTable.GetString36()

            numberOfStatesInCurrentSegment = numberOfStatesInCurrentSegment + 1

            ' pulseRate carries the third byte and is passed as the pulse value to both the status
            ' code and the Pulse signal. The fourth byte becomes a one-character status,
            ' and a zero byte maps to an empty status.
            GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples.Add(InterpretOximeterRecordingStatusCodeInteger(SpO2, pulseRate, IIf(statusByte = 0, String.Empty, Chr(statusByte))))
            GetSignalBySignalType(OximeterSignalType.SpO2).Samples.Add(SpO2)
            GetSignalBySignalType(OximeterSignalType.Pulse).Samples.Add(pulseRate)


            ' At 60 Hz each run of 15 records becomes 16 samples. After the 15th add, the sample 7
            ' from the end is duplicated in place in all three signals, so they stay the same
            ' length. The 16/15 ratio matches the factor in ComputeDurationSeconds.
            If numberOfStatesInCurrentSegment = 15 And sampleRate = 60 Then

                Dim TempIndex As Integer = GetSignalBySignalType(OximeterSignalType.SpO2).Samples.Count - 7

                GetSignalBySignalType(OximeterSignalType.SpO2).Samples.Insert(TempIndex, GetSignalBySignalType(OximeterSignalType.SpO2).Samples(TempIndex))
                GetSignalBySignalType(OximeterSignalType.Pulse).Samples.Insert(TempIndex, GetSignalBySignalType(OximeterSignalType.Pulse).Samples(TempIndex))
                GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples.Insert(TempIndex, GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples(TempIndex))

                signalSampleCount = signalSampleCount + 1
                numberOfStatesInCurrentSegment = 0
            End If

            ' At 50 Hz each run of 25 records becomes 24 samples by removing the sample 12 from
            ' the end in every signal. The 24/25 ratio matches ComputeDurationSeconds.
            If numberOfStatesInCurrentSegment = 25 And sampleRate = 50 Then

                GetSignalBySignalType(OximeterSignalType.SpO2).Samples.RemoveAt(GetSignalBySignalType(OximeterSignalType.SpO2).Samples.Count - 12)
                GetSignalBySignalType(OximeterSignalType.Pulse).Samples.RemoveAt(GetSignalBySignalType(OximeterSignalType.Pulse).Samples.Count - 12)
                GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples.RemoveAt(GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples.Count - 12)

                signalSampleCount = signalSampleCount - 1
                numberOfStatesInCurrentSegment = 0
            End If


            ' Reports and logs are written per original record, after the resampling step, so they
            ' hold no duplicated or dropped entries and can differ in length from the signals.
            InterpretOximeterRecordingSPO2_520(SpO2, pulseRate, IIf(statusByte = 0, String.Empty, Chr(statusByte)))
            AddSignalValueSpO2_520(SpO2, pulseRate, IIf(statusByte = 0, String.Empty, Chr(statusByte)))

            ' With the extra +1 and -1 above, signalSampleCount always equals the number of samples
            ' in each of the three signals.
            signalSampleCount = signalSampleCount + 1
        Next

        '*******Extract pulse data **********

        If Not IsNothing(SecondaryRawData) Then
            ' sampleRate is reused here for the pleth stream, which has its own mains frequency
            ' and its own InvalidDataException.
            If SecondaryRawData.Length > 0 Then
                If SecondaryMainsFrequency = 50 Then
                    sampleRate = 50
                ElseIf SecondaryMainsFrequency = 60 Then
                    sampleRate = 60
                Else
                    Throw New IO.InvalidDataException(StringTable.GetString50())
                End If

                Signals.Add(New OximeterSignal(OximeterSignalType.Pleth))

                numberOfStatesInCurrentSegment = 0
                For pos As Integer = 1 To SecondaryRawData.Length Step 4

                    numberOfStatesInCurrentSegment = numberOfStatesInCurrentSegment + 1
                    ' Each four-character big-endian value is negated before it is stored.
                    GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Add(0 - ReadBigEndian(SecondaryRawData, pos, 4))

                    ' At 60 Hz every 75 pleth values become 64. Eleven values spread across the
                    ' segment are removed, highest offset first, so each earlier offset still
                    ' points at its original position.
                    If numberOfStatesInCurrentSegment = 75 And sampleRate = 60 Then

                        Dim TempIndex As Integer = GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Count - 75

                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 70)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 63)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 57)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 50)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 43)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 37)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 30)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 23)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 16)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 9)
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveAt(TempIndex + 2)

                        plethSampleCount = plethSampleCount - 11
                        numberOfStatesInCurrentSegment = 0
                    End If
                    ' At 50 Hz every 125 pleth values become 128. Three values are duplicated in
                    ' place, highest offset first, so the lower offsets are not shifted by earlier
                    ' inserts.
                    If numberOfStatesInCurrentSegment = 125 And sampleRate = 50 Then

                        Dim TempIndex As Integer
                        TempIndex = GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Count - 125


                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Insert(TempIndex + 103, GetSignalBySignalType(OximeterSignalType.Pleth).Samples(TempIndex + 103))
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Insert(TempIndex + 62, GetSignalBySignalType(OximeterSignalType.Pleth).Samples(TempIndex + 62))
                        GetSignalBySignalType(OximeterSignalType.Pleth).Samples.Insert(TempIndex + 20, GetSignalBySignalType(OximeterSignalType.Pleth).Samples(TempIndex + 20))


                        plethSampleCount = plethSampleCount + 3
                        numberOfStatesInCurrentSegment = 0
                    End If

                    ' plethSampleCount tracks the Pleth signal's sample count, including the
                    ' removals and insertions above.
                    plethSampleCount = plethSampleCount + 1
                Next

                'the length should always be right, but in certain study samples it was longer than the two other signals
                'so cut it down, if it's longer
                Dim deltaToChDataLength As Integer = plethSampleCount - (ExpectedBlockCount * 32)

                ' The Pleth signal is forced to exactly ExpectedBlockCount * 32 samples: extra
                ' samples are cut from the end and a shortfall is padded with zeros. For
                ' example, 960 blocks need 30720 samples.
                If deltaToChDataLength > 0 Then


                    ' Drops everything after the first ExpectedBlockCount * 32 samples. For
                    ' example, 30730 samples with 960 blocks lose the last 10.
                    GetSignalBySignalType(OximeterSignalType.Pleth).Samples.RemoveRange((ExpectedBlockCount * 32), deltaToChDataLength)

                ElseIf deltaToChDataLength < 0 Then

                    Dim zeroPadding As New List(Of Single)
                    For index As Integer = 1 To Math.Abs(deltaToChDataLength) Step 1
                        zeroPadding.Add(0)
                    Next
                    GetSignalBySignalType(OximeterSignalType.Pleth).Samples.AddRange(zeroPadding)

                End If

                ' A fixed 32 pleth samples per block, the same figure used above to set the target
                ' length. Without pleth data PulseSamplingRate stays 0, and that value appears in
                ' the CountReport header.
                PulseSamplingRate = 32
                GetSignalBySignalType(OximeterSignalType.Pleth).SampleRate = PulseSamplingRate
            End If
        End If

        ' Rate is resampled samples per expected block, rounded to four decimals. For example,
        ' 1500 records at 60 Hz give 100 segments of 16, that is 1600 samples, and with 1600
        ' blocks the rate is 1.
        SamplingRate = signalSampleCount / ExpectedBlockCount
        SamplingRate = Math.Round(SamplingRate, 4)
        GetSignalBySignalType(OximeterSignalType.SpO2).SampleRate = SamplingRate
        GetSignalBySignalType(OximeterSignalType.OximetryArtifact).SampleRate = SamplingRate
        GetSignalBySignalType(OximeterSignalType.Pulse).SampleRate = SamplingRate

        ' The headers are prepended only after the loop, because they need the computed rates.
        ' PrimaryReport already holds one line per record at this point.
        PrimaryReport = sleepDataUPE.StartDate.ToString(StringTable.GetString51()) & StringTable.GetString52() & SamplingRate & StringTable.GetString53() & PrimaryReport
        CountReport = sleepDataUPE.StartDate.ToString(StringTable.GetString51()) & StringTable.GetString52() & PulseSamplingRate & StringTable.GetString54() & CountReport

        ' A final event with every count set to the full length tells listeners the decode is
        ' complete.
        OnDownloadStatusChanged(New OximeterDownloadStatusEventArgs(RawData.Length, RawData.Length, RawData.Length, RawData.Length))

        Return PrimaryReport
    End Function


    Public Function GetPrimaryReport() As String
        Return PrimaryReport
    End Function

    Public Function GetCountReport() As String
        Return CountReport
    End Function

    ''' <summary>
    ''' Reads length characters starting at the 1-based position start as a big-endian number. The
    ''' last character has weight 1 and each earlier one is worth 256 times more. For example, codes
    ''' 0, 0, 1, 2 give 1 * 256 + 2 = 258.
    ''' </summary>
    Private Function ReadBigEndian(ByRef dataStream As String, ByVal start As Integer, ByVal length As Integer) As Long
        Dim res As Long = 0
        For i As Integer = start + length - 1 To start Step -1
            res = res + Asc(Mid(dataStream, i, 1)) * (256 ^ (start + length - 1 - i))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Skips two header lines, then reads comma-separated lines until the end or the first blank
    ''' line. Fields are fixed-width, read from their second character on. Only the reports and logs
    ''' are filled, and no signals are built. There is no Catch, so any parse error propagates to
    ''' the caller.
    ''' </summary>
    Public Function ParseSeriesCsv(ByRef sleepDataUPE As PatientSafety.SleepData) As String
        Me.sleepDataUPE = sleepDataUPE

        Dim resultString As String
        Dim startTime As Date
        Dim endTime As Date = Nothing
        Dim SPO2 As Double = 0
        Dim PULSE As Integer = 0
        Dim LOX As String = String.Empty
        startTime = Nothing
        Try
            Dim ReadIn As New System.IO.StringReader(RawData)
            ReadIn.ReadLine()
            ReadIn.ReadLine()
            'Data Lines
            Dim ReadString As String = ReadIn.ReadLine()
            Dim ImportData As String()
            'Take line by line, split it and put the data to the datafields
            While Not ReadString Is Nothing AndAlso Not ReadString.Trim().Equals(String.Empty)
                ImportData = ReadString.Split(","c)
                'Read off start time
                If startTime = Nothing Then
                    ' Only the first data line sets the start time, from the date and time fields.
                    ' Each field must have at least nine characters, or Substring throws.
                    startTime = Date.Parse(ImportData(0).Substring(1, 8).Trim() & StringTable.GetString55() & ImportData(1).Substring(1, 8).Trim())
                End If
                'Interpret data stream
                SPO2 = Double.Parse(ImportData(2).Substring(1, 5).Trim())
                PULSE = Integer.Parse(ImportData(3).Substring(1, 3).Trim())
                LOX = ImportData(4).Substring(1, 1).Trim()

                'Create output
                InterpretOximeterRecordingSPO2_520(SPO2, PULSE, LOX)
                AddSignalValueSpO2_520(SPO2, PULSE, LOX)

                'Read off end time
                endTime = Date.Parse(ImportData(0).Substring(1, 8).Trim() & StringTable.GetString55() & ImportData(1).Substring(1, 8).Trim())
                ReadString = ReadIn.ReadLine()
            End While
            ' Date Nothing is the minimum date, so these only replace the stored dates when at
            ' least one line was parsed.
            If startTime > Nothing Then sleepDataUPE.StartDate = startTime
            If endTime > Nothing Then sleepDataUPE.EndDate = endTime
            Me.PrimaryReport = sleepDataUPE.StartDate.ToString(StringTable.GetString51()) & StringTable.GetString56() & PrimaryReport
            resultString = PrimaryReport
        Finally
        End Try
        Return resultString
    End Function

    ''' <summary>
    ''' Skips four header lines, then reads comma-separated lines of SpO2, pulse, status and a
    ''' timestamp until the end or a blank line. Missing seconds are filled before a line whose
    ''' values are blank. The first timestamp becomes the start date and the last one the end date.
    ''' </summary>
    Public Function ParseEventCsv(ByRef sleepDataUPE As PatientSafety.SleepData) As String
        Me.sleepDataUPE = sleepDataUPE

        Dim startDate As Date
        Dim endDate As Date
        Dim SPO2 As Double = 0
        Dim PULSE As Integer = 0
        Dim LOX As String = String.Empty

        Try
            startDate = Date.MinValue
            endDate = Date.MinValue
            Dim ReadIn As New System.IO.StringReader(RawData)
            ReadIn.ReadLine()
            ReadIn.ReadLine()
            ReadIn.ReadLine()
            ReadIn.ReadLine()
            'Data Lines
            Dim ReadString As String = ReadIn.ReadLine()
            Dim ImportData As String()
            'Take line by line, split it and put the data to the datafields
            While Not IsNothing(ReadString) AndAlso Not ReadString.Trim().Equals(String.Empty)

                ImportData = ReadString.Split(","c)

                ' startDate was set to Date.MinValue, which equals Nothing for Date, so this is
                ' true only for the first data line.
                If startDate = Nothing Then
                    startDate = Date.Parse(ImportData(3))
                End If

                ' Gaps are filled only when both SpO2 and pulse are blank, a previous time exists,
                ' and this line is not exactly one second after it. Example: previous 10:00:00 and
                ' current 10:00:04 add placeholders for :01, :02 and :03, and then the current
                ' line itself is added.
                If ImportData(0).Trim().Equals(String.Empty) And ImportData(1).Trim().Equals(String.Empty) And endDate <> Date.MinValue And endDate.AddSeconds(1) <> Date.Parse(ImportData(3)) Then
                    ' The loop stops once the previous time plus one second reaches this line's
                    ' time, so a line at or before the previous time adds none.
                    While endDate.AddSeconds(1) < Date.Parse(ImportData(3))
                        InterpretOximeterRecordingSPO2_520(0, 0, StringTable.GetString57())
                        AddSignalValueSpO2_520(0, 0, StringTable.GetString57())
                        endDate = endDate.AddSeconds(1)
                    End While
                End If

                'Interpret data stream
                SPO2 = Double.Parse(IIf(ImportData(0).Trim().Equals(String.Empty), StringTable.GetString43(), ImportData(0).Trim()))
                PULSE = Integer.Parse(IIf(ImportData(1).Trim().Equals(String.Empty), StringTable.GetString43(), ImportData(1).Trim()))
                LOX = ImportData(2).Trim()

                'Create output
                InterpretOximeterRecordingSPO2_520(SPO2, PULSE, LOX)
                AddSignalValueSpO2_520(SPO2, PULSE, LOX)



                ' Every line, including a gap line, advances endDate, and the next line's gap
                ' check measures from here.
                endDate = Date.Parse(ImportData(3))
                ReadString = ReadIn.ReadLine()

            End While
            'A start date is determined, as soon as a valid datetime is in the file
            'Some files do not contain a valid start date at all, so it never get's reset
            If startDate > Nothing Then sleepDataUPE.StartDate = startDate
            'The end date for Minolta 300i is the last saved line, that is always a valid datetime, and not the last line of the file
            If endDate > Nothing Then sleepDataUPE.EndDate = endDate
            Me.PrimaryReport = sleepDataUPE.StartDate.ToString(StringTable.GetString51()) & StringTable.GetString56() & PrimaryReport
        Catch ex As Exception

            Throw ex
        End Try
        Return PrimaryReport
    End Function


    ''' <summary>
    ''' Reads a start date and time from the title line, skips two lines, then reads space-separated
    ''' lines of time, SpO2 and pulse. Each time takes its date from the previous timestamp. Only
    ''' PrimaryReport is filled, not the logs. At the end endTime holds the title date and startTime
    ''' the last line's time, and they are stored as StartDate and EndDate in that order.
    ''' </summary>
    Public Function ParseHeaderDate(ByRef sleepDataUPE As PatientSafety.SleepData) As String
        Dim resultString As String
        Dim endTime As Date = Nothing
        Try
            Dim startTime As Date
            Dim ReadIn As New System.IO.StringReader(RawData)
            'Get the title line
            Dim ReadString As String = ReadIn.ReadLine()
            'Extract start date from title line
            ReadString = ReadString.Substring(ReadString.IndexOf(StringTable.GetString58()) + 1, ReadString.Length - ReadString.IndexOf(StringTable.GetString58()) - 1).Trim()
            endTime = Date.Parse(ReadString)
            startTime = endTime

            ReadIn.ReadLine()
            ReadIn.ReadLine()

            'Data Lines
            Dim isFirstDataline As Boolean = False
            ReadString = ReadIn.ReadLine()
            While Not IsNothing(ReadString) AndAlso Not ReadString.Trim().Equals(String.Empty)
                ' Split on a single space, so the fields must be separated by exactly one space.
                ' Extra spaces create empty fields and shift the indexes.
                Dim ImportData As String() = ReadString.Split(" "c)

                ' The date comes from the previous timestamp and the time from the line.
                Dim currentDateTime As Date = Date.Parse(startTime.ToString(StringTable.GetString59()) & StringTable.GetString55() & ImportData(0).Trim())
                ' Only the first line whose time falls before the previous line's moves to the
                ' next day, so one midnight crossing is handled. Later lines take the new date
                ' from startTime.
                If currentDateTime < startTime And Not isFirstDataline Then
                    currentDateTime = currentDateTime.AddDays(1)
                    isFirstDataline = True
                End If

                ' LOX stays empty here, so the status text comes from the empty-status branch
                ' unless SpO2 or pulse is 0.
                Dim SPO2 As Double = Double.Parse(ImportData(1).Trim())
                Dim PULSE As Integer = Integer.Parse(ImportData(2).Trim())
                Dim LOX As String = String.Empty
                'Call interpreter that interprets codes
                InterpretOximeterRecordingSPO2_520(SPO2, PULSE, LOX)
                startTime = currentDateTime
                'Read on
                ReadString = ReadIn.ReadLine()
            End While
            ' sleepDataUPE is stored only after the loop succeeds, unlike the other parsers, so a
            ' failed parse leaves any earlier sleep data in place.
            sleepDataUPE.StartDate = endTime
            sleepDataUPE.EndDate = startTime
            Me.sleepDataUPE = sleepDataUPE


            Me.PrimaryReport = sleepDataUPE.StartDate.ToString(StringTable.GetString51()) & StringTable.GetString56() & PrimaryReport
            resultString = PrimaryReport
        Catch ex As Exception

            Throw ex
        End Try
        Return resultString
    End Function

    ''' <summary>
    ''' Serializes the runtime type with XmlSerializer, which writes public fields and properties.
    ''' The private sleep data and the ignored DataLength are not included.
    ''' </summary>
    Public Function SerializeToXml() As String
        Dim serializer As New XmlSerializer(Me.GetType)
        Dim writer As New IO.StringWriter
        serializer.Serialize(writer, Me)
        writer.Close()
        Return writer.ToString()
    End Function

    Public Overrides Function SaveRecordingAsFile(path As String) As Boolean
        Return Me.WriteXmlFile(path)
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites an existing file. Any failure in opening, serializing or writing
    ''' returns False instead of throwing.
    ''' </summary>
    Public Function WriteXmlFile(ByVal absoluteFilename As String) As Boolean
        Try
            Dim fs As New IO.FileStream(absoluteFilename, IO.FileMode.Create)
            Dim writer As New IO.StreamWriter(fs)

            writer.Write(SerializeToXml())

            writer.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Overrides Function LoadOximeterRecordings() As System.Collections.Generic.List(Of DalroLor.IOximeterRecording)
        ' This class loads recordings only one file at a time through LoadFromFile.
        Throw New NotSupportedException
    End Function

    'Deserialize from file - does break encapsulation! - only use for testing
    Public Overrides Function LoadFromFile(ByVal absoluteFilename As String) As DalroLor.IOximeterRecording
        Return ReadFromFile(absoluteFilename)
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing (FileMode.Open), unreadable or not valid XML for
    ''' this type. On success the new instance is replaced by the deserialized one.
    ''' </summary>
    Public Shared Function ReadFromFile(ByVal absoluteFilename As String) As OximeterRecordingFile
        Dim result As OximeterRecordingFile = New OximeterRecordingFile
        Try
            Dim fs As New IO.FileStream(absoluteFilename, IO.FileMode.Open)
            Dim reader As New IO.StreamReader(fs)

            Dim xmlContent As String = reader.ReadToEnd()
            reader.Close()

            result = ReportUtilities.DeserializeXml(xmlContent, result.GetType)

        Catch ex As Exception
            Return Nothing
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Record count (SampleCount / 4) times the resampling ratio: 24/25 at 50 Hz and 16/15
    ''' otherwise. Example: SampleCount 6000 gives 1500 records, so 1440 at 50 Hz and 1600 at 60 Hz,
    ''' the resampled sample counts the decoder produces for whole segments. The Double result is
    ''' converted to Long on return.
    ''' </summary>
    Public ReadOnly Property ComputeDurationSeconds() As Long
        Get
            Dim conversionFactor As Double
            If MainsFrequency = 50 Then
                conversionFactor = 24 / 25
            Else
                conversionFactor = 16 / 15
            End If

            Return conversionFactor * (SampleCount / 4)
        End Get
    End Property

End Class
