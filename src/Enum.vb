Namespace [Enum]

    ''' <summary>
    ''' Outcome of a submission through the signing tool.
    ''' </summary>
    Public Enum Result
        Success
        Cancel
        FormError
        [Error]
    End Enum
End Namespace
