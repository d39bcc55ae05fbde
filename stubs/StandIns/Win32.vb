' Stand-in for the code that Microsoft.Windows.CsWin32 generates (Windows.Win32.PInvoke and its
' handle structures), which no registry serves here. Only what ScreenCapture calls is declared:
' GetDC and GetDeviceCaps as the plain user32/gdi32 DllImports CsWin32 would write. Where those
' libraries are missing the calls throw DllNotFoundException, as any Windows API does.
Imports System.Runtime.InteropServices
Imports Windows.Win32.Foundation
Imports Windows.Win32.Graphics.Gdi

Namespace Windows.Win32.Foundation

    ''' <summary>A window handle; the default (zero) one stands for the whole screen in GetDC.</summary>
    Public Structure HWND
        Public ReadOnly Value As IntPtr
    End Structure

    ''' <summary>A device context handle.</summary>
    Public Structure HDC
        Public ReadOnly Value As IntPtr

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Value = IntPtr.Zero
            End Get
        End Property
    End Structure

End Namespace

Namespace Windows.Win32.Graphics.Gdi

    Public Enum GET_DEVICE_CAPS_INDEX
        HORZRES = 8
        VERTRES = 10
    End Enum

End Namespace

Namespace Windows.Win32

    Partial Public NotInheritable Class PInvoke
        Private Sub New()
        End Sub

        <DllImport("USER32.dll", ExactSpelling:=True)>
        Public Shared Function GetDC(hWnd As HWND) As HDC
        End Function

        <DllImport("GDI32.dll", ExactSpelling:=True)>
        Public Shared Function GetDeviceCaps(hdc As HDC, index As GET_DEVICE_CAPS_INDEX) As Integer
        End Function
    End Class

End Namespace
