Imports System.IO
Imports Vortice.MediaFoundation

Partial Public NotInheritable Class HwH264Encoder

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
    ''' frame count at the configured rate. A pending ForceNextKeyFrame request stays set until an
    ''' IDR slice shows up in the output, or for at most FORCE_IDR_MAX_ATTEMPTS frames.
    ''' </summary>
    Public Function Encode(bgraPixels As Byte()) As Byte()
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
End Class
