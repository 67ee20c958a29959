''' <summary>
''' Wraps the native BDS2 DLL (BirdBDS2API.dll) so VB callers can reach it through public Vb*
''' methods that return Integer status codes. Most device wrappers reject a negative BDS2_index with
''' -1. Otherwise they forward their arguments to a private DllImport declaration and return its
''' result unchanged, where e_bds_bcerrSuccess means success. Native structures that carry fixed
''' byte buffers are turned into VB structures with String fields through VbConvertBytesToString.
''' VbInitFunds and VbInitStates size the embedded arrays that the configuration calls marshal. The
''' wrappers keep no connection state and enforce no call order, so any ordering rules belong to the
''' DLL.
''' </summary>
Public Class BDS2VbAPICls


    ''' <summary>
    ''' Status and error codes shared with the DLL; each member without an explicit value is one
    ''' more than the member before it.
    ''' </summary>
    Public Enum message
        ''' <summary>
        ''' 33554432 equals FIRST_USER_ERROR (&amp;H2000000), so e_bds_bcerrUnknown is 33554433 and
        ''' e_bds_bcerrSuccess is 33554434.
        ''' </summary>
        e_bds_BIRD_COPYRIGHT = 33554432
        e_bds_bcerrUnknown
        ''' <summary>
        ''' Success is 33554434, not 0, and every Vb* method that checks a DLL result compares it
        ''' with this member.
        ''' </summary>
        e_bds_bcerrSuccess
        e_bds_bcerrNotConnected
        e_bds_bcerrConnectionRejected
        e_bds_bcerrUnknownMsg
        e_bds_bcerrUnknownConn
        e_bds_bcerrUnknownService
        e_bds_bcerrUnknownClass
        e_bds_bcerrUnknownInst
        e_bds_bcerrUnknownAttrib
        e_bds_bcerrInvalidLength
        e_bds_bcerrParse
        e_bds_bcerrCorruptedData
        e_bds_bcerrAccess
        e_bds_bcerrCmdNotSent
        e_bds_bcerrInvalidParam
        e_bds_bcerrInsufficientBuffer
        e_bds_bcerrUnsupportedProtocol
        e_bds_bcerrFatal
        e_bds_bcerrInsufficientMemory
        e_bds_bcerrServiceNotImplemented
        e_bds_bcerrServiceNotAllowed
        e_bds_bcerrUnidentifiedClient
        e_bds_bcerrDataNotAvailable
        e_bds_bcerrInterruptOutOfSynch
        e_bds_bcerrTimeout
        e_bds_bcerrCommunicationFailure
        ''' <summary>
        ''' The explicit value skips 33554460 to 33554464, because e_bds_bcerrCommunicationFailure
        ''' just above is 33554459.
        ''' </summary>
        e_bds_bcerrIO = 33554465
        e_bds_bcerrFeatureUnavailable
        ''' <summary>
        ''' After e_bds_bcerrFeatureUnavailable (33554466) the value jumps to 33554472, so
        ''' e_bds_bcerrInvalidArgument is 33554473 and the per-parameter codes below count up from
        ''' there.
        ''' </summary>
        e_bds_berrApiStart = 33554472
        e_bds_bcerrInvalidArgument
        e_bds_bcerrInvalidHandle
        e_bds_bcerrInvalidAGC
        e_bds_bcerrInvalidAttenIdB
        e_bds_bcerrInvalidAttenVdB
        e_bds_bcerrInvalidAttenResetDelay
        e_bds_bcerrInvalidNumFunds
        e_bds_bcerrFund1FreqOutofRange
        e_bds_bcerrFund2FreqOutofRange
        e_bds_bcerrFund3FreqOutofRange
        e_bds_bcerrInvalidFund1Harm1
        e_bds_bcerrInvalidFund1Harm2
        e_bds_bcerrInvalidFund1Harm3
        e_bds_bcerrInvalidFund1Harm4
        e_bds_bcerrInvalidFund2Harm1
        e_bds_bcerrInvalidFund2Harm2
        e_bds_bcerrInvalidFund2Harm3
        e_bds_bcerrInvalidFund2Harm4
        e_bds_bcerrInvalidFund3Harm1
        e_bds_bcerrInvalidFund3Harm2
        e_bds_bcerrInvalidFund3Harm3
        e_bds_bcerrInvalidFund3Harm4
        e_bds_bcerrFund1Harm1FreqOutofRange
        e_bds_bcerrFund1Harm2FreqOutofRange
        e_bds_bcerrFund1Harm3FreqOutofRange
        e_bds_bcerrFund1Harm4FreqOutofRange
        e_bds_bcerrFund2Harm1FreqOutofRange
        e_bds_bcerrFund2Harm2FreqOutofRange
        e_bds_bcerrFund2Harm3FreqOutofRange
        e_bds_bcerrFund2Harm4FreqOutofRange
        e_bds_bcerrFund3Harm1FreqOutofRange
        e_bds_bcerrFund3Harm2FreqOutofRange
        e_bds_bcerrFund3Harm3FreqOutofRange
        e_bds_bcerrFund3Harm4FreqOutofRange
        e_bds_bcerrInvalidFund1IMDFund2
        e_bds_bcerrInvalidFund2IMDFund2
        e_bds_bcerrInvalidFund3IMDFund2
        e_bds_bcerrInvalidFund1IMDSel
        e_bds_bcerrInvalidFund2IMDSel
        e_bds_bcerrInvalidFund3IMDSel
        e_bds_bcerrFund1IMDFreqOutofRange
        e_bds_bcerrFund2IMDFreqOutofRange
        e_bds_bcerrFund3IMDFreqOutofRange
        e_bds_bcerrInvalidFund1DFilter
        e_bds_bcerrInvalidFund2DFilter
        e_bds_bcerrInvalidFund3DFilter
        e_bds_bcerrInvalidFund1MeasMode
        e_bds_bcerrInvalidFund2MeasMode
        e_bds_bcerrInvalidFund3MeasMode
        e_bds_bcerrInvalidFund1TrkMode
        e_bds_bcerrInvalidFund2TrkMode
        e_bds_bcerrInvalidFund3TrkMode
        e_bds_bcerrInvalidFund1viTrk
        e_bds_bcerrInvalidFund2viTrk
        e_bds_bcerrInvalidFund3viTrk
        e_bds_bcerrFund1iNoiseLvlOutofRange
        e_bds_bcerrFund2iNoiseLvlOutofRange
        e_bds_bcerrFund3iNoiseLvlOutofRange
        e_bds_bcerrFund1vNoiseLvlOutofRange
        e_bds_bcerrFund2vNoiseLvlOutofRange
        e_bds_bcerrFund3vNoiseLvlOutofRange
        e_bds_bcerrFund1State1FreqOutofRange
        e_bds_bcerrFund1State2FreqOutofRange
        e_bds_bcerrFund1State3FreqOutofRange
        e_bds_bcerrFund1State4FreqOutofRange
        e_bds_bcerrFund2State1FreqOutofRange
        e_bds_bcerrFund2State2FreqOutofRange
        e_bds_bcerrFund2State3FreqOutofRange
        e_bds_bcerrFund2State4FreqOutofRange
        e_bds_bcerrFund3State1FreqOutofRange
        e_bds_bcerrFund3State2FreqOutofRange
        e_bds_bcerrFund3State3FreqOutofRange
        e_bds_bcerrFund3State4FreqOutofRange
        e_bds_bcerrInvalidNumTrkStates
        e_bds_bcerrTrkState1DelayTooSmall
        e_bds_bcerrTrkState2DelayTooSmall
        e_bds_bcerrTrkState3DelayTooSmall
        e_bds_bcerrTrkState4DelayTooSmall
        e_bds_bcerrTrkState1DelayTooBig
        e_bds_bcerrTrkState2DelayTooBig
        e_bds_bcerrTrkState3DelayTooBig
        e_bds_bcerrTrkState4DelayTooBig
        e_bds_bcerrTrkState1DurationTooShort
        e_bds_bcerrTrkState2DurationTooShort
        e_bds_bcerrTrkState3DurationTooShort
        e_bds_bcerrTrkState4DurationTooShort
        e_bds_bcerrTrkState1DurationTooLong
        e_bds_bcerrTrkState2DurationTooLong
        e_bds_bcerrTrkState3DurationTooLong
        e_bds_bcerrTrkState4DurationTooLong
        e_bds_bcerrPulsePeriodTooShort
        e_bds_bcerrPulsePeriodOutOfRange
        e_bds_bcerrInvalidComponentId
        e_bds_bcerrInvalidNumFreqComponents
        e_bds_bcerrPulseTriggerDelayOutofRange
        e_bds_bcerrDataUpdateRateOutofRange
        e_bds_bcerrStdConfigNotInitialized
        e_bds_bcerrInvalidAverageWindowSize
        e_bds_bcerrInvalidNumMultiStatesComponents
        ''' <summary>
        ''' Sits one past the last real code: InvalidArgument is 33554473, so 99 members later this
        ''' is 33554572.
        ''' </summary>
        e_bds_bcerrLast
    End Enum

    '   bds2_parse.h -  definitions



    Public Const BDS2_MAX_CLIENTS As Integer = 4
    ''' <summary>
    ''' Used as SizeConst for BDS2_Fundamentals.fund and BDS2_StdDatasetHeader.numAvg, and by
    ''' VbInitFunds, so changing it changes the marshaled layout the DLL expects.
    ''' </summary>
    Public Const BDS2_MAX_FUNDAMENTALS As Integer = 3
    ''' <summary>
    ''' Sets the length of each BDS2_Fundamental.harmSel array, both in its SizeConst and in
    ''' VbInitFunds.
    ''' </summary>
    Public Const BDS2_MAX_HARMONICS As Integer = 5
    ''' <summary>
    ''' Not referenced by any of the structures or methods here.
    ''' </summary>
    Public Const BDS2_MAX_INTERMODS As Integer = 6
    ''' <summary>
    ''' Sets the length of stateFreqHz in each fundamental and of BDS2_MultiStates.state, both in
    ''' SizeConst and in VbInitFunds/VbInitStates.
    ''' </summary>
    Public Const BDS2_MAX_STATES As Integer = 4
    ''' <summary>
    ''' None of the Vb* wrappers checks these frame, delay, noise, rate or frequency limits; values
    ''' pass to the DLL as the caller sets them.
    ''' </summary>
    Public Const DS2_FRAME_MAX_LEN As Integer = 1000000
    Public Const BDS2_FRAME_MIN_LEN As Integer = 20
    ''' <summary>
    ''' The delay and duration bounds pair up per multi-state step, e.g. a duration must lie between
    ''' BDS2_STATE_DUR_MIN (5) and BDS2_STATE_DUR_MAX (500000).
    ''' </summary>
    Public Const BDS2_STATE_DELAY_MAX As Integer = 500000
    Public Const BDS2_STATE_DELAY_MIN As Integer = 0
    Public Const BDS2_STATE_DUR_MAX As Integer = 500000
    Public Const BDS2_STATE_DUR_MIN As Integer = 5
    ''' <summary>
    ''' Each default lies inside its range: 2.5 within 0 to 5 for voltage, and 0.03 within 0 to 0.1
    ''' for current below.
    ''' </summary>
    Public Const BDS2_MAX_V_NOISE_LVL As Single = 5.0F
    Public Const BDS2_MIN_V_NOISE_LVL As Single = 0.0F
    Public Const BDS2_DEFAULT_V_NOISE_LVL As Single = 2.5F
    Public Const BDS2_MAX_I_NOISE_LVL As Single = 0.1F
    Public Const BDS2_MIN_I_NOISE_LVL As Single = 0.0F
    Public Const BDS2_DEFAULT_I_NOISE_LVL As Single = 0.03F
    Public Const BDS2_PULSE_SYNC_DELAY_MAX As Integer = 500000
    Public Const BDS2_PULSE_SYNC_DELAY_MIN As Integer = 0
    ''' <summary>
    ''' There are separate lower bounds for the general data update rate (2) and an RS232 one (20),
    ''' both under the same maximum of 600000.
    ''' </summary>
    Public Const BDS2_STD_MAX_DATA_UPDATE_RATE As Integer = 600000
    Public Const BDS2_STD_MIN_DATA_UPDATE_RATE As Integer = 2
    Public Const BDS2_STD_MIN_RS232_DATA_UPDATE_RATE As Integer = 20
    Public Const BDS2_MAX_NUM_FREQ_COMPONENTS As Integer = 12
    Public Const BDS2_MAX_NUM_DATA_SETS As Integer = 60
    Public Const BDS2_STD_MIN_FREQ As Integer = 308000
    Public Const BDS2_STD_MAX_FREQ As Integer = 252000000
    Public Const BDS2_AVG_MAX_WIN_SIZE_SIMPLE As Integer = 16
    Public Const BDS2_MAX_DATA_UPDATE_RATE As Integer = 100


    Public BDS_IntermodNum As Integer
    Public BDS2_Date As Integer

#Region "Common Definitions"

#Region "Definitions"
    '(from bds2_common.h) ******************************************************/
    Public Const BDS2_MAX_ERROR_MES_SIZE As UInteger = 256
    ''' <summary>
    ''' Matches the base value of the message enum; 33554432 is &amp;H2000000.
    ''' </summary>
    Public Const FIRST_USER_ERROR As UInteger = &H2000000

#End Region

#Region "Enum and Struct Definitions"

#Region "Enums"

    ''' <summary>
    ''' Implicit values 0 to 6. BDS2_StdDatasetHeader.status carries one of these as a UInteger.
    ''' </summary>
    Public Enum BDS2_eStatus
        e_bds2StatusIdle '0
        e_bds2StatusAGCOff ' 1
        e_bds2StatusVOver ' 2
        e_bds2StatusIOver '3
        e_bds2StatusProbeDisconnect ' 4
        e_bds2StatusNotCal ' 5
        e_bds2StatusArcDetected ' 6
    End Enum

#End Region '/* of Enum Definitions 

#End Region


#End Region

#Region "Parse Definitions and Structures"

#Region "Enum Definitions"

#Region "Enum Declarations"

    ''' <summary>
    ''' Values 0 to 2. BDS2_SystemInfo.componentId holds an Integer that can be compared with these.
    ''' </summary>
    Public Enum BDS2_eComponentId
        e_bds2_probe = 0
        e_bds2_cable = 1
        e_bds2_receiver = 2
    End Enum


    ''' <summary>
    ''' BDS2_AttnConfig.isAGCOn stores this 0/1 value in a Byte.
    ''' </summary>
    Public Enum BDS2_eautoAGC
        e_bds2AGC_OFF = 0
        e_bds2AGC_ON = 1
    End Enum

    ''' <summary>
    ''' The member values equal the dB figure in steps of 6 up to 30, so they fit the Byte fields
    ''' attnVdB and attnIdB.
    ''' </summary>
    Public Enum BDS2_eManualAttunation
        e_bds2Attn0dB = 0
        e_bds2Attn6dB = 6
        e_bds2Attn12dB = 12
        e_bds2Attn18dB = 18
        e_bds2Attn24dB = 24
        e_bds2Attn30dB = 30
    End Enum

    ''' <summary>
    ''' The member values are the millisecond figures (1 to 100), which fit the Byte field
    ''' resetDelayms.
    ''' </summary>
    Public Enum BDS2_eResetDelay
        e_bds2ResetDelay1ms = 1
        e_bds2ResetDelay2ms = 2
        e_bds2ResetDelay4ms = 4
        e_bds2ResetDelay10ms = 10
        e_bds2ResetDelay20ms = 20
        e_bds2ResetDelay40ms = 40
        e_bds2ResetDelay100ms = 100
    End Enum

    ''' <summary>
    ''' The filter settings run 0 to 3 in the same order as the BDS2_eDetFilterDelay members, so
    ''' each setting has a matching delay member.
    ''' </summary>
    Public Enum BDS2_eDetFilter
        e_bds2_1MHz = 0
        e_bds2_100kHz = 1
        e_bds2_10kHz = 2
        e_bds2_1kHz = 3
    End Enum

    ' aka Time-to-First-Sample
    Public Enum BDS2_eDetFilterDelay
        ''' <summary>
        ''' Delay values are in microseconds, as the member names state, and grow as the filter
        ''' narrows.
        ''' </summary>
        e_bds2_1MHzDelay_us = 2
        e_bds2_100kHzDelay_us = 16
        e_bds2_10kHzDelay_us = 131
        e_bds2_1kHzDelay_us = 1048
    End Enum


    ''' <summary>
    ''' BDS2_Fundamental.viTracking stores one of these values as a UInteger.
    ''' </summary>
    Public Enum BDS2_eVITracking
        e_bds2_AutoTracking = 0
        e_bds2_VTracking = 1
        e_bds2_ITracking = 2
    End Enum


    ''' <summary>
    ''' BDS2_Fundamental.measMode stores one of these values; multi-state mode is the one that uses
    ''' BDS2_MultiStates.
    ''' </summary>
    Public Enum BDS2_eMeasMode
        e_bds2_CWMode = 0
        e_bds2_PulsedMode = 1
        e_bds2_MultiStateMode = 2
    End Enum

    ''' <summary>
    ''' BDS2_Fundamental.trackingMode stores one of these values as a UInteger.
    ''' </summary>
    Public Enum mBDS2_eTrackingMode
        e_bds2_FixedFreq = 0
        e_bds2_TrackingFreq = 1
    End Enum

    ''' <summary>
    ''' Each entry of BDS2_Fundamental.harmSel holds one of these 0/1 values.
    ''' </summary>
    Public Enum BDS2_eHarmonicSel
        e_bds2_HarmSelOFF = 0
        e_bds2_HarmSelON = 1
    End Enum


    ''' <summary>
    ''' BDS2_Fundamental.intermodFund2 stores one of these values; 1 to 3 name a fundamental and 0
    ''' names none.
    ''' </summary>
    Public Enum BDS2_eintermodFund2
        e_bds2_IMFund2_None = 0
        e_bds2_IMFund2_1 = 1
        e_bds2_IMFund2_2 = 2
        e_bds2_IMFund2_3 = 3
    End Enum

    ''' <summary>
    ''' BDS2_Fundamental.intermodSel stores one of these values as a UInteger.
    ''' </summary>
    Public Enum BDS2_eIntermodSel
        e_bds2_IMNone = 0
        e_bds2_IM1Plus1Minus = 1
        e_bds2_IM2Plus2Minus = 2
        e_bds2_IM3Plus3Minus = 3
    End Enum


#End Region '/* of Enum Declarations

#Region "Throughput and Measurement Structures"

    ''' <summary>
    ''' Four single-byte fields, passed ByRef to the init, set and get attenuation calls, so the DLL
    ''' reads and writes the caller's copy directly.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_AttnConfig
        Dim isAGCOn As Byte
        Dim attnVdB As Byte
        Dim attnIdB As Byte
        Dim resetDelayms As Byte
    End Structure

    ''' <summary>
    ''' Both fields are UInteger; BDS2_AVG_MAX_WIN_SIZE_SIMPLE (16) is the window-size limit
    ''' constant declared above.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_AvgConfig
        Dim isAverageEnabled As UInteger
        Dim averageWindowSize As UInteger
    End Structure

    ''' <summary>
    ''' Eight Int16 fields exchanged with the set and get system-time calls and filled locally by
    ''' GetLocalDateTime.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_DateAndTime
        Dim year As Int16
        Dim month As Int16
        Dim day As Int16
        Dim hours As Int16
        Dim minutes As Int16
        Dim seconds As Int16
        Dim millis As Int16
        Dim usec As Int16
    End Structure

    <System.Serializable()>
    Public Structure BDS2_Fundamentals
        ''' <summary>
        ''' A ByValArray field is marshaled inline with exactly SizeConst elements. An embedded
        ''' array whose length differs makes the marshaler throw ArgumentException, which is why
        ''' VbInitFunds allocates exactly three.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_FUNDAMENTALS)>
        Dim fund() As BDS2_Fundamental
    End Structure

    <System.Serializable()>
    Public Structure BDS2_Fundamental
        ''' <summary>
        ''' Enum-typed settings are held as UInteger so each field has the fixed 4-byte size of the
        ''' native layout.
        ''' </summary>
        Dim freqHz As UInteger ' aka Fund1
        ''' <summary>
        ''' Five entries, one per harmonic slot, each a BDS2_eHarmonicSel value.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_HARMONICS)>
        Dim harmSel() As UInteger ' BDS2_eHarmonicSel 
        Dim intermodFund2 As UInteger ' BDS2_eintermodFund2
        Dim intermodSel As UInteger ' BDS2_eIntermodSel
        Dim detFilter As UInteger ' BDS2_eDetFilter
        Dim vNoiseLevel As Single ' float
        Dim iNoiseLevel As Single
        Dim viTracking As UInteger ' BDS2_eVITracking
        Dim measMode As UInteger ' BDS2_eMeasMode
        Dim trackingMode As UInteger ' BDS2_Tracking Mode
        ''' <summary>
        ''' One frequency per multi-state step, four in all; VbInitFunds allocates it to that
        ''' length.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_STATES)>
        Dim stateFreqHz() As UInteger
    End Structure

    <System.Serializable()>
    Public Structure BDS2_MultiStates
        ''' <summary>
        ''' Four BDS2_MultiState entries, allocated to that length by VbInitStates.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_STATES)>
        Dim state() As BDS2_MultiState
    End Structure

    <System.Serializable()>
    Public Structure BDS2_MultiState
        ''' <summary>
        ''' Three UInteger values per step. The delay and duration limits are the BDS2_STATE_*
        ''' constants, which are not checked here.
        ''' </summary>
        Dim trkStateDelay As UInteger
        Dim trkStateDuration As UInteger
        Dim trkStateNumberOfFrames As UInteger
    End Structure


    ''' <summary>
    ''' Passed together with BDS2_Fundamentals and BDS2_MultiStates to the init, set and get
    ''' standard-config calls.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_StdConfig
        Dim numFunds As UInteger
        Dim pulseTriggerDelay As UInteger
        Dim dataUpdateRate As UInteger
        Dim numStates As UInteger
        Dim pulsePeriod As UInteger
    End Structure

    ''' <summary>
    ''' Filled by the single-dataset call along with one BDS2_VIMeas; numAvg holds one byte per
    ''' fundamental.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_StdDatasetHeader
        Dim status As UInteger ' BDS2_eStatus 
        Dim numMeas As UInt16
        Dim timestamp As BDS2_Timestamp
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_FUNDAMENTALS)>
        Dim numAvg() As Byte
    End Structure

    ''' <summary>
    ''' Nested by value inside BDS2_StdDatasetHeader, so its three Int32 fields are part of that
    ''' header's layout.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_Timestamp
        Dim systemDate As Int32
        Dim time As Int32
        Dim hres As Int32
    End Structure

    ''' <summary>
    ''' One measurement record returned with each dataset header; the Char fields come before the
    ''' numeric values.
    ''' </summary>
    <System.Serializable()>
    Public Structure BDS2_VIMeas
        Dim fnum As Char
        Dim hnum As Char
        Dim inum As Char
        Dim snum As Char
        Dim attnV As Char
        Dim attnI As Char
        Dim freq As UInt32
        Dim voltage As Single
        Dim current As Single
        Dim phase As Single
        Dim Zmag As Double
        Dim R As Double
        Dim X As Double
        Dim delPower As Double
        Dim fwdPower As Double
        Dim rflPower As UInt32
    End Structure

#End Region  '/* end of Throughput and Measurement Structures

#End Region  '/* End of Enum and Structure Definitions

#End Region


#Region "BDS2 API"

    ''' <summary>
    ''' Every import here names the same DLL with ExactSpelling, Ansi strings and SetLastError.
    ''' Structures declared ByRef are passed by reference, so the DLL can fill them in place.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getDLLRevision", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getDLLRevision(ByRef dllVersion As DLL_VersionInfo) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_finalize", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_finalize() As Integer
    End Function


    ''' <summary>
    ''' VBByRefStr lets the DLL write back into the host string buffer. Because VbConnectTCPIP takes
    ''' host ByVal, any such write stays inside the wrapper.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_connectTCPIP", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_connectTCPIP(ByVal BDS2_index As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef host As String, ByVal timeoutMillis As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_disconnect", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_disconnect(ByVal BDS2_index As Integer) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getBDS2Revision", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getBDS2Revision(ByVal BDS2_index As Integer, ByRef p_version As BDS2_VersionInfo) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_setSystemTime", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_setSystemTime(ByVal BDS2_index As Integer, ByRef p_datetime As BDS2_DateAndTime) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getSystemTime", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getSystemTime(ByVal BDS2_index As Integer, ByRef p_datetime As BDS2_DateAndTime) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getSystemInfo", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getSystemInfo(ByVal BDS2_index As Integer, ByRef p_systemInfo As BDS2_SystemInfo) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_initAttenuation", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_initAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_setAttenuation", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_setAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getAttenuation", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_setAvgConfig", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_setAvgConfig(ByVal BDS2_index As Integer, ByRef p_avgCfg As BDS2_AvgConfig) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getAvgConfig", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getAvgConfig(ByVal BDS2_index As Integer, ByRef p_avgCfg As BDS2_AvgConfig) As Integer
    End Function

    ''' <summary>
    ''' The init, set and get standard-config imports share one signature: the general config, all
    ''' fundamentals and all states together.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_initStdConfig", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_initStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_setStdConfig", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_setStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getStdConfig", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
    End Function


    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_startScan", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_startScan(ByVal BDS2_index As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_stopScan", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_stopScan(ByVal BDS2_index As Integer) As Integer
    End Function

    ''' <summary>
    ''' The count comes back through the ByRef Integer; the return value is only the status.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getStdNumMeasurements", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getStdNumMeasurements(ByVal BDS2_index As Integer, ByRef numMeasurements As Integer) As Integer
    End Function

    ''' <summary>
    ''' Each call yields one header and one measurement record through its two ByRef structures.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
    EntryPoint:="bds2dll_getStdSingleDataset", ExactSpelling:=True,
    CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)>
    Private Shared Function bds2dll_getStdSingleDataset(ByVal BDS2_index As Integer,
                                                        ByRef p_measHeaders As BDS2_StdDatasetHeader,
                                                        ByRef p_measData As BDS2_VIMeas) As Integer
    End Function

    ''' <summary>
    ''' The caller sets ErrorCode before the call; the DLL fills ErrorMessage in the same structure.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("BirdBDS2API.dll",
        EntryPoint:="bds2dll_getLastError", ExactSpelling:=True,
        CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
        SetLastError:=True)>
    Private Shared Function bds2dll_getLastError(ByRef pError As BDS2_ErrorData) As Integer
    End Function

#End Region


#Region "BDS2 VB datatypes"


    ''' <summary>
    ''' Three 128-byte buffers that VbGetSystemInfo converts into the public VBBDS2_SystemInfo
    ''' strings.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure BDS2_SystemInfo
        Dim componentId As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=128)>
        Dim componentName() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=128)>
        Dim model() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=128)>
        Dim serialNumber() As Byte
    End Structure

    ''' <summary>
    ''' Private pair of code and fixed 256-byte message buffer, used only by VbGetLastErrorString.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure BDS2_ErrorData
        Dim ErrorCode As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_ERROR_MES_SIZE)>
        Dim ErrorMessage() As Byte
    End Structure

#End Region '/* of BDS2 VB datatypes 


#Region "BDS2 structures"
    ''' <summary>
    ''' Private native layout of the device version; VbGetBDS2Revision copies it into
    ''' VBBDS2_VersionInfo.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure BDS2_VersionInfo
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_ERROR_MES_SIZE)>
        Dim productName() As Byte
        Dim major As Int16
        Dim minor As Int16
        Dim versionDate As Integer
    End Structure

#End Region '/* of BDS2 structures 

#Region "Unique Data Types for BDS2VbAPI"
    'This struct represents a structure that is symmetric 
    ' across managed code (VB) and unmanaged code (C++).
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure DLL_VersionInfo
        ''' <summary>
        ''' A 256-byte name buffer that VbGetDLLRevision decodes up to its first zero byte.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SIZECONST:=BDS2_MAX_ERROR_MES_SIZE)>
        Dim dllName() As Byte
        Dim major As Int16
        Dim minor As Int16
        Dim versionDate As Integer
    End Structure

    ''' <summary>
    ''' Public counterparts of the private version and system-info layouts. They use String instead
    ''' of byte buffers, so they are built by copying and are never passed to the DLL.
    ''' </summary>
    <System.Serializable()>
    Public Structure VBDLL_VersionInfo
        Dim dllName As String
        Dim major As Int16
        Dim minor As Int16
        Dim versionDate As Integer
    End Structure


    <System.Serializable()>
    Public Structure VBBDS2_VersionInfo
        Dim productName As String
        Dim major As Int16
        Dim minor As Int16
        Dim versionDate As Integer
    End Structure

    <System.Serializable()>
    Public Structure VBBDS2_SystemInfo
        Dim componentId As Integer
        Dim componentName As String
        Dim model As String
        Dim serialNumber As String
    End Structure
#End Region

    ''' <summary>
    ''' Takes no device index, so there is no -1 path. The version fields and name are copied only
    ''' when the DLL reports success; otherwise vb_versionInfo keeps its earlier contents.
    ''' </summary>
    Public Function VbGetDLLRevision(ByRef vb_versionInfo As VBDLL_VersionInfo) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        Dim dllVersion As DLL_VersionInfo
        dllVersion = New DLL_VersionInfo
        rspVal = bds2dll_getDLLRevision(dllVersion)
        If rspVal = message.e_bds_bcerrSuccess Then
            vb_versionInfo.major = dllVersion.major
            vb_versionInfo.minor = dllVersion.minor
            vb_versionInfo.versionDate = dllVersion.versionDate
            ' Turns the fixed name buffer into a string that stops at the first zero byte.
            VbConvertBytesToString(dllVersion.dllName, vb_versionInfo.dllName)
        End If
        Return rspVal
    End Function

    ''' <summary>
    ''' Forwards directly with no argument checks and returns the DLL status as given.
    ''' </summary>
    Public Function VbFinalize() As Integer
        Return bds2dll_finalize()
    End Function

    Public Function VbConnectTCPIP(ByVal BDS2_index As Integer, ByVal host As String, ByVal timeoutMillis As Integer) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        ' The guard rejects only negative indexes. -1 is not a message value, because all of those
        ' are at least 33554432, and indexes above BDS2_MAX_CLIENTS still reach the DLL.
        If BDS2_index < 0 Then
            rspVal = -1

        Else
            ' The host string is marshaled as a writable buffer; the DLL result becomes the return
            ' value unchanged.
            rspVal = bds2dll_connectTCPIP(BDS2_index, host, timeoutMillis)
        End If

        Return rspVal
    End Function

    Public Function VbDisconnect(ByVal BDS2_index As Integer) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' A non-negative index goes straight to the DLL; the wrapper keeps no record of which
            ' indexes are connected.
            rspVal = bds2dll_disconnect(BDS2_index)
        End If

        Return rspVal
    End Function

    ''' <summary>
    ''' Same guard as the other device wrappers. On success the native version is copied field by
    ''' field into the VB structure.
    ''' </summary>
    Public Function VbGetBDS2Revision(ByVal BDS2_index As Integer, ByRef vb_version As VBBDS2_VersionInfo) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            Dim c_version As BDS2_VersionInfo
            c_version = New BDS2_VersionInfo
            ' A fresh BDS2_VersionInfo is passed so the DLL writes into a zeroed structure.
            rspVal = bds2dll_getBDS2Revision(BDS2_index, c_version)
            If rspVal = message.e_bds_bcerrSuccess Then
                vb_version.major = c_version.major
                vb_version.minor = c_version.minor
                vb_version.versionDate = c_version.versionDate
                VbConvertBytesToString(c_version.productName, vb_version.productName)


            End If
            ' Returns the same value the final Return below would; on failure vb_version is left
            ' untouched.
            Return rspVal
        End If

        Return rspVal
    End Function

    ' param:   p_datetime: UTC TIME!!
    Public Function VbSetSystemTime(ByVal BDS2_index As Integer, ByVal p_datetime As BDS2_DateAndTime) As Integer
        ' p_datetime is received ByVal, so the DLL gets a reference to the wrapper's copy and
        ' nothing it writes reaches the caller.
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            rspVal = bds2dll_setSystemTime(BDS2_index, p_datetime)
        End If

        Return rspVal
    End Function

    Public Function VbGetSystemTime(ByVal BDS2_index As Integer, ByRef p_datetime As BDS2_DateAndTime) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Here the caller's structure is passed ByRef straight through, so the DLL's values
            ' land in p_datetime.
            rspVal = bds2dll_getSystemTime(BDS2_index, p_datetime)
        End If

        Return rspVal
    End Function

    Public Function VbGetSystemInfo(ByVal BDS2_index As Integer, ByRef vb_systemInfo As VBBDS2_SystemInfo) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        ' Allocated before the index check, but only read when the DLL call succeeds.
        Dim c_systemInfo As BDS2_SystemInfo
        c_systemInfo = New BDS2_SystemInfo
        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Each of the three 128-byte buffers is decoded separately up to its first zero byte;
            ' componentId is copied as is.
            rspVal = bds2dll_getSystemInfo(BDS2_index, c_systemInfo)
            If rspVal = message.e_bds_bcerrSuccess Then
                vb_systemInfo.componentId = c_systemInfo.componentId
                VbConvertBytesToString(c_systemInfo.componentName, vb_systemInfo.componentName)
                VbConvertBytesToString(c_systemInfo.model, vb_systemInfo.model)
                VbConvertBytesToString(c_systemInfo.serialNumber, vb_systemInfo.serialNumber)
            End If
        End If

        Return rspVal
    End Function

    Public Function VbInitAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' The caller's structure goes ByRef to the DLL, so anything the DLL writes, such as
            ' initial values, is visible to the caller on return.
            rspVal = bds2dll_initAttenuation(BDS2_index, p_attenuation)
        End If

        Return rspVal
    End Function

    Public Function VbSetAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' The set call sends the caller's values as they are; their ranges are not checked
            ' here.
            rspVal = bds2dll_setAttenuation(BDS2_index, p_attenuation)
        End If

        Return rspVal
    End Function

    Public Function VbGetAttenuation(ByVal BDS2_index As Integer, ByRef p_attenuation As BDS2_AttnConfig) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' The get call overwrites the caller's structure with whatever the DLL writes.
            rspVal = bds2dll_getAttenuation(BDS2_index, p_attenuation)
        End If

        Return rspVal
    End Function

    Public Function VbSetAvgConfig(ByVal BDS2_index As Integer, ByRef p_avgCfg As BDS2_AvgConfig) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Forwards the averaging settings unchecked; the window size is not compared with
            ' BDS2_AVG_MAX_WIN_SIZE_SIMPLE here.
            rspVal = bds2dll_setAvgConfig(BDS2_index, p_avgCfg)
        End If

        Return rspVal
    End Function

    Public Function VbGetAvgConfig(ByVal BDS2_index As Integer, ByRef p_avgCfg As BDS2_AvgConfig) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Fills the caller's BDS2_AvgConfig in place through the ByRef argument.
            rspVal = bds2dll_getAvgConfig(BDS2_index, p_avgCfg)
        End If

        Return rspVal
    End Function

    ''' <summary>
    ''' p_funds and p_states must already hold arrays of the SizeConst lengths, as VbInitFunds and
    ''' VbInitStates produce, so the marshaler can lay them out. rspVal has no initializer, but both
    ''' branches assign it.
    ''' </summary>
    Public Function VbInitStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then
            rspVal = -1
        Else
            ' All three structures go ByRef, so values the DLL writes into them appear in the
            ' caller's variables.
            rspVal = bds2dll_initStdConfig(BDS2_index, p_stdCfg, p_funds, p_states)
        End If

        Return rspVal
    End Function

    Public Function VbSetStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then
            rspVal = -1
        Else
            ' Sends the general, per-fundamental and per-state settings in one call; no limit
            ' constants are applied first.
            rspVal = bds2dll_setStdConfig(BDS2_index, p_stdCfg, p_funds, p_states)
        End If

        Return rspVal
    End Function

    Public Function VbGetStdConfig(ByVal BDS2_index As Integer, ByRef p_stdCfg As BDS2_StdConfig, ByRef p_funds As BDS2_Fundamentals, ByRef p_states As BDS2_MultiStates) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then
            rspVal = -1
        Else
            ' Reads all three parts of the configuration back into the caller's structures.
            rspVal = bds2dll_getStdConfig(BDS2_index, p_stdCfg, p_funds, p_states)
        End If

        Return rspVal
    End Function

    Public Function VbStartScan(ByVal BDS2_index As Integer) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Forwards directly after the index guard; it does not check that a configuration was
            ' set first.
            rspVal = bds2dll_startScan(BDS2_index)
        End If

        Return rspVal
    End Function

    Public Function VbStopScan(ByVal BDS2_index As Integer) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Same guard-and-forward pattern as VbStartScan.
            rspVal = bds2dll_stopScan(BDS2_index)
        End If

        Return rspVal
    End Function

    Public Function VbGetStdNumMeasurements(ByVal BDS2_index As Integer, ByRef numMeasurements As Integer) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' numMeasurements is written only by the DLL; on the -1 path it keeps whatever value
            ' the caller passed.
            rspVal = bds2dll_getStdNumMeasurements(BDS2_index, numMeasurements)
        End If

        Return rspVal
    End Function


    Public Function VbGetStdSingleDataset(ByVal BDS2_index As Integer,
                                                      ByRef p_measHeaders As BDS2_StdDatasetHeader,
                                                      ByRef p_measData As BDS2_VIMeas) As Integer
        Dim rspVal As Integer

        If BDS2_index < 0 Then

            rspVal = -1
        Else
            ' Each call returns a single header and measurement pair; callers loop for more.
            rspVal = bds2dll_getStdSingleDataset(BDS2_index, p_measHeaders, p_measData)
        End If

        Return rspVal
    End Function

    ''' <summary>
    ''' Call this function when a error is retruned from the API.
    ''' get the last error message from BDS2 API for specified error code
    ''' </summary>
    ''' <param name="errorCode">Error code from BDS2 to retrieve error </param>
    ''' <param name="errorString">Error String retrieved from error code</param>
    ''' <returns>0 Error success. 
    '''          Positive error success
    '''          negative error</returns>
    '* net caller must check succes value first then when success do something.
    Public Function VbGetLastErrorString(ByRef errorCode As Integer, ByRef errorString As String) As Integer
        ' Only the copy in ErrorData.ErrorCode goes to the DLL; errorCode itself is not written
        ' despite being ByRef.
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        Dim errorData As BDS2_ErrorData
        errorData = New BDS2_ErrorData
        errorData.ErrorCode = errorCode
        rspVal = bds2dll_getLastError(errorData)
        ' Every message value is positive, so any status the DLL returns from the enum leads to
        ' decoding; only zero or negative results leave errorString unchanged.
        If rspVal > 0 Then
            VbConvertBytesToString(errorData.ErrorMessage, errorString)
        End If

        Return rspVal

    End Function
#Region "Additional VB Functions"
    ''' <summary>
    ''' Converts an input string to an Integer
    ''' </summary>
    ''' <param name="inputString"></param>
    ''' <param name="outInt"></param>
    ''' <returns>Success code, or -1 on error. A negative value in outInt signifies an error.</returns>
    Public Function VbConvertStringToInt(ByVal inputString As String, ByRef outInt As Integer) As Integer
        ' Accepts only ASCII '0' to '9', so signs, spaces and separators give -1 both as the
        ' result and in outInt. An empty string, or digits past 2147483647 such as "3000000000",
        ' fail in Integer.TryParse and give -1 the same way. Nothing raises NullReferenceException at
        ' Length. On success the result is e_bds_bcerrSuccess (33554434), not 0.
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        Dim i As Integer
        ' Each character is tested before parsing, so "4-2" stops at '-' (&H2D) and "007" passes
        ' and parses to 7.
        For i = 0 To inputString.Length - 1
            ' &H30 to &H39 are the ASCII codes for '0' to '9'. Or evaluates both Asc calls, which
            ' has no side effects here.
            If Asc(inputString(i)) < &H30 Or Asc(inputString(i)) > &H39 Then
                outInt = -1
                Return -1
            End If
        Next i
        ' The digit check cannot catch overflow or an empty string; TryParse rejects both and the
        ' result becomes -1.
        If Not Integer.TryParse(inputString, outInt) Then
            outInt = -1
            Return -1
        End If
        Return rspVal
    End Function

    Public Function VbConvertBytesToString(ByVal inBytes() As Byte, ByRef VBString As String) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        ' The whole buffer is decoded as UTF-8, including any padding after the terminator. A
        ' Nothing array makes GetString throw ArgumentNullException.
        VBString = System.Text.Encoding.UTF8.GetString(inBytes)
        Dim nullCharPos As Integer = 0
        ' InStr is 1-based. For bytes "AB" followed by zeros it returns 3, and Left keeps 2
        ' characters, giving "AB". With no zero byte the full decoded string is kept.
        nullCharPos = InStr(VBString, Chr(0))
        If nullCharPos > 0 Then
            VBString = Left(VBString, nullCharPos - 1)
        End If

        Return rspVal
    End Function

    ''' <summary>
    ''' Builds a fully allocated BDS2_Fundamentals whose embedded arrays match every SizeConst, so
    ''' it can be marshaled to the standard-config calls.
    ''' </summary>
    Public Function VbInitFunds(ByRef p_funds As BDS2_Fundamentals) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        Dim my_funds As New BDS2_Fundamentals()
        ' ReDim with upper bound BDS2_MAX_FUNDAMENTALS - 1 = 2 gives three elements, matching the
        ' SizeConst of 3.
        ReDim my_funds.fund(BDS2_MAX_FUNDAMENTALS - 1)
        ' Indexing an array of structures reaches the element in place, so this ReDim resizes the
        ' stored element's harmSel to 5 entries, not a copy.
        ReDim my_funds.fund(0).harmSel(BDS2_MAX_HARMONICS - 1)
        ReDim my_funds.fund(1).harmSel(BDS2_MAX_HARMONICS - 1)
        ReDim my_funds.fund(2).harmSel(BDS2_MAX_HARMONICS - 1)
        ' Each fundamental gets four state frequencies, all starting at zero.
        ReDim my_funds.fund(0).stateFreqHz(BDS2_MAX_STATES - 1)
        ReDim my_funds.fund(1).stateFreqHz(BDS2_MAX_STATES - 1)
        ReDim my_funds.fund(2).stateFreqHz(BDS2_MAX_STATES - 1)

        ' Replaces the caller's whole structure, so any arrays or values the caller held before
        ' are discarded.
        p_funds = my_funds
        Return rspVal
    End Function

    Public Function VbInitStates(ByRef p_states As BDS2_MultiStates) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrSuccess
        Dim my_states As New BDS2_MultiStates()
        ' Upper bound 3 gives the four entries that the SizeConst on BDS2_MultiStates.state
        ' requires.
        ReDim my_states.state(BDS2_MAX_STATES - 1)
        ' Overwrites the caller's structure with the freshly allocated, zeroed one.
        p_states = my_states
        Return rspVal

    End Function
#End Region
    ''' <summary>
    ''' Fills a BDS2_DateAndTime from the local clock (DateTime.Now); it makes no DLL call and
    ''' always ends with e_bds_bcerrSuccess.
    ''' </summary>
    Public Function GetLocalDateTime(ByRef p_dateTime As BDS2_DateAndTime) As Integer
        Dim rspVal As Integer = message.e_bds_bcerrUnknown
        Dim localNow As DateTime = DateTime.Now
        ' Each Integer property narrows into an Int16 field; DateTime years top out at 9999, so
        ' every value fits.
        p_dateTime.year = localNow.Year
        p_dateTime.month = localNow.Month
        p_dateTime.day = localNow.Day
        p_dateTime.hours = localNow.Hour
        p_dateTime.minutes = localNow.Minute
        p_dateTime.seconds = localNow.Second
        p_dateTime.millis = localNow.Millisecond
        ' Ticks count 100 ns units, so dividing by 10 gives microseconds and Mod 1000 keeps those
        ' within the current millisecond. For example, ticks ending ...12345678 give ...1234567,
        ' then 567.
        p_dateTime.usec = (localNow.Ticks \ 10) Mod 1000
        ' Set without any condition, so the e_bds_bcerrUnknown initial value is never returned.
        rspVal = message.e_bds_bcerrSuccess

        Return rspVal
    End Function

End Class
