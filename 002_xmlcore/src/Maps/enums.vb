' Holds the options for including images and for choosing a modified date; several members are
' aliases of one value, such as DoNotIndex, None and DoNotInclude, which all equal 0.
Namespace Maps
Public Enum EnumImagesInclude
    DoNotInclude = 0
    AltTag = 1
    TitleTag = 2
    TitleOrAltTag = 3
    TitleAndAltTag = 4
    AllImages = 5
    DoNotIndex = 0
    None = 0
End Enum
Public Enum EnumModifiedDate
    NoDate = 0
    ServerDate = 1
    TodaysDate = 2
    CustomDate = 3
    LastMod = 3
    ModifiedDate = 1
    TodylsDdate = 2
End Enum

End Namespace
