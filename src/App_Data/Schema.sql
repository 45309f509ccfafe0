-- The hospital system's tables that the CSSD machine schedule reads, in their plainest form.
CREATE TABLE Machine (MachineCode text PRIMARY KEY, MachineName text NOT NULL, MachineType text NOT NULL);
CREATE TABLE MachineSchedule (ScheduleCode serial PRIMARY KEY, HoCode text NOT NULL, MachineCode text NOT NULL REFERENCES Machine,
    FromTime timestamp NOT NULL, ToTime timestamp NOT NULL, BreakStartTime timestamp NOT NULL, BreakEndTime timestamp NOT NULL, SlotDuation int NOT NULL);
CREATE TABLE MachineBooking (MachineCode text REFERENCES Machine, SlotTime timestamp, PersonName text NOT NULL, PRIMARY KEY (MachineCode, SlotTime));
-- Read by the page's doctor schedule, which nothing calls.
CREATE TABLE Doctor (DoCode text PRIMARY KEY, DocName text, Speciality text);
CREATE TABLE Appointment (ApBk_No serial PRIMARY KEY, ApBk_HoCode text, ApBk_DocCode text, ApBk_AppDate timestamp, ApBk_PtNo text,
    ApBk_AppStandBy char(1), ApBk_AppConfirm char(1), ApBk_AppCancel char(1));
CREATE TABLE AppBlock (APBLK_NO serial PRIMARY KEY, AB_HoCode text, AB_DoctorCode text, AB_AppFrom timestamp, AB_AppTo timestamp, AB_BlockRemarks text);
