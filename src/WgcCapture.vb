Imports System.Runtime.InteropServices
Imports SharpGen.Runtime
Imports Vortice.Direct3D11
Imports Vortice.DXGI
Imports Windows.Graphics.Capture
Imports Windows.Graphics.DirectX
Imports WinRT

''' <summary>
''' Windows.Graphics.Capture of the monitor behind DXGI output outputIndex (the same ordinal
''' DxgiCapture takes). Frames come from a free-threaded frame pool on a D3D11 device of that
''' output's adapter and are copied into the caller's BGRA buffer. WGC reports no pointer or
''' metadata information: LastMouseUpdateTime and LastTotalMetadataBufferSize stay 0.
''' </summary>
Public Class WgcCapture
    Implements IScreenCaptureBackend

    <ComImport, Guid("3628E81B-3CAC-4C60-B7F4-23CE0E0C3356"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IGraphicsCaptureItemInterop
        Function CreateForWindow(window As IntPtr, ByRef riid As Guid) As IntPtr
        Function CreateForMonitor(monitor As IntPtr, ByRef riid As Guid) As IntPtr
    End Interface

    ' Windows.Graphics.Capture.IGraphicsCaptureItem
    Private Shared ReadOnly IID_IGraphicsCaptureItem As New Guid("79C3F95B-31F7-4EC2-A464-632EF5D30760")

    <DllImport("d3d11.dll", ExactSpelling:=True)>
    Private Shared Function CreateDirect3D11DeviceFromDXGIDevice(dxgiDevice As IntPtr, ByRef graphicsDevice As IntPtr) As Integer
    End Function

    Private _device As ID3D11Device
    Private _context As ID3D11DeviceContext
    Private _staging As ID3D11Texture2D
    Private _winrtDevice As Windows.Graphics.DirectX.Direct3D11.IDirect3DDevice
    Private _item As GraphicsCaptureItem
    Private _framePool As Direct3D11CaptureFramePool
    Private _session As GraphicsCaptureSession
    Private ReadOnly _frameArrived As New AutoResetEvent(False)

    Public Sub New(outputIndex As Integer)
        Try
            Using output As IDXGIOutput1 = DxgiCapture.OpenOutput(-1, outputIndex, _device, _context)
                Dim interop As IGraphicsCaptureItemInterop = GraphicsCaptureItem.As(Of IGraphicsCaptureItemInterop)()
                Dim itemPtr As IntPtr = interop.CreateForMonitor(output.Description.Monitor, IID_IGraphicsCaptureItem)
                Try
                    _item = GraphicsCaptureItem.FromAbi(itemPtr)
                Finally
                    Marshal.Release(itemPtr)
                End Try
            End Using
            Using dxgiDevice As IDXGIDevice = _device.QueryInterface(Of IDXGIDevice)()
                Dim devicePtr As IntPtr = IntPtr.Zero
                Marshal.ThrowExceptionForHR(CreateDirect3D11DeviceFromDXGIDevice(dxgiDevice.NativePointer, devicePtr))
                Try
                    _winrtDevice = MarshalInterface(Of Windows.Graphics.DirectX.Direct3D11.IDirect3DDevice).FromAbi(devicePtr)
                Finally
                    Marshal.Release(devicePtr)
                End Try
            End Using
            _width = _item.Size.Width
            _height = _item.Size.Height
            RebuildDuplication()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public ReadOnly Property Width As Integer Implements IScreenCaptureBackend.Width
    Public ReadOnly Property Height As Integer Implements IScreenCaptureBackend.Height
    Public ReadOnly Property LastMouseUpdateTime As Long Implements IScreenCaptureBackend.LastMouseUpdateTime

    ''' <summary>SystemRelativeTime of the last frame, in 100-ns ticks.</summary>
    Public ReadOnly Property LastPresentTime As Long Implements IScreenCaptureBackend.LastPresentTime
    Public ReadOnly Property LastTotalMetadataBufferSize As Integer Implements IScreenCaptureBackend.LastTotalMetadataBufferSize
    Public ReadOnly Property LastAccumulatedFrames As Integer Implements IScreenCaptureBackend.LastAccumulatedFrames

    Public Function GetNextFrame(ByRef bgraBytes As Byte(), Optional timeoutMs As UInteger = 0) As Boolean Implements IScreenCaptureBackend.GetNextFrame
        Dim frame As Direct3D11CaptureFrame = _framePool.TryGetNextFrame()
        If frame Is Nothing AndAlso timeoutMs > 0 AndAlso _frameArrived.WaitOne(CInt(Math.Min(timeoutMs, Integer.MaxValue))) Then
            frame = _framePool.TryGetNextFrame()
        End If
        If frame Is Nothing Then Return False
        Using frame
            _lastPresentTime = frame.SystemRelativeTime.Ticks
            _lastAccumulatedFrames = 1
            ' The wrapper takes over the reference FromManaged returned and releases it on Dispose.
            Dim surfacePtr As IntPtr = MarshalInterface(Of Windows.Graphics.DirectX.Direct3D11.IDirect3DSurface).FromManaged(frame.Surface)
            Using access As IDirect3DDxgiInterfaceAccess = ComObject.As(Of IDirect3DDxgiInterfaceAccess)(surfacePtr),
                  texture As ID3D11Texture2D = access.GetInterface(Of ID3D11Texture2D)()
                DxgiCapture.ReadBack(_device, _context, texture, _staging, bgraBytes, _width, _height)
            End Using
        End Using
        Return True
    End Function

    ''' <summary>Recreates the frame pool and the capture session for the same monitor.</summary>
    Public Sub RebuildDuplication() Implements IScreenCaptureBackend.RebuildDuplication
        _session?.Dispose() : _session = Nothing
        _framePool?.Dispose() : _framePool = Nothing
        _framePool = Direct3D11CaptureFramePool.CreateFreeThreaded(_winrtDevice, DirectXPixelFormat.B8G8R8A8UIntNormalized, 2, _item.Size)
        AddHandler _framePool.FrameArrived, Sub(pool, args) _frameArrived.Set()
        _session = _framePool.CreateCaptureSession(_item)
        _session.StartCapture()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _session?.Dispose() : _session = Nothing
        _framePool?.Dispose() : _framePool = Nothing
        TryCast(_winrtDevice, IDisposable)?.Dispose() : _winrtDevice = Nothing
        _item = Nothing
        _staging?.Dispose() : _staging = Nothing
        _context?.Dispose() : _context = Nothing
        _device?.Dispose() : _device = Nothing
    End Sub
End Class
