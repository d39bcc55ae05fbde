Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Desktop Duplication of output number `outputIndex` (0-based) of adapter number `adapterIndex`, one
''' Bitmap per new frame, for ScreenCaptureD3D11. The D3D11 work is DxgiCapture's.
''' </summary>
Public Class DesktopDuplicator
    Private ReadOnly _capture As DxgiCapture
    Private _bgra As Byte()

    Public Sub New(adapterIndex As Integer, outputIndex As Integer)
        _capture = New DxgiCapture(adapterIndex, outputIndex)
    End Sub

    Public ReadOnly Property ScreenWidth As Integer
        Get
            Return _capture.Width
        End Get
    End Property

    Public ReadOnly Property ScreenHeight As Integer
        Get
            Return _capture.Height
        End Get
    End Property

    ''' <summary>The next desktop image, or Nothing when none arrived within timeoutMs.</summary>
    Public Function Capture(timeoutMs As Integer) As Bitmap
        If Not _capture.GetNextFrame(_bgra, CUInt(Math.Max(0, timeoutMs))) Then Return Nothing
        Dim w As Integer = _capture.Width
        Dim h As Integer = _capture.Height
        Dim image As New Bitmap(w, h, PixelFormat.Format32bppRgb)
        Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb)
        Try
            For y As Integer = 0 To h - 1
                Marshal.Copy(_bgra, y * w * 4, IntPtr.Add(data.Scan0, y * data.Stride), w * 4)
            Next
        Finally
            image.UnlockBits(data)
        End Try
        Return image
    End Function
End Class
