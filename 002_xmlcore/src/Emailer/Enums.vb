' Holds the numeric codes for email confirmation state, the sending method, the newsletter signup
' source and the newsletter subscription state; each value is given explicitly, so reordering
' members does not change it.
Namespace Emailer
    Public Enum EmailStatus
        Unconfirmed = 0
        ConfirmedAuto = 10
        ConfirmedManual = 11
        Bounced = 900
        BouncedDNS = 999

    End Enum
    Public Enum SendWith
        [SMTP] = 0
        [SendGrid] = 1
    End Enum

    ''' <summary>
    ''' Values are not listed in order, so XmlWordPress (301) sits before WebFormOnline (102).
    ''' </summary>
    Public Enum enumNewsletterSource
        [Invite] = 50
        XmlOnline = 101
        XmlWindows = 201

        XmlWordPress = 301

        WebFormOnline = 102
        WebFormWindows = 202


        GMapperError = 203
        ReviewSubmission = 204
    End Enum
   
    Public Enum enumNewsletterStatus
        notSet = 0
        pendingConfirmation = 20
        Subscribed = 100
        unsubscribed = 999
    End Enum

	
End Namespace
