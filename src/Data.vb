Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo

Namespace Global.myPractice.Data
    ''' <summary>
    ''' Each row is one user, keyed by UserID, holding that user's Google credentials, calendar ID
    ''' and sync settings.
    ''' </summary>
    Public Class Users
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property UserID As Integer
        Public Property UserFirstLastName As String
        Public Property GoogleLogin As String
        Public Property UnEncryptedGooglePW As String                       'Access code given by Google's consent page
        Public Property GoogleToken As String                               'Google token as JSON (DatabaseDataStore)
        Public Property GCalId As String
        Public Property GoogleSyncEnabled As Boolean
        Public Property LastGoogleSyncTime As DateTime
        Public Property LastGoogleEventTime As DateTime
        Public Property GSyncDaysPrev As Integer
        Public Property GSyncDaysFwd As Integer
        Public Property DefaultA4Printer As String                          'MPLicense.Config.GoogleSyncIncludes flags
    End Class

    Public Class Clients
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property ClientGUID As Guid
        Public Property ClientFirstLastName As String
        Public Property PhoneNumbers As String
    End Class

    Public Class Items
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property ItemGUID As Guid
        Public Property ItemDescription As String
    End Class

    Public Class Referrals
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property ReferralGUID As Guid
        Public Property ReferredBy As String
    End Class

    Public Class Locations
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property LabelID As Integer
        Public Property Location As String
    End Class

    Public Class Appointments
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property AppointmentGUID As Guid
        Public Property TypeID As Integer
        Public Property PractitionerID As Integer
        Public Property AppointmentDate As DateTime
        Public Property AppointmentStartTime As DateTime
        Public Property AppointmentEndTime As DateTime
        Public Property AppointmentLastUpdated As DateTime
        Public Property AppointmentCancelled As Boolean
        ''' <summary>
        ''' Holds the Clients object itself rather than its key.
        ''' </summary>
        Public Property Client As Clients
        Public Property LabelID As Integer?                                 'Locations key
        Public Property AppointmentNotes As String
        ''' <summary>
        ''' Holds the Items object itself, not a Guid, despite its name; AppointmentReferralGUID
        ''' below likewise holds a Referrals object.
        ''' </summary>
        Public Property AppointmentItemGUID As Items
        Public Property AppointmentReferralGUID As Referrals
    End Class

    Public Class Email
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        <Key> Public Property EmailGUID As Guid
        Public Property Client As Clients
        Public Property EmailAddress As String
        Public Property PrimaryEmail As Boolean

        ''' <summary>
        ''' Shared criteria operands: writing Email.Fields.Client = someClient gives a
        ''' BinaryOperator that selects the Email rows of that client.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass
        Public Class FieldsClass
            Public ReadOnly Property Client As New OperandProperty("Client")
        End Class
    End Class

    ''' <summary>Maps an appointment to the Google Calendar event it was sent as.</summary>
    Public Class GEvent
        Inherits XPLiteObject
        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub
        ''' <summary>
        ''' The key is the appointment's GUID, so each appointment maps to at most one Google event
        ''' ID.
        ''' </summary>
        <Key> Public Property AppointmentGUID As Guid
        Public Property GEventID As String
    End Class

    ''' <summary>One line about an appointment's referral: who referred, and which visit of that referral it is.</summary>
    Public Class ReferralInfo
        ''' <summary>
        ''' Starts empty and stays empty when no referral is given, so appending it then adds
        ''' nothing.
        ''' </summary>
        Public ReadOnly Property ReferralInfoString As String = ""

        Public Sub New(referral As Referrals, appointmentGuid As Guid)
            If referral Is Nothing Then Exit Sub
            ' Loads every appointment that points at this referral, through the session the
            ' referral came from.
            Dim visits = New XPCollection(Of Appointments)(referral.Session, New BinaryOperator("AppointmentReferralGUID", referral))
            Dim appt = visits.Find(Function(a) a.AppointmentGUID = appointmentGuid)
            ' The visit number is how many of those appointments start no later than this one.
            ' With three referral appointments, the middle one by start time is visit 2, and two
            ' appointments with the same start time get the same number.
            Dim visit = visits.Where(Function(a) a.AppointmentStartTime <= appt.AppointmentStartTime).Count()
            ' Ends with vbCrLf so that other text can follow on the next line.
            ReferralInfoString = $"Referral: {referral.ReferredBy} - visit {visit}{vbCrLf}"
        End Sub
    End Class
End Namespace
