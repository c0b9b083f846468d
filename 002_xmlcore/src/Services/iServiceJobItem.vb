' A job item that asynchronously turns JobData into a JobResponse.
Namespace Services
    Public Interface iServiceJobItem
        Function DoWork(ByVal JobData As JobData) As Task(Of JobResponse)
    End Interface

End Namespace
