''' <summary>
''' Holds the numeric codes for job types, the outcomes of a new job request and spider job
''' statuses.
''' </summary>
Public Enum JobType
    [Sitemap] = 100
    [Ping] = 300
    [Diagnostic] = 400

End Enum

Public Enum NewJobRequest
    [Accepted] = 100
    [AlreadyProcessing] = 200
    [OverQuota] = 300
    [Error] = 999
End Enum
Public Enum SpiderJobStatus
    ''' <summary>
    ''' Pending, Queued and Processing follow implicitly as 0, 1 and 2.
    ''' </summary>
    NotIndexed = -1
    Pending
    Queued
    Processing
    [Complete] = 200
    [CompleteReminded] = 210
    [Downloaded] = 1000

    [RatingReminded] = 2000
    [Rated] = 3000

    [Errored] = 999
End Enum
