'
' HwH264Encoder.vb — H.264 encoder using Windows Media Foundation.
'
'   MFStartup → MFTEnumEx → IMFTransform → media type negotiation → ProcessMessage
'
'   • Hardware MFTs negotiate the input type first and retry output-first on
'     MF_E_TRANSFORM_TYPE_NOT_SET; software MFTs negotiate the output type first.
'   • Stream-change handler: if ProcessOutput returns MF_E_TRANSFORM_STREAM_CHANGE,
'     we re-query the available output type and re-call SetOutputType rather than
'     treating it as a fatal error.
'   • Variable-length draining: all available output samples are collected per
'     input frame until ProcessOutput returns MF_E_TRANSFORM_NEED_MORE_INPUT,
'     with a 64-iteration safety cap.
'   • Emits raw Annex-B H.264 NAL units.
'
Imports System.IO
Imports System.Runtime.InteropServices
Imports Vortice.DXGI
Imports Vortice.MediaFoundation

''' <summary>
''' Hardware-accelerated H.264 encoder backed by Windows Media Foundation.
''' </summary>
Partial Public NotInheritable Class HwH264Encoder
    Implements IDisposable

    ' -----------------------------------------------------------------------
    '  Media Foundation GUIDs / constants
    ' -----------------------------------------------------------------------
    Private Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
    Private Shared ReadOnly MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
    Private Shared ReadOnly MF_MT_FRAME_SIZE As New Guid("1652c33d-d6b2-4012-b834-72030849a37d")
    Private Shared ReadOnly MF_MT_FRAME_RATE As New Guid("c459a2e8-3d2c-4e44-b132-fee5156c7bb0")
    Private Shared ReadOnly MF_MT_INTERLACE_MODE As New Guid("e2724bb8-e676-4806-b4b2-a8d6efb44ccd")
    Private Shared ReadOnly MF_MT_PIXEL_ASPECT_RATIO As New Guid("c6376a1e-8d0a-4027-be45-6d9a0ad39bb6")
    Private Shared ReadOnly MF_MT_AVG_BITRATE As New Guid("20332624-fb0d-4d9e-bd0d-cbf6786c102e")
    Private Shared ReadOnly MF_MT_MPEG2_PROFILE As New Guid("ad76a80b-2d5c-4e0b-b375-64e520137036")

    Private Shared ReadOnly MF_LOW_LATENCY As New Guid("9c27891a-ed7a-40e1-88e8-b22727a024ee")
    Private Shared ReadOnly MF_TRANSFORM_ASYNC As New Guid("f81a699a-649a-497d-8c73-29f9d6fe81ae")
    Private Shared ReadOnly MF_TRANSFORM_ASYNC_UNLOCK As New Guid("e5666d6b-3422-4eb6-a421-da7db1f8e207")
    Private Shared ReadOnly MFSampleExtension_CleanPoint As New Guid("9154733f-e1bd-41bf-81d3-fcd918f71332")
    Private Shared ReadOnly MF_MT_DEFAULT_STRIDE As New Guid("644b4e48-1e02-4516-b0eb-c01ca9d49ac6")

    Private Shared ReadOnly MFMediaType_Video As New Guid("73646976-0000-0010-8000-00aa00389b71")
    Private Shared ReadOnly MFVideoFormat_H264 As New Guid("34363248-0000-0010-8000-00aa00389b71")
    Private Shared ReadOnly MFVideoFormat_NV12 As New Guid("3231564e-0000-0010-8000-00aa00389b71")

    Private Shared ReadOnly IID_IMFTransform As New Guid("BF94C121-5B05-4E6F-8000-BA598961414D")
    Private Shared ReadOnly MFT_CATEGORY_VIDEO_ENCODER As New Guid("f79eac7d-e545-4387-bdee-d647d7bde42a")
    Private Shared ReadOnly MFT_FRIENDLY_NAME_Attribute As New Guid("314ffbae-5b41-4c95-9c19-4e7d586face3")
    Private Shared ReadOnly MFT_TRANSFORM_CLSID_Attribute As New Guid("6821c42b-65a4-4e82-99bc-9a88205ecd0c")

    Private Const MFT_ENUM_FLAG_SYNCMFT As UInteger = &H1
    Private Const MFT_ENUM_FLAG_ASYNCMFT As UInteger = &H2
    Private Const MFT_ENUM_FLAG_HARDWARE As UInteger = &H4
    Private Const MFT_ENUM_FLAG_SORTANDFILTER As UInteger = &H40

    ' HRESULT constants for ProcessOutput special conditions
    Private Const MF_E_TRANSFORM_NEED_MORE_INPUT As Integer = &HC00D6D72
    Private Const MF_E_TRANSFORM_STREAM_CHANGE As Integer = &HC00D6D61
    Private Const MF_E_TRANSFORM_TYPE_NOT_SET As Integer = &HC00D6D60

    Private Const MFVideoInterlace_Progressive As UInteger = 2

    ' H.264 profiles
    Private Const eAVEncH264VProfile_Base As UInteger = 66

    ' 100-nanosecond intervals per second (for timestamp arithmetic)
    Private Const HNS_PER_SECOND As Long = 10000000

    ' -----------------------------------------------------------------------
    '  Fields
    ' -----------------------------------------------------------------------
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    ''' <summary>
    ''' Must be positive, because Encode divides by it for the sample duration and the keyframe
    ''' interval.
    ''' </summary>
    Private ReadOnly _fps As Integer
    Private ReadOnly _bitrateBps As Integer
    ''' <summary>
    ''' Set to fps × 2, e.g. 60 frames at 30 fps.
    ''' </summary>
    Private ReadOnly _keyFrameIntervalFrames As Integer
    Private ReadOnly _preferHardware As Boolean

    Private _h264 As IMFTransform
    ''' <summary>
    ''' True when the transform hands out its own output samples. DrainOutput then passes no sample
    ''' in.
    ''' </summary>
    Private _mftProvidesOutput As Boolean
    ''' <summary>
    ''' At least width × height × 3 bytes, e.g. 6,220,800 for 1920×1080. Used only when the caller
    ''' allocates output samples.
    ''' </summary>
    Private _mftOutputBufferSize As Integer
    Private _frameCount As Long = 0
    ' Sticky IDR-request flag, set by ForceNextKeyFrame (caller side).
    Private _forceNextKeyFrame As Boolean = False
    Private _forceAttempts As Integer = 0   ' safety cap
    Private Const FORCE_IDR_MAX_ATTEMPTS As Integer = 10

    Private _disposed As Boolean = False
    ''' <summary>
    ''' Set by FindEncoder. A software fallback resets it to False.
    ''' </summary>
    Private _isHardware As Boolean = False

    ' -----------------------------------------------------------------------
    '  Static factory
    ' -----------------------------------------------------------------------

    ''' <summary>
    ''' Try to create and configure a hardware or software H.264 MFT encoder.
    ''' Falls back to software automatically if the hardware path fails.
    ''' Returns Nothing if neither path could be initialized.
    ''' </summary>
    Public Shared Function TryCreate(width As Integer, height As Integer, fps As Integer,
                                     bitrateBps As Integer,
                                     Optional preferHardware As Boolean = True) As HwH264Encoder
        ' Build sentinel: if you see this in the log, the new init logic is active.
        ' If this line is absent, the running binary is stale despite the log name.
        Program.InternalLog("[HwH264] === NegotiateMediaTypes-v2 build active ===")
        ' MFStartup comes first. Each encoder instance pairs it with the MFShutdown in Dispose.
        Program.InternalLog($"[HwH264] MFStartup… (preferHardware={preferHardware})")
        Try
            MediaFactory.MFStartup(False)
            Program.InternalLog("[HwH264] MFStartup OK")
        Catch ex As Exception
            Program.InternalLog($"[HwH264] MFStartup FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message} — Media Foundation may not be installed (Windows N edition needs Media Feature Pack)")
            Return Nothing
        End Try

        Program.InternalLog($"[HwH264] Initialising {width}×{height} @{fps} fps {bitrateBps} bps")
        ' The constructor only stores settings. No Media Foundation object exists until Initialize
        ' runs.
        Dim enc As New HwH264Encoder(width, height, fps, bitrateBps, preferHardware)
        If enc.Initialize() Then
            Program.InternalLog($"[HwH264] Init OK — hardware={enc.IsHardware}")
            Return enc
        Else
            Program.InternalLog("[HwH264] Init FAILED — returning Nothing")
            ' Dispose balances the MFStartup above even when initialisation failed.
            enc.Dispose()
            Return Nothing
        End If
    End Function

    Private Sub New(width As Integer, height As Integer, fps As Integer,
                    bitrateBps As Integer, preferHardware As Boolean)
        _width = width
        _height = height
        _fps = fps
        _bitrateBps = bitrateBps
        _keyFrameIntervalFrames = fps * 2 ' keyframe every 2 seconds
        _preferHardware = preferHardware
    End Sub

    ''' <summary>
    ''' True when the active encoder is a GPU-backed hardware MFT.
    ''' False when the software MFT (CPU) is in use (either by design or fallback).
    ''' </summary>
    Public ReadOnly Property IsHardware As Boolean
        Get
            Return _isHardware
        End Get
    End Property

    ''' <summary>
    ''' Request that the NEXT Encode() call force an IDR/I-frame on the
    ''' underlying MFT. Used by the reconnect path so the browser's decoder can
    ''' reinitialise quickly instead of waiting for the next scheduled keyframe.
    '''
    ''' Idempotent: calling multiple times before the next Encode is fine.
    ''' </summary>
    Public Sub ForceNextKeyFrame()
        ' If an IDR is already pending, just reset the attempt counter so we get
        ' another FORCE_IDR_MAX_ATTEMPTS chances rather than stopping early.
        _forceAttempts = 0
        _forceNextKeyFrame = True
        Program.InternalLog("[HwH264][Enc] ForceNextKeyFrame flagged — next Encode() call will request IDR (sticky until observed in output)")
    End Sub

    ' -----------------------------------------------------------------------
    '  Initialization
    ' -----------------------------------------------------------------------

    Private Function Initialize() As Boolean
        Try
            ' --- Enumerate and activate an H.264 MFT ---
            If _preferHardware Then
                ' Hardware is tried first only when requested. Any failure on this path falls
                ' through to the software search.
                If FindEncoder(True) Then
                    ' A failure here is specifically: "MFT activates but rejects
                    ' our media types on this machine" (driver mismatch etc.).
                    If ConfigureEncoder() Then Return True
                    Program.InternalLog("[HwH264] Hardware H.264 MFT found but media type configuration failed — trying software fallback")
                    ' Dispose the failed hardware transform and clean up
                    Try : _h264?.Dispose() : Catch : End Try
                    ' Cleared before FindEncoder(False) so the rejected hardware transform is
                    ' never reused or released twice.
                    _h264 = Nothing
                Else
                    Program.InternalLog("[HwH264] No hardware H.264 MFT available — trying software fallback")
                End If
            End If

            ' Reached directly when hardware is not preferred, or after the hardware path failed.
            If Not FindEncoder(False) Then
                Program.InternalLog("[HwH264] FATAL — no software H.264 MFT found. On Windows N editions, install the Media Feature Pack. On full Windows, this should not happen.")
                Return False
            End If

            If ConfigureEncoder() Then Return True
            Program.InternalLog("[HwH264] FATAL — software H.264 MFT found and activated, but media type configuration failed. See SetOutputType/SetInputType log lines above for the exact error.")
            Return False
        Catch ex As Exception
            Program.InternalLog($"[HwH264] Initialize exception: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}{Environment.NewLine}{ex.StackTrace}")
            Return False
        End Try
    End Function

    ' -----------------------------------------------------------------------
    '  Activate encoder via MFTEnumEx
    ' -----------------------------------------------------------------------

    Private Function FindEncoder(preferHardware As Boolean) As Boolean
        If preferHardware Then
            Program.InternalLog("[HwH264] MFTEnumEx: looking for hardware H.264 encoder (NVENC/QuickSync/AMF)…")
            ' Hardware encoder MFTs are asynchronous, so MFTEnumEx lists them only with the async
            ' flag. SORTANDFILTER orders candidates by merit.
            Dim flags As UInteger = MFT_ENUM_FLAG_HARDWARE Or MFT_ENUM_FLAG_ASYNCMFT Or MFT_ENUM_FLAG_SORTANDFILTER
            If EnumAndActivate(flags, "hardware") Then
                _isHardware = True
                Return True
            End If
            Program.InternalLog("[HwH264] No hardware encoder found")
            Return False
        Else
            Program.InternalLog("[HwH264] MFTEnumEx: looking for software H.264 encoder…")
            ' The software search lists synchronous MFTs only.
            Dim flags As UInteger = MFT_ENUM_FLAG_SYNCMFT Or MFT_ENUM_FLAG_SORTANDFILTER
            If EnumAndActivate(flags, "software") Then
                _isHardware = False
                Return True
            End If
            Program.InternalLog("[HwH264] No software encoder found")
            Return False
        End If
    End Function

    ' Returns True when the candidate MFT's output-available-type list
    ' contains MFVideoFormat_H264.  Used by EnumAndActivate to skip
    ' decoder-side or audio MFTs returned by MFTEnumEx.
    ''' <param name="candidateIndex">0-based enum-activation counter for the current
    '''                             EnumAndActivate pass — used only to label log
    '''                             lines so we can tell candidates apart.</param>
    ''' <param name="totalCandidates">Total discovered MFTs in this pass,
    '''                              also used purely for log readability.</param>
    Private Function SupportsH264Output(mft As IMFTransform, candidateIndex As Integer, totalCandidates As Integer) As Boolean
        Try
            ' Tag for the lines that follow, e.g.:
            '   Candidate[1/6] output[0] subtype=H.264 ✓
            '   Candidate[1/6] output[1] subtype=NV12
            Dim tag As String = $"[HwH264]     Candidate[{candidateIndex + 1}/{totalCandidates}] output"
            ' Probes at most 32 output types. The first failed query ends the scan, which is how
            ' the end of the list is detected.
            For i As Integer = 0 To 32 - 1
                Try
                    Using outType As IMFMediaType = mft.GetOutputAvailableType(0, i)
                        Dim subtype As Guid = Guid.Empty
                        Try : subtype = outType.GetGUID(MF_MT_SUBTYPE) : Catch : End Try
                        Program.InternalLog($"{tag}[{i}] subtype={GuidToFriendlyName(subtype)}")
                        If subtype = MFVideoFormat_H264 Then
                            Return True
                        End If
                    End Using
                Catch
                    Exit For  ' no more output types available
                End Try
            Next
        Catch ex As Exception
            Program.InternalLog($"[HwH264]     SupportsH264Output error: {ex.GetType().Name}: {ex.Message}")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Convert a GUID to a symbolic name for logging.
    ''' </summary>
    Private Shared Function GuidToFriendlyName(g As Guid) As String
        ' Used for logs only. Unknown GUIDs fall back to their string form.
        If g = MFVideoFormat_H264 Then Return "H.264 ✓"
        If g = MFVideoFormat_NV12 Then Return "NV12"
        ' FOURCC-based MF video GUIDs carry the FOURCC in their first 8 hex digits.
        Dim s As String = g.ToString()
        If s.Length >= 8 Then
            Dim fourcc As String = s.Substring(0, 8).ToUpperInvariant()
            Select Case fourcc
                Case "30385056" : Return $"VP8 ({s})"
                Case "30395056" : Return $"VP9 ({s})"
                Case "43564548" : Return $"HEVC/H.265 ({s})"
                Case "31305641" : Return $"AV1 ({s})"
                Case "3234504D" : Return $"MPEG-4 ({s})"
            End Select
        End If
        Return s
    End Function

    Private Function EnumAndActivate(flags As UInteger, label As String) As Boolean
        Dim activate As IntPtr() = Nothing
        Dim count As Integer = 0
        Dim inInfo = New Vortice.MediaFoundation.TRegisterTypeInfo(MFMediaType_Video, MFVideoFormat_H264)

        Try
            ' Results come back through activate. An exception here means there are no candidates.
            MediaFactory.MFTEnumEx(MFT_CATEGORY_VIDEO_ENCODER, flags, inInfo, Nothing, activate)
        Catch ex As Exception
            Program.InternalLog($"[HwH264] MFTEnumEx ({label}) failed: {ex.Message}")
            Return False
        End Try

        If activate Is Nothing OrElse activate.Length = 0 Then
            Program.InternalLog($"[HwH264] MFTEnumEx ({label}): no candidates found")
            Return False
        End If

        count = activate.Length
        Program.InternalLog($"[HwH264] MFTEnumEx ({label}): {count} candidate(s) found")

        Dim winner As Boolean = False
        Try
            For i = 0 To count - 1
                ' Activate the candidate first so we can ask it for its
                ' OUTPUT type list and decide if it's actually an encoder.
                Dim mft As IMFTransform = Nothing
                Try
                    ' A candidate that fails to activate is skipped, and the next one is tried.
                    mft = MediaFactory.MFCreateTransformFromCLSID(MFT_CATEGORY_VIDEO_ENCODER, activate(i))
                Catch ex As Exception
                    Program.InternalLog($"[HwH264]   Candidate[{i + 1}/{count}] activation FAILED: {ex.Message}")
                    Continue For
                End Try

                ' A real H.264 encoder advertises H.264 as its OUTPUT type. If the
                ' MFT only returns formats that don't include H.264, it's a decoder
                ' or encoder for a different codec.
                Dim fname As String = ""
                Dim clsid As Guid = Guid.Empty
                ' Name and CLSID are only logged, so failures to read them are ignored.
                Try : fname = GetMftFriendlyName(activate(i)) : Catch : End Try
                Try : clsid = GetMftClsid(activate(i)) : Catch : End Try
                Program.InternalLog($"[HwH264]   Candidate[{i + 1}/{count}] activated — clsid={clsid}  name='{fname}'")

                ' The first candidate that offers H.264 output wins. Later candidates are never
                ' activated.
                If Not SupportsH264Output(mft, i, count) Then
                    Program.InternalLog($"[HwH264]   Candidate[{i + 1}/{count}] REJECTED — does not offer MFVideoFormat_H264 as an output type (not a real encoder, probably a decoder or audio MFT). Releasing.")
                    ' Rejected candidates are released here so only the winner stays alive.
                    Try : mft.Dispose() : Catch : End Try
                    Continue For
                End If

                ' Ownership passes to _h264, which is released in Dispose or on fallback.
                _h264 = mft
                winner = True
                Program.InternalLog($"[HwH264]   Candidate[{i + 1}/{count}] SELECTED as winner (label={label})")
                Exit For
            Next
        Finally
            ' COM ownership of the activate elements has been transferred to the
            ' created MFT objects, so no CoTaskMemFree here.
            activate = Nothing
        End Try
        Return winner
    End Function

    ''' <summary>
    ''' Runs attributes, type negotiation, streaming messages and stream info, in that order. Only
    ''' negotiation and stream-info failures return False.
    ''' </summary>
    Private Function ConfigureEncoder() As Boolean
        Program.InternalLog("[HwH264] ConfigureEncoder starting")

        ' Per-MFT attributes live on the IMFAttributes store exposed by the
        ' transform's Attributes property.
        Program.InternalLog("[HwH264] Getting MFT attribute store…")
        Dim attrs As IMFAttributes = Nothing
        ' A missing attribute store is tolerated. Low latency and async unlock are then skipped.
        Try : attrs = _h264.Attributes : Program.InternalLog($"[HwH264] Attribute store OK — attrs is {If(attrs IsNot Nothing, "valid", "null")}") : Catch ex As Exception : Program.InternalLog($"[HwH264] GetAttributes threw (non-fatal, continuing): {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}") : End Try

        If attrs IsNot Nothing Then
            Using attrs
                ' Try to set low-latency mode (supported by some encoder MFTs)
                Program.InternalLog("[HwH264] Setting MF_LOW_LATENCY=1…")
                Try
                    ' Best effort: an encoder that rejects this setting still proceeds.
                    attrs.Set(MF_LOW_LATENCY, 1UI)
                    Program.InternalLog("[HwH264] MF_LOW_LATENCY OK")
                Catch ex As Exception
                    Program.InternalLog($"[HwH264] MF_LOW_LATENCY skipped: {ex.GetType().Name}: 0x{ex.HResult:X8}")
                End Try

                ' Check whether MFT is asynchronous — if so, unlock the async pipeline.
                Program.InternalLog("[HwH264] Checking MF_TRANSFORM_ASYNC…")
                Try
                    ' GetUInt32 throws when the attribute is absent, which is how a synchronous
                    ' MFT shows up here.
                    Dim isAsync As UInteger = attrs.GetUInt32(MF_TRANSFORM_ASYNC)
                    Program.InternalLog($"[HwH264] MF_TRANSFORM_ASYNC = {isAsync}")
                    If isAsync <> 0UI Then
                        Program.InternalLog("[HwH264] Setting MF_TRANSFORM_ASYNC_UNLOCK=1…")
                        ' An asynchronous MFT rejects calls until this is set, so it must come
                        ' before type negotiation.
                        attrs.Set(MF_TRANSFORM_ASYNC_UNLOCK, 1UI)
                        Program.InternalLog("[HwH264] MF_TRANSFORM_ASYNC_UNLOCK OK")
                    End If
                Catch ex As Exception
                    Program.InternalLog($"[HwH264] Async check skipped (attribute absent = sync MFT): {ex.GetType().Name}: 0x{ex.HResult:X8}")
                End Try
            End Using
        End If

        ' --- Alignment check ---
        ' NV12 requires BOTH width AND height to be even (half-sampling for chroma).
        ' H.264 coding uses 16×16 macroblocks; frame dimensions that are not
        ' multiples of 16 may produce edge artefacts.  We log this upfront so the
        ' log immediately explains an access violation or a green edge.
        If _width Mod 2 <> 0 OrElse _height Mod 2 <> 0 Then
            Program.InternalLog($"[HwH264] *** ALIGNMENT ERROR: {_width}×{_height} — " &
                        $"NV12 requires even width AND height. " &
                        $"BgraToNv12 WILL write out of bounds. " &
                        $"ProcessInput will likely crash (STATUS_STACK_BUFFER_OVERRUN).")
        ElseIf _width Mod 16 <> 0 OrElse _height Mod 16 <> 0 Then
            ' Example: 1366×768 is even, but 1366 is not a multiple of 16, so the nearest aligned
            ' size is 1360×768.
            Program.InternalLog($"[HwH264] NOTE: {_width}×{_height} is not a multiple of 16 (macroblock size). " &
                        $"H.264 may produce artefacts near right/bottom edge. " &
                        $"Nearest aligned: {(_width \ 16) * 16}×{(_height \ 16) * 16}")
        Else
            Program.InternalLog($"[HwH264] Alignment OK: {_width}×{_height} is a multiple of 16")
        End If

        ' --- Build media type objects ---
        Program.InternalLog($"[HwH264] Building NV12/H.264 media types — {_width}×{_height} @{_fps} fps  isHardware={_isHardware}")
        Dim inType As IMFMediaType = MediaFactory.MFCreateMediaType()
        Dim outType As IMFMediaType = MediaFactory.MFCreateMediaType()

        Try
            ' Input type: NV12 (pre-converted by caller)
            inType.Set(MF_MT_MAJOR_TYPE, MFMediaType_Video)
            inType.Set(MF_MT_SUBTYPE, MFVideoFormat_NV12)
            ' Width goes in the high 32 bits and height in the low 32 bits, as built by PackSize.
            inType.Set(MF_MT_FRAME_SIZE, PackSize(_width, _height))
            ' Frame rate is given as fps/1.
            inType.Set(MF_MT_FRAME_RATE, PackRate(_fps, 1))
            inType.Set(MF_MT_PIXEL_ASPECT_RATIO, PackRate(1, 1))
            inType.Set(MF_MT_INTERLACE_MODE, MFVideoInterlace_Progressive)

            ' Tell the MF pipeline that our NV12 buffer is tightly packed
            ' (stride == width), so the MFT does not assume a padded stride.
            inType.Set(MF_MT_DEFAULT_STRIDE, CUInt(_width))
            Program.InternalLog($"[HwH264] MF_MT_DEFAULT_STRIDE set = {_width} (tight-packed NV12)")

            ' Output type: H.264
            outType.Set(MF_MT_MAJOR_TYPE, MFMediaType_Video)
            outType.Set(MF_MT_SUBTYPE, MFVideoFormat_H264)
            outType.Set(MF_MT_FRAME_SIZE, PackSize(_width, _height))
            outType.Set(MF_MT_FRAME_RATE, PackRate(_fps, 1))
            outType.Set(MF_MT_PIXEL_ASPECT_RATIO, PackRate(1, 1))
            outType.Set(MF_MT_INTERLACE_MODE, MFVideoInterlace_Progressive)
            outType.Set(MF_MT_AVG_BITRATE, CUInt(_bitrateBps))
            outType.Set(MF_MT_MPEG2_PROFILE, eAVEncH264VProfile_Base)
            ' Baseline profile — Chrome's H264 decoder is most stable with Baseline.

            ' --- Negotiate media types ---
            ' Hardware MFTs: input type first, retried output-first on
            ' MF_E_TRANSFORM_TYPE_NOT_SET.  Software MFTs: output type first.
            If Not NegotiateMediaTypes(inType, outType) Then
                ' Returning inside Try still runs the Finally, so both media types are released on
                ' every path.
                Return False
            End If
        Finally
            Try : inType?.Dispose() : Catch : End Try
            Try : outType?.Dispose() : Catch : End Try
        End Try

        ' --- ProcessMessage: BEGIN_STREAMING ---
        Program.InternalLog("[HwH264] ProcessMessage BEGIN_STREAMING…")
        Try
            ' BEGIN_STREAMING and then START_OF_STREAM follow type negotiation. A failure of
            ' either is logged and ignored.
            _h264.ProcessMessage(TMessageType.NotifyBeginStreaming, UIntPtr.Zero)  ' MFT_MESSAGE_NOTIFY_BEGIN_STREAMING = 0x10000000
            Program.InternalLog("[HwH264] BEGIN_STREAMING OK")
        Catch ex As Exception
            Program.InternalLog($"[HwH264] BEGIN_STREAMING threw (non-fatal): {ex.GetType().Name}: 0x{ex.HResult:X8}")
        End Try

        Program.InternalLog("[HwH264] ProcessMessage START_OF_STREAM…")
        Try
            _h264.ProcessMessage(TMessageType.NotifyStartOfStream, UIntPtr.Zero)  ' MFT_MESSAGE_NOTIFY_START_OF_STREAM = 0x10000003
            Program.InternalLog("[HwH264] START_OF_STREAM OK")
        Catch ex As Exception
            Program.InternalLog($"[HwH264] START_OF_STREAM threw (non-fatal): {ex.GetType().Name}: 0x{ex.HResult:X8}")
        End Try

        ' --- Output stream info ---
        Program.InternalLog("[HwH264] Getting output stream info…")
        Try
            Dim streamInfo As OutputStreamInfo = _h264.GetOutputStreamInfo(0)
            ' When this flag is set, DrainOutput lets the transform supply each output sample.
            _mftProvidesOutput = (streamInfo.Flags And &H100) <> 0  ' MFT_OUTPUT_STREAM_PROVIDES_SAMPLES
            ' The width × height × 3 floor leaves room well beyond one raw NV12 frame of 1.5 bytes
            ' per pixel.
            _mftOutputBufferSize = Math.Max(streamInfo.Size, _width * _height * 3)
            Program.InternalLog($"[HwH264] Output stream info OK — mftProvidesOutput={_mftProvidesOutput}  bufSize={_mftOutputBufferSize:N0}")
        Catch ex As Exception
            Program.InternalLog($"[HwH264] GetOutputStreamInfo FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}")
            ' Without stream info DrainOutput cannot size its buffers, so initialisation stops
            ' here.
            Return False
        End Try

        Program.InternalLog($"[HwH264] Initialisation complete — hardware={_isHardware}  {_width}×{_height} @{_fps} fps")
        Return True
    End Function

    ''' <summary>
    ''' Negotiates NV12 input and H.264 output types with the MFT.
    '''
    '''   Hardware MFT: SetInputType (NV12) → SetOutputType (H.264 Baseline); if
    '''   SetInputType reports MF_E_TRANSFORM_TYPE_NOT_SET, the output-first order
    '''   is tried instead.
    '''   Software MFT: SetOutputType (H.264 Baseline) → SetInputType (NV12).
    ''' </summary>
    Private Function NegotiateMediaTypes(inType As IMFMediaType, outType As IMFMediaType) As Boolean
        ' Only hardware MFTs try the input type first.
        If Me._isHardware Then
            Program.InternalLog("[HwH264] NegotiateMediaTypes — primary order: input→output (hardware MFT)")

            Program.InternalLog("[HwH264] SetInputType (NV12)…")
            Try
                _h264.SetInputType(0, inType, 0)
                Program.InternalLog("[HwH264] SetInputType OK")
            Catch ex As Exception When ex.HResult = MF_E_TRANSFORM_TYPE_NOT_SET
                ' Some hardware MFTs follow output-first despite being hardware
                Program.InternalLog("[HwH264] SetInputType → MF_E_TRANSFORM_TYPE_NOT_SET — retrying with output-first order")
                ' Only MF_E_TRANSFORM_TYPE_NOT_SET triggers the retry. The filtered Catch must
                ' stay above the general one, or it would never run.
                Return NegotiateOutputFirst(inType, outType)
            Catch ex As Exception
                Program.InternalLog($"[HwH264] SetInputType FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}")
                Return False
            End Try

            Program.InternalLog("[HwH264] SetOutputType (H.264 Baseline)…")
            Try
                _h264.SetOutputType(0, outType, 0)
                Program.InternalLog("[HwH264] SetOutputType OK — input-first negotiation complete")
                Return True
            Catch ex As Exception
                Program.InternalLog($"[HwH264] SetOutputType FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}")
                ' Logs what the transform would accept, to explain the rejection.
                LogAvailableTypes()
                Return False
            End Try
        Else
            ' For software MFTs, output-first is standard.
            Program.InternalLog("[HwH264] NegotiateMediaTypes — primary order: output→input (software MFT)")
            Return NegotiateOutputFirst(inType, outType)
        End If
    End Function

    ''' <summary>
    ''' Sets the output type, then the input type. Either rejection ends negotiation with False.
    ''' </summary>
    Private Function NegotiateOutputFirst(inType As IMFMediaType, outType As IMFMediaType) As Boolean
        Program.InternalLog("[HwH264] SetOutputType (H.264 Baseline)…")
        Try
            _h264.SetOutputType(0, outType, 0)
            Program.InternalLog("[HwH264] SetOutputType OK")
        Catch ex As Exception
            Program.InternalLog($"[HwH264] SetOutputType FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}")
            LogAvailableTypes()
            Return False
        End Try

        Program.InternalLog("[HwH264] SetInputType (NV12)…")
        Try
            _h264.SetInputType(0, inType, 0)
            Program.InternalLog("[HwH264] SetInputType OK — output-first negotiation complete")
            Return True
        Catch ex As Exception
            Program.InternalLog($"[HwH264] SetInputType FAILED: {ex.GetType().Name}: 0x{ex.HResult:X8} {ex.Message}")
            LogAvailableTypes()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Log all available output and input types after a SetXxxType failure to diagnose
    ''' MFT capability mismatches.
    ''' </summary>
    Private Sub LogAvailableTypes()
        ' Enumeration stops at the first failed index. All errors are swallowed so logging never
        ' breaks the failure path.
        Try
            Program.InternalLog("[HwH264] --- Selected MFT accepted output types (post-activation) ---")
            For i = 0 To 32 - 1
                Try
                    Using oa = _h264.GetOutputAvailableType(0, i)
                        Dim subtype As Guid = Guid.Empty
                        Try : subtype = oa.GetGUID(MF_MT_SUBTYPE) : Catch : End Try
                        Program.InternalLog($"[HwH264]   output[{i}] subtype={GuidToFriendlyName(subtype)}")
                    End Using
                Catch
                    Exit For
                End Try
            Next
        Catch
        End Try

        Try
            Program.InternalLog("[HwH264] --- Selected MFT accepted input types (post-activation) ---")
            For i = 0 To 32 - 1
                Try
                    Using ia = _h264.GetInputAvailableType(0, i)
                        Dim subtype As Guid = Guid.Empty
                        Try : subtype = ia.GetGUID(MF_MT_SUBTYPE) : Catch : End Try
                        Program.InternalLog($"[HwH264]   input[{i}] subtype={GuidToFriendlyName(subtype)}")
                    End Using
                Catch
                    Exit For
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the Annex-B buffer contains an IDR NAL unit (type 5).
    ''' </summary>
    Private Shared Function ContainsIdrNal(buf As Byte(), len As Integer) As Boolean
        ' Needs at least 4 bytes. Shorter buffers report no IDR.
        If buf Is Nothing OrElse len < 4 Then Return False
        Dim i As Integer = 0
        While i < len - 3
            ' The low 5 bits of the byte after a start code are nal_unit_type, and 5 is an IDR
            ' slice. For example, 00 00 00 01 65 gives 0x65 And 0x1F = 5. The 4-byte code is
            ' tested first so the index skips the whole code.
            If buf(i) = 0 AndAlso buf(i + 1) = 0 AndAlso buf(i + 2) = 0 AndAlso buf(i + 3) = 1 Then
                ' 4-byte start code
                If i + 4 < len AndAlso (buf(i + 4) And &H1F) = 5 Then Return True
                i += 4
            ElseIf buf(i) = 0 AndAlso buf(i + 1) = 0 AndAlso buf(i + 2) = 1 Then
                ' 3-byte start code
                If i + 3 < len AndAlso (buf(i + 3) And &H1F) = 5 Then Return True
                i += 3
            Else
                i += 1
            End If
        End While
        Return False
    End Function

    ' -----------------------------------------------------------------------
    '  Encode
    ' -----------------------------------------------------------------------

    ''' <summary>
    ''' Encodes one BGRA frame and emits raw Annex-B H.264 NAL units to dest.
    ''' Handles variable output counts per input frame.
    ''' </summary>
    Public Sub Encode(bgraPixels As Byte(), frameTimestampHns As Long, dest As MemoryStream)
        ' Taken before the increment, so frames 0, 60, 120 and so on hit the interval at 30 fps.
        Dim isKeyFrame As Boolean = (_frameCount Mod _keyFrameIntervalFrames = 0)
        _frameCount += 1

        ' --- BGRA -> NV12 ---
        Dim nv12 As Byte() = BgraToNv12(bgraPixels)

        ' --- Pack into IMFSample ---
        Dim inputBuf As IMFMediaBuffer = MediaFactory.MFCreateMemoryBuffer(nv12.Length)
        ' Diagnostic dump: first 4 frames, to inspect NV12 data integrity.
        If _frameCount <= 4 Then
            ' _frameCount is already incremented, so this logs frames 1 to 4, with up to 64
            ' leading bytes each.
            Try
                Dim diagPtr As IntPtr, diagMaxLen As Integer, diagCurLen As Integer
                inputBuf.Lock(diagPtr, diagMaxLen, diagCurLen)
                Try
                    Dim diagLine As String = $"[HwH264][NV12-DIAG] Frame#{_frameCount} — Buffer: size={nv12.Length}, MaxLen={diagMaxLen}, CurrLen={diagCurLen}"
                    Dim n As Integer = Math.Min(64, nv12.Length)
                    For ii As Integer = 0 To n - 1
                        diagLine &= If(ii = 0, " Y[0-", If(ii = 64, " UV[", "")) & $"{nv12(ii):X2}"
                    Next
                    Program.InternalLog(diagLine)
                Finally
                    inputBuf.Unlock()
                End Try
            Catch ex As Exception
                Program.InternalLog($"[HwH264][NV12-DIAG] Failed to lock NV12 buffer: {ex.Message}")
            End Try
        End If
        Dim dataPtr As IntPtr, maxLen As Integer, curLen As Integer
        ' The buffer was created with exactly nv12.Length capacity, so the copy fits.
        inputBuf.Lock(dataPtr, maxLen, curLen)
        Marshal.Copy(nv12, 0, dataPtr, nv12.Length)
        inputBuf.Unlock()

        Dim inputSample As IMFSample = MediaFactory.MFCreateSample()
        inputSample.AddBuffer(inputBuf)
        ' The timestamp is in 100-ns units, as supplied by the caller.
        inputSample.SampleTime = frameTimestampHns
        ' Integer division: 30 fps gives 333,333 hns, dropping the remaining third.
        inputSample.SampleDuration = HNS_PER_SECOND \ _fps

        ' --- Feed the MFT ---
        Try
            ' If ProcessInput throws, the Finally still releases the sample and buffer, and the
            ' exception reaches the caller.
            _h264.ProcessInput(0, inputSample, 0)
        Finally
            Try : inputSample?.Dispose() : Catch : End Try
            Try : inputBuf?.Dispose() : Catch : End Try
        End Try

        ' --- Drain output (arbitrary count per input, terminates on NEED_MORE_INPUT) ---
        ' Encoders can emit several output samples per input frame once the
        ' pipeline is warm.  DrainOutput collects them until ProcessOutput returns
        ' MF_E_TRANSFORM_NEED_MORE_INPUT, with a 64-iteration safety cap.
        DrainOutput(dest)

    End Sub

    ''' <summary>
    ''' Pulls every ready output sample into dest until the transform needs input, yields no bytes,
    ''' fails, or 64 passes have run.
    ''' </summary>
    Private Sub DrainOutput(dest As MemoryStream, Optional verbose As Boolean = False)
        Dim iterations = 0
        While iterations < 64
            iterations += 1
            Dim desc As New OutputDataBuffer With {.StreamID = 0}
            Dim filled As IMFSample = Nothing
            Dim buf As IMFMediaBuffer = Nothing

            ' Creates a fresh sample and buffer on each pass when the transform expects the caller
            ' to allocate.
            Dim callerAlloc = Not _mftProvidesOutput
            If callerAlloc Then
                filled = MediaFactory.MFCreateSample()
                buf = MediaFactory.MFCreateMemoryBuffer(_mftOutputBufferSize)
                filled.AddBuffer(buf)
            End If

            desc.Sample = filled

            ' ProcessOutput. Possible outcomes:
            '   (a) S_OK + non-empty sample → collect it, loop again
            '   (b) S_OK + empty sample     → MFT says "nothing more", break
            '   (c) MF_E_TRANSFORM_NEED_MORE_INPUT → done, break
            '   (d) MF_E_TRANSFORM_STREAM_CHANGE    → renegotiate output type, loop
            '   (e) any other exception             → log and break
            Dim bytesBefore As Long
            Dim returnedSample As IMFSample
            Dim addedNow As Integer
            Try
                If verbose Then
                    Program.InternalLog($"[HwH264][Drain] iter {iterations}: ProcessOutput (callerAlloc={callerAlloc})...")
                End If
                Dim poStatus As ProcessOutputStatus
                ' There is one output stream, so one descriptor. Any returned sample comes back in
                ' desc.Sample.
                _h264.ProcessOutput(Nothing, 1, desc, poStatus)

                If verbose Then
                    Program.InternalLog($"[HwH264][Drain] iter {iterations}: S_OK — desc.Sample≠null={desc.Sample IsNot Nothing}")
                End If
            Catch ex As Exception
                ' Release sample/buffer before leaving — they were never
                ' consumed so we must Dispose them to avoid leaking MF objects.
                If callerAlloc Then
                    Try : buf?.Dispose() : Catch : End Try
                    Try : filled?.Dispose() : Catch : End Try
                End If
                ' Matched on HRESULT. Caller-allocated objects were already released above.
                Select Case ex.HResult
                    Case MF_E_TRANSFORM_NEED_MORE_INPUT
                        Program.InternalLog($"[HwH264][Drain] iter {iterations}: MF_E_TRANSFORM_NEED_MORE_INPUT — " &
                                    $"end-of-output (path a).  total={dest.Length:N0} bytes.")
                        Exit While
                    Case MF_E_TRANSFORM_STREAM_CHANGE
                        Program.InternalLog("[HwH264][Drain] MF_E_TRANSFORM_STREAM_CHANGE — renegotiating output type")
                        ' A stream change counts toward the 64-pass cap, so a transform that keeps
                        ' signalling it cannot loop forever.
                        HandleStreamChange()
                        Continue While
                    Case Else
                        Program.InternalLog($"[HwH264][Drain] iter {iterations}: unexpected exception: " &
                                    $"{ex.GetType().Name} 0x{ex.HResult:X8}: {ex.Message}")
                        Exit While
                End Select
            End Try

            bytesBefore = dest.Length
            returnedSample = desc.Sample

            If returnedSample IsNot Nothing Then
                AppendSampleBytes(returnedSample, dest)
                ' Samples supplied by the transform are released here once copied.
                ' Caller-allocated ones are released below.
                If Not callerAlloc Then
                    Try : returnedSample.Dispose() : Catch ex As Exception : Program.InternalLog($"[HwH264][Drain] filled.Dispose error: {ex.Message}") : End Try
                End If
            End If

            addedNow = CInt(dest.Length - bytesBefore)

            If verbose OrElse addedNow > 0 Then
                Program.InternalLog($"[HwH264][Drain] iter {iterations}: added={addedNow:N0}  total={dest.Length:N0}")
            End If

            If callerAlloc Then
                Try : buf?.Dispose() : Catch : End Try
                Try : filled?.Dispose() : Catch : End Try
            End If

            ' Zero new bytes ends the drain, even after S_OK.
            If addedNow = 0 Then
                Program.InternalLog($"[HwH264][Drain] iter {iterations}: S_OK but 0 bytes — " &
                            $"end-of-output (path b).  " &
                            $"total={dest.Length:N0} bytes accumulated.")
                Exit While
            End If
        End While

        If iterations >= 64 Then
            Program.InternalLog($"[HwH264][Drain] *** Safety cap reached (64 iterations) — " &
                        $"forced exit.  total={dest.Length:N0} bytes.  " &
                        $"This is unexpected; check encoder configuration.")
        End If
    End Sub

    ''' <summary>
    ''' Copies the complete H.264 bytes from an encoder output IMFSample into dest.
    ''' </summary>
    Private Shared Sub AppendSampleBytes(sample As IMFSample, dest As MemoryStream)
        Dim src As IMFMediaBuffer = Nothing
        Try
            ' Joins a multi-buffer sample into one buffer so a single copy gets all the bytes.
            src = sample.ConvertToContiguousBuffer()
            Dim srcPtr As IntPtr = IntPtr.Zero
            Dim cap As Integer = 0
            Dim used As Integer = 0
            src.Lock(srcPtr, cap, used)
            Try
                ' Copies the current data length, not the capacity.
                If used > 0 Then
                    Dim tmp(used - 1) As Byte
                    Marshal.Copy(srcPtr, tmp, 0, used)
                    dest.Write(tmp, 0, used)
                End If
            Finally
                src.Unlock()
            End Try
        Finally
            src?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Handles MF_E_TRANSFORM_STREAM_CHANGE: re-queries the available output type and
    ''' calls SetOutputType to accept the new configuration.
    ''' </summary>
    Private Sub HandleStreamChange()
        Try
            ' Accepts the first offered output type as it is. A failure is swallowed, and the next
            ' ProcessOutput pass tries again.
            Dim avail As IMFMediaType = _h264.GetOutputAvailableType(0, 0)
            Using avail
                _h264.SetOutputType(0, avail, 0)
            End Using
        Catch
            ' Non-fatal: carry on and let the next ProcessOutput iteration retry.
        End Try
    End Sub

    ' -----------------------------------------------------------------------
    '  Colour conversion
    ' -----------------------------------------------------------------------

    Private Function BgraToNv12(bgra As Byte()) As Byte()
        ' Expects tightly packed, top-down BGRA of width × height × 4 bytes. Width and height must
        ' be even, or the chroma writes run past the row or the array.
        Dim w = _width
        Dim h = _height
        Dim ySize = w * h
        Dim uvHeight = (h + 1) \ 2
        ' A Y plane followed by an interleaved UV plane of half the rows. For 1920×1080 that is
        ' 2,073,600 + 1,036,800 = 3,110,400 bytes.
        Dim nv12(ySize + w * uvHeight - 1) As Byte

        Dim uvBase = ySize
        Dim bgraIdx = 0

        For row = 0 To h - 1
            Dim yOff = row * w
            ' One UV row serves two Y rows.
            Dim uvOff = uvBase + (row >> 1) * w

            For col = 0 To w - 1
                Dim b As Integer = bgra(bgraIdx)
                Dim g As Integer = bgra(bgraIdx + 1)
                Dim r As Integer = bgra(bgraIdx + 2)
                bgraIdx += 4

                ' BT.601 fixed-point integers
                Dim yv = ((66 * r + 129 * g + 25 * b + 128) >> 8) + 16
                ' Limited range: white (255,255,255) gives ((220 × 255 + 128) >> 8) + 16 = 235,
                ' and black gives 16.
                nv12(yOff + col) = CByte(If(yv < 16, 16, If(yv > 235, 235, yv)))

                ' Chroma comes only from the top-left pixel of each 2×2 block, without averaging.
                ' U goes in the even byte and V in the next.
                If (row And 1) = 0 AndAlso (col And 1) = 0 Then
                    Dim uv = ((-38 * r - 74 * g + 112 * b + 128) >> 8) + 128
                    Dim vv = ((112 * r - 94 * g - 18 * b + 128) >> 8) + 128
                    nv12(uvOff + col) = CByte(If(uv < 16, 16, If(uv > 240, 240, uv)))
                    nv12(uvOff + col + 1) = CByte(If(vv < 16, 16, If(vv > 240, 240, vv)))
                End If
            Next
        Next

        Return nv12
    End Function

    Private Shared Function PackSize(w As Integer, h As Integer) As ULong
        ' Example: 1920×1080 packs as (1920 << 32) Or 1080.
        Return (CULng(w) << 32) Or CUInt(h)
    End Function

    Private Shared Function PackRate(numerator As Integer, denominator As Integer) As ULong
        Return (CULng(numerator) << 32) Or CUInt(denominator)
    End Function

    ' -----------------------------------------------------------------------
    '  Dispose
    ' -----------------------------------------------------------------------

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeated calls do nothing.
        If _disposed Then Return
        _disposed = True

        Try
            If _h264 IsNot Nothing Then
                ' End-of-stream and end-streaming are sent before release. Errors are ignored so
                ' the release still happens.
                _h264.ProcessMessage(TMessageType.NotifyEndOfStream, UIntPtr.Zero)  ' MFT_MESSAGE_NOTIFY_END_OF_STREAM = 0x10000002
                _h264.ProcessMessage(TMessageType.NotifyEndStreaming, UIntPtr.Zero)  ' MFT_MESSAGE_NOTIFY_END_STREAMING = 0x10000001
            End If
        Catch
        End Try

        _h264?.Dispose()
        _h264 = Nothing

        ' Balances the MFStartup done in TryCreate.
        Try : MediaFactory.MFShutdown() : Catch : End Try
    End Sub

End Class
