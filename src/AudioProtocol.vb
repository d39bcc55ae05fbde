Public Module AudioProtocol
    Public Const SampleRate As Integer = 16000
    Public Const BitsPerSample As Integer = 16
    Public Const Channels As Integer = 1
    ''' <summary>
    ''' At these settings, 100 ms is 1600 samples, 3200 bytes.
    ''' </summary>
    Public Const BufferMs As Integer = 100
End Module
