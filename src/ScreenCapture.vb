' Captures the screen as a Bitmap through two interchangeable backends behind one abstract base: a
' Direct3D 11 desktop-duplication path bound to one monitor, and a GDI path that copies the screen
' device context with BitBlt. Each backend reads its width and height once in its constructor and
' reports them through GetDimensions. When construction fails, the capture handle is left unset,
' so CaptureImage returns Nothing instead of throwing. CaptureImage locks the instance, so
' concurrent captures on one object run one at a time.
Imports System.Diagnostics
Imports System.Threading
Imports OpenCvSharp
Imports System.Drawing
Imports System.Drawing.Imaging
Imports SIPSorceryMedia.Abstractions
Imports Windows.Win32 ' Access to CsWin32's PInvoke class
Imports Windows.Win32.Foundation ' Access to Win32 types

''' <summary>
''' GetDimensions returns the size recorded at construction, which stays 0×0 when a backend failed
''' to initialize.
''' </summary>
Public MustInherit Class ScreenCapture
    Public MustOverride Function GetDimensions() As (Width As Integer, Height As Integer)
    Public MustOverride Function CaptureImage() As Bitmap
End Class

Public Class ScreenCaptureD3D11
    Inherits ScreenCapture
    Dim _cap As DesktopDuplicator
    Dim width As Integer
    Dim height As Integer

    Public Overrides Function GetDimensions() As (Width As Integer, Height As Integer)
        Return (Width:=width, Height:=height)
    End Function

    ''' <summary>
    ''' When only selected screens are shared, the index is shifted up by one before use; for
    ''' example, 0 becomes 1.
    ''' </summary>
    Public Sub New(targetDisplay As Integer)
        Program.InternalLog("[Capture] D3D11 DesktopDuplicator: Entering constructor.")
		' targetDisplay is relative to the screens that are being shared 
		' (or primary screen if ALL screens are being shared)
		If Not (Program.shareAllScreens) Then targetDisplay = targetDisplay + 1
        Program.InternalLog("[Capture] D3D11 DesktopDuplicator: Attempting to create Direct3D 11 capture object for monitor " & targetDisplay & ".")

        Try
            Dim duplicator As New DesktopDuplicator(0, targetDisplay)
			Program.InternalLog("New desktop duplicator created with device " & Program.GetDeviceName(targetDisplay))
	        width = duplicator.ScreenWidth
	        height = duplicator.ScreenHeight
            Program.InternalLog("[Capture] D3D11 DesktopDuplicator: Successfully created capture object.")
	        ' _cap is assigned last, so any exception above leaves it Nothing and every later
	        ' CaptureImage returns Nothing.
	        _cap = duplicator
	    Catch ex As Exception
            Program.InternalLog("[Capture] D3D11 DesktopDuplicator: Failed to create Desktop Duplicator object: " & ex.Message)
		_cap = Nothing
        Finally
            Program.InternalLog("[Capture] D3D11 DesktopDuplicator: Leaving constructor.")
        End Try
	End Sub

	Public Overrides Function CaptureImage() As Bitmap
        SyncLock Me
            If Not _cap Is Nothing Then
                Try
                    ' Exceptions are logged and swallowed, falling through to Return Nothing, so
                    ' callers must handle a Nothing result.
                    Return _cap.Capture(100)
                Catch ex As Exception
                    Program.InternalLog("CaptureImage: Failed to capture using D3D11: " + ex.Message + "; " + ex.StackTrace)
                End Try
		    End If
		End SyncLock
		Return Nothing
	End Function
End Class

Public Class ScreenCaptureGDI
    Inherits ScreenCapture
    Dim width As Integer = 0
    Dim height As Integer = 0
    Dim _screenDc As HDC
    Public Overrides Function GetDimensions() As (Width As Integer, Height As Integer)
        Return (Width:=width, Height:=height)
    End Function

    Declare Function BitBlt Lib "gdi32.dll" (ByVal hDestDC As IntPtr,
            ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer,
            ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer,
            ByVal ySrc As Integer, ByVal dwRop As Integer) As Boolean

    Public Sub New()
        Program.InternalLog("[Capture] GDI: Entering constructor.")
        Program.InternalLog("[Capture] GDI: Getting device context...")
        _screenDc = PInvoke.GetDC(Nothing) 'Get the HWND of your screen/window. Nothing is just the full desktop.
        ' On failure, width and height stay 0 and CaptureImage returns Nothing.
        If _screenDc.IsNull Then
            Program.InternalLog("[Capture] GDI: GetDC() failed: Unable to get a device context to the primary screen.")
            Exit Sub
        End If
        width = PInvoke.GetDeviceCaps(_screenDc, 8) 'HORZRES
        height = PInvoke.GetDeviceCaps(_screenDc, 10) 'VERTRES
        Program.InternalLog("[Capture] GDI: Leaving constructor.")
    End Sub

    Public Overrides Function CaptureImage() As Bitmap
        SyncLock Me
            If Not _screenDc.IsNull Then
                ' The bitmap size comes from the constructor, so a later resolution change is not
                ' reflected here.
                Dim image As New System.Drawing.Bitmap(width, height, PixelFormat.Format32bppRgb)
                Dim dest As Graphics = Graphics.FromImage(image)
                Dim hdcDest As IntPtr = dest.GetHdc()

                ' &HCC0020 is the SRCCOPY raster operation, copying width×height pixels from the
                ' screen origin into the bitmap.
                BitBlt(hdcDest, 0, 0, width, height, _screenDc.Value, 0, 0, &HCC0020)

                ' The HDC must be released before the Graphics is disposed; the caller owns the
                ' returned Bitmap.
                dest.ReleaseHdc(hdcDest)
                dest.Dispose()
                Return image
            End If
        End SyncLock
        Return Nothing
    End Function
End Class
