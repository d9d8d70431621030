''' <summary>
''' Declares the eight-Short SYSTEMTIME layout and imports SetLocalTime from coredll.dll, which sets
''' the device's local clock from that structure.
''' </summary>
Module SetTime
    Structure SYSTEMTIME
        Public year As Short
        Public month As Short
        Public dayOfWeek As Short
        Public day As Short
        Public hour As Short
        Public minute As Short
        Public second As Short
        Public milliseconds As Short
    End Structure

    Declare Function SetLocalTime Lib "coredll.dll" (ByRef time As SYSTEMTIME) As Boolean
End Module
