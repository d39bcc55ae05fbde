Imports System.Runtime.InteropServices
Imports SharpGen.Runtime
Imports Vortice.Direct3D
Imports Vortice.Direct3D11
Imports Vortice.DXGI

''' <summary>
''' DXGI Desktop Duplication of one output. outputIndex is the DXGI ordinal counted across all
''' adapters in enumeration order, as VideoEngineHost.ResolveDxgiIndex counts it; the D3D11 device
''' is created on the adapter that owns that output. Frames are copied through a staging texture
''' into the caller's BGRA buffer (width × height × 4 bytes, rows packed).
''' DXGI failures (ACCESS_LOST, E_ACCESSDENIED, UNSUPPORTED ...) reach the caller as
''' SharpGenException whose HResult is the DXGI code.
''' </summary>
Public Class DxgiCapture
    Implements IScreenCaptureBackend

    Private Shared ReadOnly FeatureLevels As FeatureLevel() = {FeatureLevel.Level_11_0, FeatureLevel.Level_10_1, FeatureLevel.Level_10_0}

    Private _device As ID3D11Device
    Private _context As ID3D11DeviceContext
    Private _output As IDXGIOutput1
    Private _duplication As IDXGIOutputDuplication
    Private _staging As ID3D11Texture2D

    Public Sub New(outputIndex As Integer)
        Me.New(-1, outputIndex)
    End Sub

    ''' <summary>
    ''' adapterIndex -1 counts outputIndex across all adapters; otherwise outputIndex is the output
    ''' of that adapter (DesktopDuplicator's form).
    ''' </summary>
    Friend Sub New(adapterIndex As Integer, outputIndex As Integer)
        Try
            _output = OpenOutput(adapterIndex, outputIndex, _device, _context)
            RebuildDuplication()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public ReadOnly Property Width As Integer Implements IScreenCaptureBackend.Width
    Public ReadOnly Property Height As Integer Implements IScreenCaptureBackend.Height
    Public ReadOnly Property LastMouseUpdateTime As Long Implements IScreenCaptureBackend.LastMouseUpdateTime
    Public ReadOnly Property LastPresentTime As Long Implements IScreenCaptureBackend.LastPresentTime
    Public ReadOnly Property LastTotalMetadataBufferSize As Integer Implements IScreenCaptureBackend.LastTotalMetadataBufferSize
    Public ReadOnly Property LastAccumulatedFrames As Integer Implements IScreenCaptureBackend.LastAccumulatedFrames

    ''' <summary>
    ''' Finds the output (see New for the two index forms) and creates a D3D11 device on its
    ''' adapter. Throws ArgumentOutOfRangeException when no output has that index.
    ''' </summary>
    Friend Shared Function OpenOutput(adapterIndex As Integer, outputIndex As Integer,
                                      ByRef device As ID3D11Device, ByRef context As ID3D11DeviceContext) As IDXGIOutput1
        Dim ordinal As Integer = 0
        Using factory As IDXGIFactory1 = Vortice.DXGI.DXGI.CreateDXGIFactory1(Of IDXGIFactory1)()
            Dim adapterIdx As UInteger = 0UI
            Dim adapter As IDXGIAdapter1 = Nothing
            While factory.EnumAdapters1(adapterIdx, adapter).Success
                Using adapter
                    Dim outputIdx As UInteger = 0UI
                    Dim output As IDXGIOutput = Nothing
                    While adapter.EnumOutputs(outputIdx, output).Success
                        Using output
                            If (adapterIndex < 0 AndAlso ordinal = outputIndex) OrElse
                               (adapterIndex = CInt(adapterIdx) AndAlso CInt(outputIdx) = outputIndex) Then
                                ' An explicit adapter needs DriverType.Unknown.
                                D3D11.D3D11CreateDevice(adapter.NativePointer, DriverType.Unknown, DeviceCreationFlags.BgraSupport,
                                                        FeatureLevels, device, context).CheckError()
                                Return output.QueryInterface(Of IDXGIOutput1)()
                            End If
                        End Using
                        ordinal += 1
                        outputIdx += 1UI
                    End While
                End Using
                adapterIdx += 1UI
            End While
        End Using
        Throw New ArgumentOutOfRangeException(NameOf(outputIndex), outputIndex,
            $"No DXGI output {outputIndex}{If(adapterIndex < 0, "", $" on adapter {adapterIndex}")} ({ordinal} output(s) found).")
    End Function

    ''' <summary>
    ''' Copies source through a staging texture (created or resized to match it) into bgraBytes,
    ''' which is (re)allocated when Nothing or smaller than width × height × 4.
    ''' </summary>
    Friend Shared Sub ReadBack(device As ID3D11Device, context As ID3D11DeviceContext, source As ID3D11Texture2D,
                               ByRef staging As ID3D11Texture2D, ByRef bgraBytes As Byte(), width As Integer, height As Integer)
        Dim desc As Texture2DDescription = source.Description
        If staging IsNot Nothing Then
            Dim sd As Texture2DDescription = staging.Description
            If sd.Width <> desc.Width OrElse sd.Height <> desc.Height OrElse sd.Format <> desc.Format Then
                staging.Dispose()
                staging = Nothing
            End If
        End If
        If staging Is Nothing Then
            staging = device.CreateTexture2D(New Texture2DDescription(desc.Format, desc.Width, desc.Height, 1, 1, BindFlags.None,
                                                                      ResourceUsage.Staging, CpuAccessFlags.Read, 1, 0, ResourceOptionFlags.None))
        End If
        context.CopyResource(staging, source)

        Dim stride As Integer = width * 4
        If bgraBytes Is Nothing OrElse bgraBytes.Length < stride * height Then bgraBytes = New Byte(stride * height - 1) {}
        Dim mapped As MappedSubresource = context.Map(staging, 0, MapMode.Read, Vortice.Direct3D11.MapFlags.None)
        Try
            Dim rowBytes As Integer = Math.Min(width, CInt(desc.Width)) * 4
            For y As Integer = 0 To Math.Min(height, CInt(desc.Height)) - 1
                Marshal.Copy(IntPtr.Add(mapped.DataPointer, y * CInt(mapped.RowPitch)), bgraBytes, y * stride, rowBytes)
            Next
        Finally
            context.Unmap(staging, 0)
        End Try
    End Sub

    Public Function GetNextFrame(ByRef bgraBytes As Byte(), Optional timeoutMs As UInteger = 0) As Boolean Implements IScreenCaptureBackend.GetNextFrame
        Dim info As OutduplFrameInfo
        Dim resource As IDXGIResource = Nothing
        Dim result As Result = _duplication.AcquireNextFrame(timeoutMs, info, resource)
        If result.Code = Vortice.DXGI.ResultCode.WaitTimeout.Code Then Return False
        result.CheckError()
        Try
            _lastMouseUpdateTime = info.LastMouseUpdateTime
            _lastPresentTime = info.LastPresentTime
            _lastTotalMetadataBufferSize = CInt(info.TotalMetadataBufferSize)
            _lastAccumulatedFrames = CInt(info.AccumulatedFrames)
            ' LastPresentTime 0: only the pointer moved or changed, the desktop image did not.
            If info.LastPresentTime = 0 Then Return False
            Using texture As ID3D11Texture2D = resource.QueryInterface(Of ID3D11Texture2D)()
                ReadBack(_device, _context, texture, _staging, bgraBytes, _width, _height)
            End Using
            Return True
        Finally
            resource?.Dispose()
            _duplication.ReleaseFrame()
        End Try
    End Function

    ''' <summary>Recreates the output duplication on the same device (new desktop, stale stream).</summary>
    Public Sub RebuildDuplication() Implements IScreenCaptureBackend.RebuildDuplication
        _duplication?.Dispose()
        _duplication = Nothing
        _duplication = _output.DuplicateOutput(_device)
        Dim mode As ModeDescription = _duplication.Description.ModeDescription
        _width = CInt(mode.Width)
        _height = CInt(mode.Height)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _staging?.Dispose() : _staging = Nothing
        _duplication?.Dispose() : _duplication = Nothing
        _output?.Dispose() : _output = Nothing
        _context?.Dispose() : _context = Nothing
        _device?.Dispose() : _device = Nothing
    End Sub
End Class
