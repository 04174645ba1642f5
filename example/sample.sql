-- A practitioner, user 1, whose calendar on the Google server stand-in is practitioner@example.com, with a few
-- appointments. UnEncryptedGooglePW holds the code that the consent page gave the user, as the practice program keeps it.
INSERT INTO Users (UserID, UserFirstLastName, GoogleLogin, UnEncryptedGooglePW, GCalId, GoogleSyncEnabled, DefaultA4Printer)
  VALUES (1, 'Ann Lee', 'ann.lee@example.com', 'code-from-consent-page', 'practitioner@example.com', true, '31');
INSERT INTO Clients VALUES ('c0000000-0000-0000-0000-000000000001', 'John Smith', 'M: 0400 000 001' || E'\r\n'),
  ('c0000000-0000-0000-0000-000000000002', 'Mary Jones', 'H: 9000 0002' || E'\r\n');
INSERT INTO Email VALUES ('e0000000-0000-0000-0000-000000000001', 'c0000000-0000-0000-0000-000000000001', 'john@example.com', true),
  ('e0000000-0000-0000-0000-000000000002', 'c0000000-0000-0000-0000-000000000001', 'js@work.example.com', false);
INSERT INTO Locations VALUES (1, 'Main Street Rooms');
INSERT INTO Items VALUES ('10000000-0000-0000-0000-000000000001', 'Initial consultation');
INSERT INTO Referrals VALUES ('20000000-0000-0000-0000-000000000001', 'Dr Brown');
INSERT INTO Appointments (AppointmentGUID, PractitionerID, AppointmentDate, AppointmentStartTime, AppointmentEndTime,
    Client, LabelID, AppointmentNotes, AppointmentItemGUID, AppointmentReferralGUID, AppointmentCancelled) VALUES
  ('a0000000-0000-0000-0000-000000000001', 1, current_date + 1, current_date + 1 + time '09:00', current_date + 1 + time '09:30',
    'c0000000-0000-0000-0000-000000000001', 1, 'Bring scans', '10000000-0000-0000-0000-000000000001', '20000000-0000-0000-0000-000000000001', false),
  ('a0000000-0000-0000-0000-000000000002', 1, current_date + 2, current_date + 2 + time '10:00', current_date + 2 + time '10:30',
    'c0000000-0000-0000-0000-000000000002', NULL, '', NULL, NULL, true),
  ('a0000000-0000-0000-0000-000000000003', 1, current_date + 8, current_date + 8 + time '11:00', current_date + 8 + time '11:45',
    'c0000000-0000-0000-0000-000000000001', 1, '', NULL, '20000000-0000-0000-0000-000000000001', false);
