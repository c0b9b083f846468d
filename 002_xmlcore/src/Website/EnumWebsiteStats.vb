' Website stats levels, from NewUser (0) up to High (100).
Namespace Website
    Public Enum EnumWebsiteStats
        High = 100
        Regular = 50
        Returning = 10
        NewUser = 0
    End Enum

End Namespace
