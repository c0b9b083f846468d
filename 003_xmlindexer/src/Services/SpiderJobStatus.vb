' Spider job status codes, from NotIndexed at -1 through Rated at 3000, with Errored at 999.
Namespace Services

    Public Enum SpiderJobStatus
        NotIndexed = -1
        Pending = 0
        Queued = 1
        Processing = 2
        Complete = 200
        CompleteReminded = 210
        Downloaded = 1000
        RatingReminded = 2000
        Rated = 3000
        Errored = 999
    End Enum

End Namespace
