''' <summary>
''' Example: connects instrument 0 to the host given, measures at the frequency given in Hz and
''' prints what it measured. Usage: Example host frequencyHz
''' </summary>
Module Program
    ''' <summary>
    ''' Any status but success prints the library's text and ends the process with exit code 1, so
    ''' Main goes on only after calls that succeeded.
    ''' </summary>
    Private ReadOnly api As New BDS2VbAPICls()

    ''' <summary>Prints the library's text for a status other than e_bds_bcerrSuccess and stops.</summary>
    Private Sub Check(callName As String, status As Integer)
        If status = message.e_bds_bcerrSuccess Then Return
        ' Printed when VbGetLastErrorString fails, since a failing call leaves the string
        ' unchanged.
        Dim text As String = "(no text for this code)"
        api.VbGetLastErrorString(status, text)
        Console.WriteLine($"{callName} returned {status}: {text}")
        Environment.Exit(1)
    End Sub

    ''' <summary>
    ''' Returns 2 for a wrong argument count or a frequency that cannot be read, and 0 when every
    ''' step succeeds.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Usage: Example host frequencyHz")
            Return 2
        End If

        Dim version As New VBDLL_VersionInfo
        Check("VbGetDLLRevision", api.VbGetDLLRevision(version))
        Console.WriteLine($"Library: {version.dllName} {version.major}.{version.minor} of {version.versionDate}")

        Check("VbConnectTCPIP", api.VbConnectTCPIP(0, args(0), 5000))
        Dim info As New VBBDS2_SystemInfo
        Check("VbGetSystemInfo", api.VbGetSystemInfo(0, info))
        Console.WriteLine($"Instrument: {info.componentName}, model {info.model}, serial {info.serialNumber}")

        Dim cfg As New BDS2_StdConfig, funds As New BDS2_Fundamentals, states As New BDS2_MultiStates
        ' Funds and states are prepared first; VbInitStdConfig then fills all three with defaults,
        ' including a single fundamental.
        api.VbInitFunds(funds)
        api.VbInitStates(states)
        Check("VbInitStdConfig", api.VbInitStdConfig(0, cfg, funds, states))
        Dim freqHz As Integer
        ' Only plain digits within Integer range convert; text such as -5 gives -1, and the run
        ' ends with code 2.
        If api.VbConvertStringToInt(args(1), freqHz) <> message.e_bds_bcerrSuccess Then
            Console.WriteLine($"Not a frequency in Hz: {args(1)}")
            Return 2
        End If
        ' VbSetStdConfig refuses a frequency outside BDS2_STD_MIN_FREQ to BDS2_STD_MAX_FREQ, and
        ' Check then stops the run.
        funds.fund(0).freqHz = freqHz
        Check("VbSetStdConfig", api.VbSetStdConfig(0, cfg, funds, states))

        Check("VbStartScan", api.VbStartScan(0))
        ' The wait is five update periods plus 50 ms, so a dataUpdateRate of 20 sleeps 150 ms.
        Threading.Thread.Sleep(CInt(5 * cfg.dataUpdateRate + 50))
        Dim waiting As Integer
        Check("VbGetStdNumMeasurements", api.VbGetStdNumMeasurements(0, waiting))
        Dim header As New BDS2_StdDatasetHeader, meas As New BDS2_VIMeas
        ' Each read removes one queued dataset, so exactly the counted number is read.
        For i = 1 To waiting
            Check("VbGetStdSingleDataset", api.VbGetStdSingleDataset(0, header, meas))
            Console.WriteLine($"{meas.freq} Hz: V {meas.voltage:F3} V, I {meas.current:F3} A, phase {meas.phase:F2} deg, " &
                              $"Zmag {meas.Zmag:F3} ohm, R {meas.R:F3} ohm, X {meas.X:F3} ohm")
        Next

        Check("VbStopScan", api.VbStopScan(0))
        Check("VbDisconnect", api.VbDisconnect(0))
        Check("VbFinalize", api.VbFinalize())
        Return 0
    End Function
End Module
