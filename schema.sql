-- The FAC Console tables that the response service (002) and the sender service (004) use,
-- for PostgreSQL, with the settings and reference rows that they read.

CREATE TABLE ConfigInfo (
  ConfigKey  varchar(50) PRIMARY KEY,
  LongValue  numeric,
  TextValue  text
);

CREATE TABLE Reinsurer (
  ReinsurerID integer PRIMARY KEY,
  Name        varchar(100) NOT NULL
);

CREATE TABLE BenefitRef (
  BenefitID integer PRIMARY KEY,
  Name      varchar(100)
);

CREATE TABLE Rate (
  RateID    serial PRIMARY KEY,
  Factor    numeric,
  TableDesc varchar(100)
);

CREATE TABLE FlatExtraRef (
  FlatExtraCode integer PRIMARY KEY,
  Abbreviation  varchar(20)
);

CREATE TABLE ReinsurerStatusRef (
  ReinsurerStatusCode integer PRIMARY KEY,
  Name                varchar(50) NOT NULL
);

CREATE TABLE Applicant (
  ApplicantID serial PRIMARY KEY,
  CaseID      integer NOT NULL,
  FirstName   varchar(100),
  Surname     varchar(100)
);

CREATE TABLE CedingCaseBenefit (
  CedingCaseBenefitID serial PRIMARY KEY,
  CaseID              integer NOT NULL,
  ApplicantID         integer,
  BenefitRefID        integer,
  CedingCoRateID      integer,
  ReinsuranceAmt      numeric,
  UserDefText         varchar(100),
  UserDefNumber       numeric
);

CREATE TABLE Request (
  RequestID           serial PRIMARY KEY,
  CedingCaseBenefitID integer,
  CaseID              integer NOT NULL,
  ReinsurerID         integer,
  ContactID           integer,
  RequestDate         timestamp,
  SubmittedDate       timestamp,
  StatusCode          varchar(50)
);

CREATE TABLE Response (
  RequestID              integer NOT NULL,
  CaseID                 integer NOT NULL,
  ReinsurerStatusCode    integer,
  StatusCode             varchar(50),
  ApprovedReinsuranceAmt numeric,
  ReinsurerComments      text,
  InitialRateID          integer,
  FinalRateID            integer,
  InitialFlatExtraAmt    numeric,
  InitialFlatExtraCode   integer,
  InitialFlatExtraTime   numeric,
  FinalFlatExtraAmt      numeric,
  FinalFlatExtraCode     integer,
  FinalFlatExtraTime     numeric,
  FirstResponseDate      timestamp,
  LastResponseDate       timestamp
);

CREATE TABLE XMLResponseQueue (
  ID             integer NOT NULL,
  ContactID      integer NOT NULL,
  JobXML         text,
  RequestXML     text,
  ResponseXML    text,
  ResponseStatus varchar(20),
  ErrorMessage   text,
  TimeStart      timestamp,
  TimeStop       timestamp,
  Retry          integer NOT NULL DEFAULT 0,
  PRIMARY KEY (ID, ContactID)
);

CREATE TABLE XMLSendQueue (
  ID           integer NOT NULL,
  ContactID    integer NOT NULL,
  JobXML       text,
  RequestXML   text,
  SendStatus   varchar(20),
  ErrorMessage text,
  TimeStart    timestamp,
  TimeStop     timestamp,
  PRIMARY KEY (ID, ContactID)
);

-- Response service: Interval in minutes, StartTime and StopTime as hours of the day.
-- Sender service: Interval in seconds (used when SenderApp_StartTime is empty),
-- ReportSendTime as an hour of the day, ReportDate as the date of the last report.
INSERT INTO ConfigInfo (ConfigKey, LongValue, TextValue) VALUES
  ('SendingEnabled',           1,    NULL),
  ('ResponseApp_Retries',      3,    NULL),
  ('ResponseApp_Interval',     5,    NULL),
  ('ResponseApp_StartTime',    8,    NULL),
  ('ResponseApp_StopTime',     18,   NULL),
  ('Email',                    NULL, '127.0.0.1'),
  ('SenderApp_StartTime',      NULL, ''),
  ('SenderApp_Interval',       60,   NULL),
  ('SenderApp_Threads',        4,    NULL),
  ('SenderApp_ReportSendTime', 6,    NULL),
  ('SenderApp_ReportDate',     NULL, '01/01/2000');

INSERT INTO ReinsurerStatusRef (ReinsurerStatusCode, Name) VALUES
  (7, 'Not Taken'), (22, 'Processing'), (24, 'Approved'), (35, 'Declined');
