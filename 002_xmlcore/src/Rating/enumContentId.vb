' Numeric content identifiers 1 through 3 in the Rating namespace.
Namespace Rating
    Public Enum enumContentId
        Online = 1
        Wordress = 2
        GMapper = 3
    End Enum

End Namespace
