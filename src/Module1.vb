''' <summary>
''' Exposes the kernel32 Sleep call, pausing the calling thread for milliseconds.
''' </summary>
Module Module1

    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

End Module
