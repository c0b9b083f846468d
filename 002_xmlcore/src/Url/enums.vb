' Holds the URL enumerations for editable field names, search type, search sort order, a three-way
' boolean search filter and URL kinds.
Namespace Url

    Public Enum EnumFieldName
        exclude = 1
        manualdate = 2
        datemodified = 3
        frequency = 4
        priority = 5
        manualmeta = 6

        PageTitle = 7
        PageDescription = 8
        PageAuthor = 9
        GeoLocation =10
        License = 11
    End Enum


    Public Enum EnumSearchType
        Page = 1
        Image = 2

        [Error] = 500
    End Enum

    Public Enum EnumSearchSortOrder
        Url = 1
        Title = 2
        Datemodified = 3
        DateAdded = 4
    End Enum
    Public Enum EnumSearchBoolean
        ''' <summary>
        ''' Zero means AnyValue, which is why False is 9 rather than 0.
        ''' </summary>
        AnyValue = 0
        [True] = 1
        [False] = 9
    End Enum

    Public Enum UrlTypeId
        Page = 1
        Image = 2
        ExternalPage = 3
        ''' <summary>
        ''' HTML has the same value as Page (1), so the two cannot be told apart once converted to a
        ''' number.
        ''' </summary>
        HTML = 1
    End Enum

End Namespace
