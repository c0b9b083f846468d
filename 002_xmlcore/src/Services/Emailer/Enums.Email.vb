' Email type codes, with NoEmail set to -999, apart from the positive codes.
Namespace Services.Emailer
    Public Enum EnumEmailType
        SitemapReadyFree = 10

        
        ReminderDownload = 40
        ReminderRating = 50

        NoEmail = -999
    End Enum
End Namespace
