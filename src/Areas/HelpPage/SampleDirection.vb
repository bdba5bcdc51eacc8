Namespace Areas.HelpPage
    ''' <summary>
    ''' Indicates whether the sample is for a request or a response
    ''' </summary>
    Public Enum SampleDirection
        ''' <summary>
        ''' Request is explicitly zero, so it is the default value of an uninitialised
        ''' SampleDirection.
        ''' </summary>
        Request = 0
        Response
    End Enum
End Namespace
