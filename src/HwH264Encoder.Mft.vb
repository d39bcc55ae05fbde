Imports System.IO
Imports System.Runtime.InteropServices
Imports Vortice.MediaFoundation

Partial Public NotInheritable Class HwH264Encoder

    ''' <summary>A VT_UI4; 1 asks the encoder to code the next input frame as a key frame.</summary>
    Private Shared ReadOnly CODECAPI_AVEncVideoForceKeyFrame As New Guid("398c1b98-8353-475a-9ef2-8f265d260345")

    ''' <summary>
    ''' The MFT's codec API (strmif.h), which Vortice.MediaFoundation does not wrap; declared in
    ''' vtable order up to SetValue, the one method called.
    ''' </summary>
    <ComImport, Guid("901db4c7-31ce-41a2-85dc-8fa0bf41b8da"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface ICodecAPI
        <PreserveSig> Function IsSupported(ByRef api As Guid) As Integer
        <PreserveSig> Function IsModifiable(ByRef api As Guid) As Integer
        <PreserveSig> Function GetParameterRange(ByRef api As Guid, valueMin As IntPtr, valueMax As IntPtr, steppingDelta As IntPtr) As Integer
        <PreserveSig> Function GetParameterValues(ByRef api As Guid, ByRef values As IntPtr, ByRef valuesCount As Integer) As Integer
        <PreserveSig> Function GetDefaultValue(ByRef api As Guid, value As IntPtr) As Integer
        <PreserveSig> Function GetValue(ByRef api As Guid, value As IntPtr) As Integer
        <PreserveSig> Function SetValue(ByRef api As Guid, <MarshalAs(UnmanagedType.Struct)> ByRef value As Object) As Integer
    End Interface

    ''' <summary>MFT_FRIENDLY_NAME_Attribute of an activation object from MFTEnumEx.</summary>
    Private Shared Function GetMftFriendlyName(activate As IntPtr) As String
        ' The wrapper is not disposed: the activation object's reference stays with MFTEnumEx's array.
        Return New IMFActivate(activate).GetString(MFT_FRIENDLY_NAME_Attribute)
    End Function

    ''' <summary>MFT_TRANSFORM_CLSID_Attribute of an activation object from MFTEnumEx.</summary>
    Private Shared Function GetMftClsid(activate As IntPtr) As Guid
        Return New IMFActivate(activate).GetGUID(MFT_TRANSFORM_CLSID_Attribute)
    End Function

    ''' <summary>
    ''' Encodes one BGRA frame (width × height × 4 bytes) and returns the Annex-B NAL bytes the
    ''' encoder produced for it; empty while the encoder is still priming. The timestamp follows the
    ''' frame count at the configured rate. While a ForceNextKeyFrame request is pending, the
    ''' transform is asked for a key frame before each frame goes in; the request stays set until an
    ''' IDR slice shows up in the output, or for at most FORCE_IDR_MAX_ATTEMPTS frames.
    ''' </summary>
    Public Function Encode(bgraPixels As Byte()) As Byte()
        If _forceNextKeyFrame Then RequestKeyFrameFromMft()
        Dim timestampHns As Long = _frameCount * HNS_PER_SECOND \ _fps
        Dim nal As Byte()
        Using dest As New MemoryStream()
            Encode(bgraPixels, timestampHns, dest)
            nal = dest.ToArray()
        End Using
        If _forceNextKeyFrame Then
            If ContainsIdrNal(nal, nal.Length) Then
                _forceNextKeyFrame = False
                Program.InternalLog($"[HwH264][Enc] IDR observed in output after {_forceAttempts + 1} frame(s) — ForceNextKeyFrame satisfied")
            Else
                _forceAttempts += 1
                If _forceAttempts >= FORCE_IDR_MAX_ATTEMPTS Then
                    _forceNextKeyFrame = False
                    Program.InternalLog($"[HwH264][Enc] No IDR in output after {_forceAttempts} frames — ForceNextKeyFrame dropped")
                End If
            End If
        End If
        Return nal
    End Function

    ''' <summary>Sets CODECAPI_AVEncVideoForceKeyFrame to 1 on the MFT's ICodecAPI; a failure is logged.</summary>
    Private Sub RequestKeyFrameFromMft()
        Try
            Dim codecApi = DirectCast(Marshal.GetObjectForIUnknown(_h264.NativePointer), ICodecAPI)
            Try
                Dim value As Object = 1UI
                Dim hr = codecApi.SetValue(CODECAPI_AVEncVideoForceKeyFrame, value)
                If hr < 0 Then Program.InternalLog($"[HwH264][Enc] CODECAPI_AVEncVideoForceKeyFrame refused: 0x{hr:X8}")
            Finally
                Marshal.ReleaseComObject(codecApi)
            End Try
        Catch ex As Exception
            Program.InternalLog($"[HwH264][Enc] Key frame request failed: {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub
End Class
