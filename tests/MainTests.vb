Imports System.Configuration
Imports System.Threading
Imports System.Windows.Forms
Imports DevExpress.Xpo
Imports Google.Apis.Auth.OAuth2.Responses
Imports Google.Apis.Calendar.v3.Data
Imports MPGCal
Imports myPractice.Data
Imports myPractice.MPPresenter
Imports Newtonsoft.Json.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Plays the practice program's part: its view, and its rows made through the data layer.</summary>
Public Class View
    Implements IGCal
    ''' <summary>
    ''' Holds every message passed to UpdateUI, in order of arrival; tests read the last one, or
    ''' poll it while a sync they started is still running.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Starts unsignalled and is set when the program reports that a sync is no longer in progress;
    ''' Run resets it before each job, so a signal left from an earlier job cannot end the next wait
    ''' early.
    ''' </summary>
    Public ReadOnly Finished As New ManualResetEvent(False)

    Public Sub UpdateUI(message As String) Implements IGCal.UpdateUI
        Messages.Add(message)
    End Sub
    ''' <summary>
    ''' Only the change to not-in-progress matters, and a True call is ignored, so a job that never
    ''' reports False leaves Run waiting until its timeout fails the test.
    ''' </summary>
    Public Sub SetGoogleSyncInProgress(inProgress As Boolean) Implements IGCal.SetGoogleSyncInProgress
        If Not inProgress Then Finished.Set()
    End Sub

    ''' <summary>
    ''' Starts a job and blocks for up to 60000 ms, one minute, for the end-of-sync signal; the
    ''' signal may come before job() returns or from another thread afterwards, and either way
    ''' WaitOne sees it because the reset happens first.
    ''' </summary>
    Public Sub Run(job As Action)
        Finished.Reset()
        job()
        Assert.True(Finished.WaitOne(60000), "the job did not end")
    End Sub
End Class

Public Module Practice
    Public Const Calendar As String = "tests@example.com"
    ''' <summary>
    ''' Random.Next(1, 100000) gives 1 to 99999, so ids start between 100 and 9,999,900 in steps of
    ''' 100, which makes it unlikely that ids from separate runs against the same database collide.
    ''' </summary>
    Private _lastUser As Integer = New Random().Next(1, 100000) * 100

    ''' <summary>
    ''' Commits a Users row with the next id and a sync window of 14 days back and 60 forward, which
    ''' the ProcessCal test probes at -14, -15 and 61 days; the code goes in UnEncryptedGooglePW and
    ''' includes is stored as text in DefaultA4Printer.
    ''' </summary>
    Public Function NewUser(Optional includes As Integer = 0, Optional enabled As Boolean = True, Optional calendarId As String = Calendar,
                            Optional code As String = "code-from-consent-page") As Integer
        ' Incremented before use, so the returned id is the row just written; the shared counter
        ' relies on the assembly attribute that turns off parallel tests.
        _lastUser += 1
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim user As New Users(uow) With {.UserID = _lastUser, .UserFirstLastName = "Ann Lee", .GoogleLogin = $"user{_lastUser}@example.com",
                .UnEncryptedGooglePW = code, .GCalId = calendarId, .GoogleSyncEnabled = enabled, .GSyncDaysPrev = 14, .GSyncDaysFwd = 60,
                .DefaultA4Printer = includes.ToString()}
            uow.CommitChanges()
        End Using
        Return _lastUser
    End Function

    ''' <summary>Main for a user, holding a token as after the user gave access.</summary>
    Public Function Connect(userId As Integer, view As View) As Main
        ' Exchanging the stored code gives the instance a token, so its Service can call the
        ' calendar straight away.
        Dim gcal As New Main(userId, view, False)
        gcal.GetTokenFromAccessCode()
        Return gcal
    End Function

    ''' <summary>
    ''' Builds, without committing, an appointment at 9:00 on today plus daysAhead, 30 minutes long,
    ''' last updated now, with empty notes and a new client whose name holds a fresh GUID; for
    ''' example daysAhead -14 starts at 9:00 fourteen days ago, and the unique name lets tests find
    ''' its event by Summary.
    ''' </summary>
    Public Function NewAppointment(uow As UnitOfWork, userId As Integer, daysAhead As Integer) As Appointments
        Dim start = Today.AddDays(daysAhead).AddHours(9)
        Return New Appointments(uow) With {.AppointmentGUID = Guid.NewGuid(), .PractitionerID = userId, .AppointmentDate = start.Date,
            .AppointmentStartTime = start, .AppointmentEndTime = start.AddMinutes(30), .AppointmentLastUpdated = Now, .AppointmentNotes = "",
            .Client = New Clients(uow) With {.ClientGUID = Guid.NewGuid(), .ClientFirstLastName = "Client " & Guid.NewGuid().ToString("N")}}
    End Function

    ''' <summary>
    ''' Uses a fresh unit of work so it sees only committed rows, and returns Nothing when the
    ''' appointment has no GEvent row, either because it was never sent or because the row was
    ''' removed.
    ''' </summary>
    Public Function GEventId(appointment As Appointments) As String
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Return uow.GetObjectByKey(Of GEvent)(appointment.AppointmentGUID)?.GEventID
        End Using
    End Function

    Public Function EventOf(gcal As Main, appointment As Appointments) As [Event]
        Return gcal.Service.Events.Get(Calendar, GEventId(appointment)).Execute()
    End Function

    ''' <summary>
    ''' Always makes at least one request, then follows NextPageToken until it comes back Nothing,
    ''' so events beyond the first page are included.
    ''' </summary>
    Public Function AllEvents(gcal As Main) As List(Of [Event])
        Dim request As New Google.Apis.Calendar.v3.EventsResource.ListRequest(gcal.Service, Calendar)
        Dim result As New List(Of [Event])
        Do
            Dim page = request.Execute()
            result.AddRange(page.Items)
            request.PageToken = page.NextPageToken
        Loop While request.PageToken IsNot Nothing
        Return result
    End Function
End Module

Public Class MainTests
    ''' <summary>
    ''' Runs once, before the first test builds MainTests, so every unit of work in the helpers and
    ''' tests uses the database named "MPGCal" in the config file.
    ''' </summary>
    Shared Sub New()
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(ConfigurationManager.ConnectionStrings("MPGCal").ConnectionString)
    End Sub

    <Fact>
    Sub RequestAccessCode_ShowsTheConsentPageOfTheClientId()
        ' The desktop folder is created first because the assertions below read gcallog.txt from
        ' it.
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        IO.Directory.CreateDirectory(desktop)
        Dim gcal As New Main(NewUser(), New View(), True), shown As String = Nothing
        ' A Windows Forms timer ticks only while a message loop runs, so this one fires while
        ' RequestAccessCode shows its form; it stops itself so it acts once, records the first
        ' open form's type name and closes that form so the call can return.
        Dim closer As New Windows.Forms.Timer With {.Interval = 500, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    closer.Stop()
                                    shown = Application.OpenForms(0).GetType().Name
                                    Application.OpenForms(0).Close()
                                End Sub
        gcal.RequestAccessCode()
        Assert.Equal("MPBrowser", shown)
        ' The last log line must carry the consent URL with the client id, the out-of-band
        ' redirect and the URL-encoded calendar scope.
        Dim logged = IO.File.ReadAllLines(IO.Path.Combine(desktop, "gcallog.txt")).Last()
        Assert.Contains("https://accounts.google.com/o/oauth2/v2/auth?", logged)
        Assert.Contains("client_id=test-client-id.apps.googleusercontent.com&redirect_uri=urn:ietf:wg:oauth:2.0:oob&scope=https:%2F%2Fwww.googleapis.com%2Fauth%2Fcalendar", logged)
    End Sub

    <Fact>
    Sub GetTokenFromAccessCode_StoresTheTokenInTheUsersRow_AndGivesFalseWithoutACode()
        Dim userId = NewUser()
        Dim token = JObject.Parse(New Main(userId, New View(), False).GetTokenFromAccessCode())
        Assert.StartsWith("at-", token("access_token").ToString())
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Assert.Equal(token("refresh_token"), JObject.Parse(uow.GetObjectByKey(Of Users)(userId).GoogleToken)("refresh_token"))
        End Using
        ' A user with an empty code gets the string "False" back rather than a token or an
        ' exception.
        Assert.Equal("False", New Main(NewUser(code:=""), New View(), False).GetTokenFromAccessCode())
    End Sub

    <Fact>
    Sub GCalExists_OnlyForACalendarOfTheAccount()
        Assert.True(Connect(NewUser(), New View()).GCalExists())
        Assert.False(Connect(NewUser(calendarId:="someone.else@example.com"), New View()).GCalExists())
    End Sub

    <Fact>
    Sub ProcessCal_SendsOnlyThePractitionersChangedAppointmentsInTheWindow_ThenUpdatesThem()
        Dim userId = NewUser(), view As New View(), gcal = Connect(userId, view)
        Dim taken As Appointments, others As New List(Of Appointments)
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            taken = NewAppointment(uow, userId, -14)
            others.Add(NewAppointment(uow, userId, 61))
            others.Add(NewAppointment(uow, userId, -15))
            others.Add(NewAppointment(uow, userId + 1, 1))
            others.Add(NewAppointment(uow, userId, 1))
            others.Last().TypeID = 1
            uow.CommitChanges()
        End Using
        view.Run(Sub() gcal.ProcessCal(False))
        Dim sent = EventOf(gcal, taken)
        Assert.Equal(taken.Client.ClientFirstLastName, sent.Summary)
        ' Empty notes give an empty description, because this user includes nothing.
        Assert.Equal("", sent.Description)
        Assert.All(others, Sub(a) Assert.Null(GEventId(a)))
        ' "Google update completed" is 23 characters, so only the start of the last message is
        ' compared; a shorter message would make Substring throw.
        Assert.Equal("Google update completed", view.Messages.Last().Substring(0, 23))

        Dim unchanged As Appointments
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            unchanged = NewAppointment(uow, userId, 2)
            ' An appointment last updated a day ago is not sent on the second pass, while the
            ' renamed one, touched now, is updated in place: the same event id, Sequence 1, and
            ' exactly one event with the new name.
            unchanged.AppointmentLastUpdated = Now.AddDays(-1)
            uow.GetObjectByKey(Of Clients)(taken.Client.ClientGUID).ClientFirstLastName = "Renamed " & userId
            uow.GetObjectByKey(Of Appointments)(taken.AppointmentGUID).AppointmentLastUpdated = Now
            uow.CommitChanges()
        End Using
        ' A new Main runs the second pass, so whatever decides which appointments changed must
        ' outlast the first instance.
        view.Run(Sub() Call New Main(userId, view, False).ProcessCal(False))
        Assert.Null(GEventId(unchanged))
        Assert.Equal(sent.Id, GEventId(taken))
        Assert.Equal(1, EventOf(gcal, taken).Sequence)
        Assert.Single(AllEvents(gcal), Function(e) e.Summary = "Renamed " & userId)
    End Sub

    <Fact>
    Sub ProcessCal_WithClear_EmptiesTheCalendarPageByPage_ThenSendsEveryAppointment()
        Dim userId = NewUser(), view As New View(), gcal = Connect(userId, view)
        Dim appointments As New List(Of Appointments)
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            appointments.Add(NewAppointment(uow, userId, 1))
            appointments.Add(NewAppointment(uow, userId, 2))
            uow.CommitChanges()
        End Using
        view.Run(Sub() gcal.ProcessCal(False))
        Dim firstIds = appointments.Select(AddressOf GEventId).ToList()
        ' Three events the program never sent are added; after ProcessCal(True) the calendar must
        ' hold exactly one event per appointment, each with a new id.
        For i = 1 To 3
            gcal.Service.Events.Insert(New [Event] With {.Summary = "Not sent by MPGCal"}, Calendar).Execute()
        Next
        view.Run(Sub() gcal.ProcessCal(True))
        Dim left = AllEvents(gcal)
        ' Both sides are ordered by id because neither the listing order nor the list order is
        ' assumed.
        Assert.Equal(appointments.Select(AddressOf GEventId).OrderBy(Function(id) id), left.Select(Function(e) e.Id).OrderBy(Function(id) id))
        Assert.Empty(firstIds.Intersect(left.Select(Function(e) e.Id)))
    End Sub

    <Fact>
    Sub AddOrUpdateAppointment_SendsWhatTheUserIncludes_AndUpdatesTheSameEvent()
        ' The second pass clears cancellation, label and notes, and the expected event changes to
        ' match: a plain summary, no colour, "Location Not Set" and "Notes: None".
        Dim userId = NewUser(includes:=31), view As New View(), gcal = Connect(userId, view)
        Dim appointment As Appointments
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            appointment = NewAppointment(uow, userId, 1)
            With appointment
                .AppointmentCancelled = True
                .AppointmentNotes = "Bring scans"
                .LabelID = userId
                .Client.PhoneNumbers = "M: 0400 000 001" & vbCrLf
                .AppointmentItemGUID = New Items(uow) With {.ItemGUID = Guid.NewGuid(), .ItemDescription = "Initial consultation"}
                .AppointmentReferralGUID = New Referrals(uow) With {.ReferralGUID = Guid.NewGuid(), .ReferredBy = "Dr Brown"}
            End With
            ' The location reaches the event through a Locations row that shares the appointment's
            ' LabelID.
            Dim location As New Locations(uow) With {.LabelID = userId, .Location = "Main Street Rooms"}
            Dim primary As New Email(uow) With {.EmailGUID = Guid.NewGuid(), .Client = appointment.Client, .EmailAddress = "john@example.com", .PrimaryEmail = True}
            uow.CommitChanges()
        End Using
        view.Run(Sub() gcal.AddOrUpdateAppointment(appointment.AppointmentGUID))
        Dim sent = EventOf(gcal, appointment)
        Assert.Equal("[Cancelled] " & appointment.Client.ClientFirstLastName, sent.Summary)
        Assert.Equal("4", sent.ColorId)
        Assert.Equal("Main Street Rooms", sent.Location)
        Assert.Equal(appointment.AppointmentStartTime, sent.Start.DateTime.Value)
        ' The expected lines are notes, item, phone with its own trailing line break dropped, the
        ' primary email marked with an asterisk, and the referral visit number; the empty last
        ' item makes the description end with a line break.
        Assert.Equal(String.Join(vbCrLf, "Notes: Bring scans", "Initial consultation", "M: 0400 000 001", "E: john@example.com*",
                                 "Referral: Dr Brown - visit 1", ""), sent.Description)

        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim changed = uow.GetObjectByKey(Of Appointments)(appointment.AppointmentGUID)
            changed.AppointmentCancelled = False
            changed.LabelID = Nothing
            changed.AppointmentNotes = Nothing
            uow.CommitChanges()
        End Using
        view.Run(Sub() gcal.AddOrUpdateAppointment(appointment.AppointmentGUID))
        Dim updated = EventOf(gcal, appointment)
        ' The update reuses the event recorded in the GEvent row instead of making a new one.
        Assert.Equal(sent.Id, updated.Id)
        Assert.Equal(appointment.Client.ClientFirstLastName, updated.Summary)
        Assert.Null(updated.ColorId)
        Assert.Equal("Location Not Set", updated.Location)
        Assert.StartsWith("Notes: None" & vbCrLf, updated.Description)

        ' Saved while a full sync that takes it is sending: the save waits for the sync, and one event is sent.
        Dim syncing = Connect(NewUser(), view), savedDuringSync, alsoSynced As Appointments
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            savedDuringSync = NewAppointment(uow, syncing.UserID, 1)
            alsoSynced = NewAppointment(uow, syncing.UserID, 2)
            uow.CommitChanges()
        End Using
        ' ProcessCal returns before the sync ends, and the wait below lets the save start only
        ' once the sync has reached its insert step.
        syncing.ProcessCal(False)
        Assert.True(SpinWait.SpinUntil(Function() view.Messages.Contains("Inserting Appointments in Google Calendar..."), 60000))
        view.Run(Sub() syncing.AddOrUpdateAppointment(savedDuringSync.AppointmentGUID))
        ' Exactly one event carries the client's name, and its id is the one recorded for the
        ' appointment, so the save and the sync did not each make an event.
        Assert.Equal(GEventId(savedDuringSync), Assert.Single(AllEvents(syncing), Function(e) e.Summary = savedDuringSync.Client.ClientFirstLastName).Id)
        Assert.NotNull(GEventId(alsoSynced))
    End Sub

    <Fact>
    Sub DeleteAppointment_RemovesTheEventAndItsRow_OrKeepsOnlyTheErrorWhenTheEventIsGone()
        Dim userId = NewUser(), view As New View(), gcal = Connect(userId, view)
        Dim appointment, goneFromGoogle As Appointments
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            appointment = NewAppointment(uow, userId, 1)
            goneFromGoogle = NewAppointment(uow, userId, 2)
            uow.CommitChanges()
        End Using
        view.Run(Sub() gcal.ProcessCal(False))
        Dim eventId = GEventId(appointment)
        gcal.DeleteAppointment(appointment.AppointmentGUID)
        Assert.Null(gcal.ErrorMsg)
        Assert.Null(GEventId(appointment))
        ' Google answers 404 for the removed event, which shows that the delete reached the
        ' calendar as well as the database.
        Assert.Equal(404, Assert.Throws(Of Google.GoogleApiException)(Sub() gcal.Service.Events.Get(Calendar, eventId).Execute()).Error.Code)

        ' The event is deleted in Google first, so DeleteAppointment fails, sets ErrorMsg and
        ' leaves the GEvent row in place.
        gcal.Service.Events.Delete(Calendar, GEventId(goneFromGoogle)).Execute()
        gcal.DeleteAppointment(goneFromGoogle.AppointmentGUID)
        Assert.NotNull(gcal.ErrorMsg)
        Assert.NotNull(GEventId(goneFromGoogle))
    End Sub

    <Fact>
    Sub NothingIsSent_WhileGoogleSyncIsOff()
        Dim userId = NewUser(enabled:=False), view As New View(), gcal = Connect(userId, view)
        Dim appointment As Appointments
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            appointment = NewAppointment(uow, userId, 1)
            uow.CommitChanges()
        End Using
        ' With sync off, neither call reports progress or an end, so Run cannot be used; a fixed
        ' two-second sleep gives any stray work time to show.
        gcal.ProcessCal(False)
        gcal.AddOrUpdateAppointment(appointment.AppointmentGUID)
        Thread.Sleep(2000)
        Assert.Empty(view.Messages)
        Assert.Null(GEventId(appointment))
    End Sub

    <Fact>
    Sub DatabaseDataStore_GivesBackTheCommittedToken_AndRefusesAnEmptyKey()
        Dim userId = NewUser()
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim store As New DatabaseDataStore(uow, uow.GetObjectByKey(Of Users)(userId))
            ' The key must be checked before any task is returned, because Assert.Throws calls the
            ' lambda without waiting on the task.
            store.StoreAsync("login", New TokenResponse With {.AccessToken = "at-1", .RefreshToken = "rt-1"}).Wait()
            Assert.Throws(Of ArgumentException)(Sub() store.StoreAsync("", New TokenResponse()))
        End Using
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            ' A second unit of work reads the token back, so StoreAsync must have committed it and
            ' not only kept it in memory.
            Dim store As New DatabaseDataStore(uow, uow.GetObjectByKey(Of Users)(userId))
            Assert.Equal("rt-1", store.GetAsync(Of TokenResponse)("login").Result.RefreshToken)
        End Using
    End Sub

    <Fact>
    Sub ReferralInfo_CountsTheVisitsOfTheReferralUpToThisOne()
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            Dim referral As New Referrals(uow) With {.ReferralGUID = Guid.NewGuid(), .ReferredBy = "Dr Brown"}
            ' The appointments fall on days 3, 1 and 2 with practitioner 0; the visit number
            ' follows date order, so the day-3 appointment is visit 3 and the day-1 appointment is
            ' visit 1.
            Dim visits = {3, 1, 2}.Select(Function(day) NewAppointment(uow, 0, day)).ToList()
            visits.ForEach(Sub(a) a.AppointmentReferralGUID = referral)
            uow.CommitChanges()
            Assert.Equal("Referral: Dr Brown - visit 3" & vbCrLf, New ReferralInfo(referral, visits(0).AppointmentGUID).ReferralInfoString)
            Assert.Equal("Referral: Dr Brown - visit 1" & vbCrLf, New ReferralInfo(referral, visits(1).AppointmentGUID).ReferralInfoString)
            ' A missing referral gives an empty string rather than a line.
            Assert.Equal("", New ReferralInfo(Nothing, visits(1).AppointmentGUID).ReferralInfoString)
        End Using
    End Sub
End Class
