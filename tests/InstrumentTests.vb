''' <summary>
''' Jobs that reach the instrument, run through BDS2VbAPICls against the stand-in in stubs/. Each
''' test starts with instrument 0 connected and ends by releasing the library.
''' </summary>
Public Class InstrumentTests
    Implements IDisposable

    Private Const OK As Integer = message.e_bds_bcerrSuccess
    Private ReadOnly api As New BDS2VbAPICls()

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this connection to index 0 on localhost is
    ''' made before every test.
    ''' </summary>
    Public Sub New()
        Assert.Equal(OK, api.VbConnectTCPIP(0, "localhost", 1000))
    End Sub

    ''' <summary>
    ''' VbFinalize disconnects and drops the stored std config, so no test inherits another test's
    ''' state. Its status is ignored because some tests finalize on their own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        api.VbFinalize()
    End Sub

    ''' <summary>
    ''' Uses the same order as the example program: funds and states first, then VbInitStdConfig,
    ''' whose status is returned for the caller to assert.
    ''' </summary>
    Private Function NewStdConfig(ByRef cfg As BDS2_StdConfig, ByRef funds As BDS2_Fundamentals, ByRef states As BDS2_MultiStates) As Integer
        api.VbInitFunds(funds)
        api.VbInitStates(states)
        Return api.VbInitStdConfig(0, cfg, funds, states)
    End Function

    <Fact>
    Public Sub DllRevision()
        Dim v As New VBDLL_VersionInfo
        Assert.Equal(OK, api.VbGetDLLRevision(v))
        Assert.Contains("stand-in", v.dllName)
        Assert.True(v.versionDate > 0)
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnect()
        Dim info As New VBBDS2_SystemInfo
        Assert.Equal(OK, api.VbGetSystemInfo(0, info))
        Assert.Equal(OK, api.VbDisconnect(0))
        ' Once the instrument is disconnected, both a further call and a second disconnect report
        ' NotConnected.
        Assert.Equal(CInt(message.e_bds_bcerrNotConnected), api.VbGetSystemInfo(0, info))
        Assert.Equal(CInt(message.e_bds_bcerrNotConnected), api.VbDisconnect(0))
        ' An empty host is refused with InvalidArgument. BDS2_MAX_CLIENTS is one past the last
        ' valid index, so it is an invalid handle.
        Assert.Equal(CInt(message.e_bds_bcerrInvalidArgument), api.VbConnectTCPIP(1, "", 1000))
        Assert.Equal(CInt(message.e_bds_bcerrInvalidHandle), api.VbConnectTCPIP(BDS2_MAX_CLIENTS, "localhost", 1000))
    End Sub

    <Fact>
    Public Sub NegativeIndexNeverReachesLibrary()
        Dim info As New VBBDS2_SystemInfo
        ' A negative index returns -1, which is not a message code. info is left as created, so
        ' model stays Nothing.
        Assert.Equal(-1, api.VbConnectTCPIP(-1, "", 1000))
        Assert.Equal(-1, api.VbGetSystemInfo(-1, info))
        Assert.Null(info.model)
    End Sub

    <Fact>
    Public Sub FinalizeDisconnectsAndForgets()
        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        Assert.Equal(OK, NewStdConfig(cfg, funds, states))
        Assert.Equal(OK, api.VbFinalize())
        ' After VbFinalize, index 0 is no longer connected. Reconnecting does not restore the std
        ' config that was set before.
        Assert.Equal(CInt(message.e_bds_bcerrNotConnected), api.VbStartScan(0))
        Assert.Equal(OK, api.VbConnectTCPIP(0, "localhost", 1000))
        Assert.Equal(CInt(message.e_bds_bcerrStdConfigNotInitialized), api.VbGetStdConfig(0, cfg, funds, states))
    End Sub

    <Fact>
    Public Sub InstrumentRevision()
        Dim v As New VBBDS2_VersionInfo
        Assert.Equal(OK, api.VbGetBDS2Revision(0, v))
        Assert.False(String.IsNullOrEmpty(v.productName))
        Assert.True(v.versionDate > 0)
    End Sub

    <Fact>
    Public Sub SystemTimeIsKeptAndRunsOn()
        ' The time is set 100 ms before the last day of a leap-year February ends. After the 200
        ' ms sleep the clock must have rolled into month 3, and the 150 to 2000 ms window allows
        ' for call delays.
        Dim t As New BDS2_DateAndTime With {.year = 2020, .month = 2, .day = 29, .hours = 23, .minutes = 59, .seconds = 59, .millis = 900}
        Assert.Equal(OK, api.VbSetSystemTime(0, t))
        Threading.Thread.Sleep(200)
        Dim got As New BDS2_DateAndTime
        Assert.Equal(OK, api.VbGetSystemTime(0, got))
        Dim read As New DateTime(got.year, got.month, got.day, got.hours, got.minutes, got.seconds, got.millis)
        Dim elapsed = (read - New DateTime(2020, 2, 29, 23, 59, 59, 900)).TotalMilliseconds
        Assert.InRange(elapsed, 150, 2000)
        Assert.Equal(3, CInt(got.month))
    End Sub

    <Fact>
    Public Sub SystemInfoSerialDiffersPerIndex()
        Dim a As New VBBDS2_SystemInfo, b As New VBBDS2_SystemInfo
        ' This adds a second connection on index 1; each index must report its own serial number.
        Assert.Equal(OK, api.VbConnectTCPIP(1, "localhost", 1000))
        Assert.Equal(OK, api.VbGetSystemInfo(0, a))
        Assert.Equal(OK, api.VbGetSystemInfo(1, b))
        Assert.Equal(CInt(BDS2_eComponentId.e_bds2_receiver), a.componentId)
        Assert.False(String.IsNullOrEmpty(a.model))
        Assert.NotEqual(a.serialNumber, b.serialNumber)
    End Sub

    <Fact>
    Public Sub AttenuationIsSetAndRefused()
        Dim a As New BDS2_AttnConfig
        Assert.Equal(OK, api.VbInitAttenuation(0, a))
        Assert.Equal(CByte(BDS2_eautoAGC.e_bds2AGC_ON), a.isAGCOn)
        a.attnVdB = BDS2_eManualAttunation.e_bds2Attn12dB
        a.attnIdB = BDS2_eManualAttunation.e_bds2Attn30dB
        Assert.Equal(OK, api.VbSetAttenuation(0, a))
        Dim bad = a
        ' 7 dB for voltage and 36 dB for current are refused, each with its own code.
        bad.attnVdB = 7
        Assert.Equal(CInt(message.e_bds_bcerrInvalidAttenVdB), api.VbSetAttenuation(0, bad))
        bad = a
        bad.attnIdB = 36
        Assert.Equal(CInt(message.e_bds_bcerrInvalidAttenIdB), api.VbSetAttenuation(0, bad))
        Dim got As New BDS2_AttnConfig
        ' Refused sets leave the last accepted setting in place, so the value read back equals a.
        Assert.Equal(OK, api.VbGetAttenuation(0, got))
        Assert.Equal(a, got)
    End Sub

    <Fact>
    Public Sub AveragingIsSetAndRefused()
        Dim c As New BDS2_AvgConfig With {.isAverageEnabled = 1, .averageWindowSize = BDS2_AVG_MAX_WIN_SIZE_SIMPLE}
        Assert.Equal(OK, api.VbSetAvgConfig(0, c))
        ' A window of 0 is refused while averaging is on, but it is accepted further down when
        ' averaging is off.
        Dim bad As New BDS2_AvgConfig With {.isAverageEnabled = 1, .averageWindowSize = 0}
        Assert.Equal(CInt(message.e_bds_bcerrInvalidAverageWindowSize), api.VbSetAvgConfig(0, bad))
        Dim got As New BDS2_AvgConfig
        Assert.Equal(OK, api.VbGetAvgConfig(0, got))
        Assert.Equal(c, got)
        Dim off As New BDS2_AvgConfig With {.isAverageEnabled = 0, .averageWindowSize = 0}
        Assert.Equal(OK, api.VbSetAvgConfig(0, off))
    End Sub

    <Fact>
    Public Sub StdConfigIsInitSetAndRead()
        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        api.VbInitFunds(funds)
        api.VbInitStates(states)
        ' No std config is stored before VbInitStdConfig, so reading it first reports
        ' StdConfigNotInitialized.
        Assert.Equal(CInt(message.e_bds_bcerrStdConfigNotInitialized), api.VbGetStdConfig(0, cfg, funds, states))
        Assert.Equal(OK, api.VbInitStdConfig(0, cfg, funds, states))
        ' The defaults are one fundamental at 13560000 Hz with BDS2_DEFAULT_V_NOISE_LVL.
        Assert.Equal(1UI, cfg.numFunds)
        Assert.Equal(13560000UI, funds.fund(0).freqHz)
        Assert.Equal(BDS2_DEFAULT_V_NOISE_LVL, funds.fund(0).vNoiseLevel)
        cfg.numFunds = 2
        funds.fund(1).freqHz = 2000000
        states.state(3).trkStateDuration = BDS2_STATE_DUR_MIN
        Assert.Equal(OK, api.VbSetStdConfig(0, cfg, funds, states))
        ' Fresh structures show that the values come back from the instrument and not from the
        ' caller's variables.
        Dim c2 As New BDS2_StdConfig, f2 As New BDS2_Fundamentals, s2 As New BDS2_MultiStates
        api.VbInitFunds(f2)
        api.VbInitStates(s2)
        Assert.Equal(OK, api.VbGetStdConfig(0, c2, f2, s2))
        Assert.Equal(2UI, c2.numFunds)
        Assert.Equal(2000000UI, f2.fund(1).freqHz)
        Assert.Equal(CUInt(BDS2_STATE_DUR_MIN), s2.state(3).trkStateDuration)
    End Sub

    <Fact>
    Public Sub StdConfigRefusesOutOfRange()
        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        Assert.Equal(OK, NewStdConfig(cfg, funds, states))
        cfg.numFunds = BDS2_MAX_FUNDAMENTALS + 1
        Assert.Equal(CInt(message.e_bds_bcerrInvalidNumFunds), api.VbSetStdConfig(0, cfg, funds, states))
        cfg.numFunds = 3
        ' Frequencies exactly at BDS2_STD_MIN_FREQ and BDS2_STD_MAX_FREQ are accepted and one
        ' above the top fails. fund(2) is the third fundamental, hence Fund3FreqOutofRange.
        funds.fund(1).freqHz = BDS2_STD_MIN_FREQ
        funds.fund(2).freqHz = BDS2_STD_MAX_FREQ + 1
        Assert.Equal(CInt(message.e_bds_bcerrFund3FreqOutofRange), api.VbSetStdConfig(0, cfg, funds, states))
        funds.fund(2).freqHz = BDS2_STD_MAX_FREQ
        cfg.dataUpdateRate = BDS2_STD_MIN_DATA_UPDATE_RATE - 1
        Assert.Equal(CInt(message.e_bds_bcerrDataUpdateRateOutofRange), api.VbSetStdConfig(0, cfg, funds, states))
        ' Every refused set leaves the stored config unchanged, so numFunds is still 1 from
        ' VbInitStdConfig.
        Dim got As New BDS2_StdConfig
        Assert.Equal(OK, api.VbGetStdConfig(0, got, funds, states))
        Assert.Equal(1UI, got.numFunds)
    End Sub

    <Fact>
    Public Sub ScanGivesConsistentDatasets()
        ' Scanning is refused until a std config has been initialised.
        Assert.Equal(CInt(message.e_bds_bcerrStdConfigNotInitialized), api.VbStartScan(0))
        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        Assert.Equal(OK, NewStdConfig(cfg, funds, states))
        funds.fund(0).freqHz = 2000000
        cfg.dataUpdateRate = 20
        Assert.Equal(OK, api.VbSetStdConfig(0, cfg, funds, states))
        ' Manual attenuation with AGC off; the header status and the attnV and attnI fields below
        ' echo these settings.
        Dim attn As New BDS2_AttnConfig With {.isAGCOn = 0, .attnVdB = 6, .attnIdB = 18}
        Assert.Equal(OK, api.VbSetAttenuation(0, attn))
        Dim avg As New BDS2_AvgConfig With {.isAverageEnabled = 1, .averageWindowSize = 4}
        Assert.Equal(OK, api.VbSetAvgConfig(0, avg))

        Assert.Equal(OK, api.VbStartScan(0))
        ' The range 2 to 60 leaves slack for timing around the 150 ms scan.
        Threading.Thread.Sleep(150)
        Assert.Equal(OK, api.VbStopScan(0))
        Dim n As Integer
        Assert.Equal(OK, api.VbGetStdNumMeasurements(0, n))
        Assert.InRange(n, 2, 60)

        Dim h As New BDS2_StdDatasetHeader, m As New BDS2_VIMeas
        Assert.Equal(OK, api.VbGetStdSingleDataset(0, h, m))
        Assert.Equal(CUInt(BDS2_eStatus.e_bds2StatusAGCOff), h.status)
        Assert.Equal(1US, h.numMeas)
        ' The first entry is the averaging window of 4 for the one fundamental, and the other
        ' entries stay 0.
        Assert.Equal(New Byte() {4, 0, 0}, h.numAvg)
        ' systemDate is the UTC date written as a yyyyMMdd integer.
        Assert.Equal(CInt(Now.ToUniversalTime().ToString("yyyyMMdd")), h.timestamp.systemDate)
        Assert.Equal(2000000UI, m.freq)
        ' fnum counts fundamentals from 1.
        Assert.Equal(ChrW(1), m.fnum)
        Assert.Equal(ChrW(6), m.attnV)
        Assert.Equal(ChrW(18), m.attnI)
        ' Zmag is V over I, and R and X are its cosine and sine parts at the phase in degrees.
        ' Delivered power V·I·cos(phase) equals forward minus reflected power. For example, V 10,
        ' I 2 and phase 60 give Zmag 5, R 2.5, X 4.33 and 10 W.
        Assert.Equal(m.voltage / m.current, m.Zmag, 3)
        Dim rad = m.phase * Math.PI / 180
        Assert.Equal(m.Zmag * Math.Cos(rad), m.R, 3)
        Assert.Equal(m.Zmag * Math.Sin(rad), m.X, 3)
        Assert.Equal(m.voltage * m.current * Math.Cos(rad), m.delPower, 2)
        Assert.Equal(m.delPower, m.fwdPower - m.rflPower, 6)

        Dim h2 As New BDS2_StdDatasetHeader, m2 As New BDS2_VIMeas
        Assert.Equal(OK, api.VbGetStdSingleDataset(0, h2, m2))
        ' Consecutive timestamps differ by the dataUpdateRate of 20.
        Assert.Equal(20, h2.timestamp.time - h.timestamp.time)
        ' Two datasets have already been read, so this loop drains the rest and the next read
        ' reports DataNotAvailable.
        For i = 3 To n
            Assert.Equal(OK, api.VbGetStdSingleDataset(0, h2, m2))
        Next
        Assert.Equal(CInt(message.e_bds_bcerrDataNotAvailable), api.VbGetStdSingleDataset(0, h2, m2))
    End Sub

    <Fact>
    Public Sub ScanKeepsAtMostMaxDatasets()
        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        Assert.Equal(OK, NewStdConfig(cfg, funds, states))
        ' At the minimum update rate, 300 ms of scanning is expected to bring the count up to
        ' BDS2_MAX_NUM_DATA_SETS and stop it there.
        cfg.dataUpdateRate = BDS2_STD_MIN_DATA_UPDATE_RATE
        Assert.Equal(OK, api.VbSetStdConfig(0, cfg, funds, states))
        Assert.Equal(OK, api.VbStartScan(0))
        Threading.Thread.Sleep(300)
        Dim n As Integer
        Assert.Equal(OK, api.VbGetStdNumMeasurements(0, n))
        Assert.Equal(BDS2_MAX_NUM_DATA_SETS, n)
        Assert.Equal(OK, api.VbStopScan(0))
    End Sub

    <Fact>
    Public Sub LastErrorString()
        Dim s As String = Nothing
        ' A known code yields its text. e_bds_bcerrTimeout yields a negative status and leaves s
        ' untouched.
        Assert.Equal(OK, api.VbGetLastErrorString(message.e_bds_bcerrFund1FreqOutofRange, s))
        Assert.Contains("out of range", s)
        s = "kept"
        Assert.True(api.VbGetLastErrorString(message.e_bds_bcerrTimeout, s) < 0)
        Assert.Equal("kept", s)
    End Sub
End Class
