Namespace Global.MPLicense
    ''' <summary>The Google settings of the host program's configuration file.</summary>
    Public Class Config
        ''' <summary>
        ''' The values are distinct powers of two, so any set of them combines into one Integer:
        ''' Notes plus PhoneNumber is 1 + 4 = 5.
        ''' </summary>
        <Flags> Public Enum GoogleSyncIncludes
            Notes = 1
            Items = 2
            PhoneNumber = 4
            ValidEmail = 8
            ReferralDisplay = 16
        End Enum

        ''' <summary>
        ''' Each getter reads one appSettings key of the host's configuration file and gives Nothing
        ''' when that key is absent.
        ''' </summary>
        Public Shared Function getGoogleClientID() As String
            Return Configuration.ConfigurationManager.AppSettings("GoogleClientID")
        End Function
        Public Shared Function getGoogleClientSecret() As String
            Return Configuration.ConfigurationManager.AppSettings("GoogleClientSecret")
        End Function
        Public Shared Function getGoogleRedirectURI() As String
            Return Configuration.ConfigurationManager.AppSettings("GoogleRedirectURI")
        End Function
    End Class
End Namespace
