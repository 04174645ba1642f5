-- PostgreSQL tables of the myPractice.Data classes that MPGCal reads and writes.
CREATE TABLE Users (UserID integer PRIMARY KEY, UserFirstLastName text, GoogleLogin text, UnEncryptedGooglePW text,
  GoogleToken text, GCalId text, GoogleSyncEnabled boolean, LastGoogleSyncTime timestamp, LastGoogleEventTime timestamp,
  GSyncDaysPrev integer DEFAULT 14, GSyncDaysFwd integer DEFAULT 60, DefaultA4Printer text);
CREATE TABLE Clients (ClientGUID uuid PRIMARY KEY, ClientFirstLastName text, PhoneNumbers text);
CREATE TABLE Items (ItemGUID uuid PRIMARY KEY, ItemDescription text);
CREATE TABLE Referrals (ReferralGUID uuid PRIMARY KEY, ReferredBy text);
CREATE TABLE Locations (LabelID integer PRIMARY KEY, Location text);
CREATE TABLE Appointments (AppointmentGUID uuid PRIMARY KEY, TypeID integer DEFAULT 0, PractitionerID integer,
  AppointmentDate timestamp, AppointmentStartTime timestamp, AppointmentEndTime timestamp,
  AppointmentLastUpdated timestamp DEFAULT now(), AppointmentCancelled boolean DEFAULT false, Client uuid,
  LabelID integer, AppointmentNotes text DEFAULT '', AppointmentItemGUID uuid,
  AppointmentReferralGUID uuid);
CREATE TABLE Email (EmailGUID uuid PRIMARY KEY, Client uuid, EmailAddress text, PrimaryEmail boolean);
CREATE TABLE GEvent (AppointmentGUID uuid PRIMARY KEY, GEventID text);
