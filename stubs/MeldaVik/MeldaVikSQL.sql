-- Stand-in for the database of the host practice program MeldaVik: the tables and columns that
-- MeldaVik ZorgMail reads and writes, in SQL Server, with a few example rows.
-- Run on a SQL Server instance, e.g.: sqlcmd -S .\SQLEXPRESS -E -i MeldaVikSQL.sql
-- MeldaVik.reg then points the program at it (SQLOLEDB, integrated security).
CREATE DATABASE MeldaVikSQL;
GO
USE MeldaVikSQL;
GO

CREATE TABLE Profession (
    Profession_ID int NOT NULL PRIMARY KEY,
    Description_Dutch nvarchar(100) NOT NULL DEFAULT ''
);

CREATE TABLE Operator (
    Operator_ID int NOT NULL PRIMARY KEY,
    Title_ID int NOT NULL DEFAULT 0,
    Profession_ID int NOT NULL REFERENCES Profession (Profession_ID),
    Initials nvarchar(20) NOT NULL DEFAULT '',
    Operator_Prefix nvarchar(20) NOT NULL DEFAULT '',
    LastName nvarchar(100) NOT NULL DEFAULT '',
    RetirementCode_PreFix nvarchar(10) NOT NULL DEFAULT '',
    RetirementCode nvarchar(20) NOT NULL DEFAULT '',
    PracticeNumber nvarchar(20) NOT NULL DEFAULT '',
    InvoicePrivateOnOperator_ID int NOT NULL DEFAULT 0,
    ZorgMail nvarchar(200) NULL,
    Hosted_Mail_Key nvarchar(200) NULL,
    Card_ID int NOT NULL DEFAULT 0
);

CREATE TABLE TariffPrivate (
    TariffPrivate_ID int NOT NULL PRIMARY KEY,
    Description_Dutch nvarchar(200) NOT NULL DEFAULT ''
);

-- LastName holds "Achternaam, tussenvoegsel"; Debtor is the Patient_ID of the paying patient.
CREATE TABLE Patient (
    Patient_ID int NOT NULL PRIMARY KEY,
    Debtor int NOT NULL,
    Card_Number nvarchar(20) NOT NULL DEFAULT '',
    Initials nvarchar(20) NOT NULL DEFAULT '',
    LastName nvarchar(100) NOT NULL DEFAULT '',
    LastName_Partner nvarchar(100) NOT NULL DEFAULT '',
    Gender nvarchar(1) NOT NULL DEFAULT '',
    BirthDate datetime NULL,
    Address nvarchar(200) NOT NULL DEFAULT '',
    PostalCode nvarchar(10) NOT NULL DEFAULT '',
    City nvarchar(100) NOT NULL DEFAULT '',
    Invoice_ChipCard_Number nvarchar(30) NOT NULL DEFAULT '',
    Invoice_Sofi_Number nvarchar(20) NOT NULL DEFAULT ''
);

CREATE TABLE Letters (
    Letters_ID int IDENTITY(1, 1) PRIMARY KEY,
    Patient_ID int NOT NULL,
    Letters_URL nvarchar(400) NOT NULL
);

-- Treatment_ID is numbered by the program (MAX + 1), so it is no identity.
CREATE TABLE Treatment (
    Treatment_ID int NOT NULL PRIMARY KEY,
    Patient_ID int NOT NULL,
    Operator_ID int NOT NULL,
    InvoicePrivateOnOperator_ID int NOT NULL,
    InvoiceInsuranceOnOperator_ID int NOT NULL,
    TreatmentDate datetime NOT NULL,
    InvoicePrivate_ID int NOT NULL,
    InvoiceInsurance_ID int NOT NULL,
    Correction int NOT NULL
);

CREATE TABLE Item (
    Item_ID int IDENTITY(1, 1) PRIMARY KEY,
    Treatment_ID int NOT NULL,
    AmountElementSurfaces int NOT NULL,
    TariffPrivate_ID int NOT NULL,
    AmountPrivate money NOT NULL,
    AmountInsurance money NOT NULL,
    Authorization_Number nvarchar(50) NOT NULL DEFAULT ''
);
GO

INSERT INTO Profession (Profession_ID, Description_Dutch) VALUES (1, 'Tandarts');

INSERT INTO Operator (Operator_ID, Title_ID, Profession_ID, Initials, Operator_Prefix, LastName, RetirementCode_PreFix, RetirementCode,
    PracticeNumber, InvoicePrivateOnOperator_ID, ZorgMail, Hosted_Mail_Key, Card_ID)
VALUES (1, 3, 1, 'J.', 'van ', 'Dijk', '12', '345678', '12000001', 0, 'praktijk@zorgmail.nl', 'geheim', 1),
       (2, 4, 1, 'M.', '', 'Jansen', '12', '345679', '12000001', 1, NULL, NULL, 2);

INSERT INTO TariffPrivate (TariffPrivate_ID, Description_Dutch) VALUES (0, '10523'), (5972, 'ZorgMail bericht');

INSERT INTO Patient (Patient_ID, Debtor, Card_Number, Initials, LastName, Gender, BirthDate, Address, PostalCode, City,
    Invoice_ChipCard_Number, Invoice_Sofi_Number)
VALUES (104233, 104233, '104233', 'P.', 'Berg, van den', 'M', '1970-05-01', 'Dorpsstraat 1', '1234 AB', 'Utrecht', 'ABC1234567', '123456782');

INSERT INTO Treatment (Treatment_ID, Patient_ID, Operator_ID, InvoicePrivateOnOperator_ID, InvoiceInsuranceOnOperator_ID, TreatmentDate,
    InvoicePrivate_ID, InvoiceInsurance_ID, Correction)
VALUES (1, 104233, 1, 1, 1, '2026-01-05', 0, 0, 0);
GO
