' Numbered stages of indexing, from Queued at 1 to Done at 5.
Namespace Indexer

    Public Enum EnumIndexingStage
        Queued = 1
        Initialising = 2
        ProcessingUrl = 3
        WritingMaps = 4
        Done = 5
    End Enum

End Namespace
