''' <summary>
''' Abstract interface for screen capture backends.
''' Both DXGI and GDI implement this, so AgentService can switch between them transparently.
''' </summary>
Public Interface IScreenCaptureBackend
    Inherits IDisposable

    ReadOnly Property Width As Integer
    ReadOnly Property Height As Integer
    ReadOnly Property LastMouseUpdateTime As Long
    ReadOnly Property LastPresentTime As Long
    ReadOnly Property LastTotalMetadataBufferSize As Integer
    ReadOnly Property LastAccumulatedFrames As Integer

    ''' <summary>
    ''' Captures a frame into bgraBytes. Handles texture-to-CPU readback.
    ''' For DXGI: calls AcquireNextFrame, maps, copies to bgraBytes, unmaps, releases.
    ''' For GDI: performs Bitmap.CopyFromScreen directly into bgraBytes.
    ''' </summary>
    ''' <returns>True if fresh pixel data is in bgraBytes. False if no frame available.</returns>
    Function GetNextFrame(ByRef bgraBytes As Byte(), Optional timeoutMs As UInt32 = 0) As Boolean

    ''' <summary> Rebuild/recreate the capture session. Used during desktop transitions. </summary>
    Sub RebuildDuplication()
End Interface
