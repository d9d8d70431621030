''' <summary>
''' Declares one read-only String property, Result, through which implementers expose a value.
''' </summary>
Public Interface ISelector
    ReadOnly Property Result As String

End Interface
