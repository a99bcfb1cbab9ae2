''' <summary>
''' The caller's step before a request is sent: it may add to the data, and False stops the request.
''' </summary>
Public Delegate Function RenkeiDataDelegate(jigyoshoRenkeiData As Dictionary(Of String, String), userId As String) As Boolean
