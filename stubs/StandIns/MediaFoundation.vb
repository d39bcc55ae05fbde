' Stand-in for Vortice.MediaFoundation (the managed wrapper of Windows' Media Foundation), which no
' registry serves here. Only the members HwH264Encoder calls are declared. Media Foundation is
' Windows' media engine and is not rebuilt: MediaFactory.MFStartup calls mfplat.dll's MFStartup,
' and where that library cannot be loaded it throws a PlatformNotSupportedException saying Media
' Foundation is not available, so HwH264Encoder.TryCreate returns Nothing as on a machine without
' it. Every other member throws NotSupportedException.
Imports System.Runtime.InteropServices

Namespace Vortice.MediaFoundation

    Public NotInheritable Class MediaFactory
        Private Sub New()
        End Sub

        ' MF_SDK_VERSION (2) in the high word, MF_API_VERSION (0x70) in the low word.
        Private Const MF_VERSION As Integer = &H20070
        Private Const MFSTARTUP_FULL As Integer = 0

        <DllImport("mfplat.dll", EntryPoint:="MFStartup", ExactSpelling:=True)>
        Private Shared Function NativeMFStartup(version As Integer, flags As Integer) As Integer
        End Function

        <DllImport("mfplat.dll", EntryPoint:="MFShutdown", ExactSpelling:=True)>
        Private Shared Function NativeMFShutdown() As Integer
        End Function

        ''' <summary>Full startup; HwH264Encoder asks for no light version.</summary>
        Public Shared Sub MFStartup(useLightVersion As Boolean)
            Dim hr As Integer
            Try
                ' The useLightVersion argument is ignored here: this stub always asks for full
                ' startup, while Vortice passes the lite startup flag when the argument is True.
                hr = NativeMFStartup(MF_VERSION, MFSTARTUP_FULL)
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                ' Vortice lets a DllNotFoundException or EntryPointNotFoundException surface as it
                ' is, while this stub wraps it in a PlatformNotSupportedException.
                Throw New PlatformNotSupportedException("Media Foundation is not available on this machine (mfplat.dll could not be loaded).", ex)
            End Try
            Marshal.ThrowExceptionForHR(hr)
        End Sub

        Public Shared Sub MFShutdown()
            Marshal.ThrowExceptionForHR(NativeMFShutdown())
        End Sub

        Public Shared Sub MFTEnumEx(category As Guid, flags As UInteger, inputType As TRegisterTypeInfo?, outputType As TRegisterTypeInfo?, ByRef activates As IntPtr())
            Throw NotHere()
        End Sub

        Public Shared Function MFCreateTransformFromCLSID(category As Guid, activate As IntPtr) As IMFTransform
            Throw NotHere()
        End Function

        Public Shared Function MFCreateMediaType() As IMFMediaType
            Throw NotHere()
        End Function

        Public Shared Function MFCreateSample() As IMFSample
            Throw NotHere()
        End Function

        Public Shared Function MFCreateMemoryBuffer(maxLength As Integer) As IMFMediaBuffer
            Throw NotHere()
        End Function

        Friend Shared Function NotHere() As NotSupportedException
            Return New NotSupportedException("Media Foundation is not part of this stand-in.")
        End Function
    End Class

    Public Structure TRegisterTypeInfo
        Public GuidMajorType As Guid
        Public GuidSubtype As Guid
        Public Sub New(majorType As Guid, subtype As Guid)
            GuidMajorType = majorType
            GuidSubtype = subtype
        End Sub
    End Structure

    Public Structure OutputDataBuffer
        Public StreamID As Integer
        Public Sample As IMFSample
    End Structure

    Public Structure OutputStreamInfo
        Public Flags As Integer
        Public Size As Integer
    End Structure

    Public Enum ProcessOutputStatus
        None = 0
    End Enum

    Public Enum TMessageType
        NotifyBeginStreaming = &H10000000
        NotifyEndStreaming = &H10000001
        NotifyEndOfStream = &H10000002
        NotifyStartOfStream = &H10000003
    End Enum

    ''' <summary>An attribute store; media types, samples and activation objects are ones too.</summary>
    Public Class IMFAttributes
        Implements IDisposable

        Public Sub [Set](guidKey As Guid, value As Guid)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub [Set](guidKey As Guid, value As UInteger)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub [Set](guidKey As Guid, value As ULong)
            Throw MediaFactory.NotHere()
        End Sub

        Public Function GetGUID(guidKey As Guid) As Guid
            Throw MediaFactory.NotHere()
        End Function

        Public Function GetUInt32(guidKey As Guid) As UInteger
            Throw MediaFactory.NotHere()
        End Function

        Public Function GetString(guidKey As Guid) As String
            Throw MediaFactory.NotHere()
        End Function

        ''' <summary>
        ''' Dispose does nothing here, while the Vortice wrappers release their COM reference when
        ''' disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IMFMediaType
        Inherits IMFAttributes
        Private Sub New()
        End Sub
    End Class

    ''' <summary>An MFT activation object, as MFTEnumEx hands them out.</summary>
    Public Class IMFActivate
        Inherits IMFAttributes
        ''' <summary>
        ''' The pointer is ignored. Vortice wraps the given COM pointer, but this object holds
        ''' nothing.
        ''' </summary>
        Public Sub New(nativePtr As IntPtr)
        End Sub
    End Class

    Public Class IMFSample
        Inherits IMFAttributes
        Private Sub New()
        End Sub

        Public WriteOnly Property SampleTime As Long
            Set(value As Long)
                Throw MediaFactory.NotHere()
            End Set
        End Property

        Public WriteOnly Property SampleDuration As Long
            Set(value As Long)
                Throw MediaFactory.NotHere()
            End Set
        End Property

        Public Sub AddBuffer(buffer As IMFMediaBuffer)
            Throw MediaFactory.NotHere()
        End Sub

        Public Function ConvertToContiguousBuffer() As IMFMediaBuffer
            Throw MediaFactory.NotHere()
        End Function
    End Class

    Public Class IMFMediaBuffer
        Implements IDisposable

        Private Sub New()
        End Sub

        Public Sub Lock(ByRef buffer As IntPtr, ByRef maxLength As Integer, ByRef currentLength As Integer)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub Unlock()
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class IMFTransform
        Implements IDisposable

        Private Sub New()
        End Sub

        ''' <summary>The transform's COM pointer; HwH264Encoder asks it for ICodecAPI.</summary>
        Public ReadOnly Property NativePointer As IntPtr
            Get
                Throw MediaFactory.NotHere()
            End Get
        End Property

        Public ReadOnly Property Attributes As IMFAttributes
            Get
                Throw MediaFactory.NotHere()
            End Get
        End Property

        Public Function GetInputAvailableType(inputStreamID As Integer, typeIndex As Integer) As IMFMediaType
            Throw MediaFactory.NotHere()
        End Function

        Public Function GetOutputAvailableType(outputStreamID As Integer, typeIndex As Integer) As IMFMediaType
            Throw MediaFactory.NotHere()
        End Function

        Public Sub SetInputType(inputStreamID As Integer, type As IMFMediaType, flags As Integer)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub SetOutputType(outputStreamID As Integer, type As IMFMediaType, flags As Integer)
            Throw MediaFactory.NotHere()
        End Sub

        Public Function GetOutputStreamInfo(outputStreamID As Integer) As OutputStreamInfo
            Throw MediaFactory.NotHere()
        End Function

        Public Sub ProcessMessage(message As TMessageType, param As UIntPtr)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub ProcessInput(inputStreamID As Integer, sample As IMFSample, flags As Integer)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub ProcessOutput(flags As Integer, outputBufferCount As Integer, ByRef outputSamples As OutputDataBuffer, ByRef status As ProcessOutputStatus)
            Throw MediaFactory.NotHere()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
