-- A school in status 1 for the export tests: learners, leavers, personnel, governing body and incidents.
INSERT INTO General_Info (EmisCode, District, ProvincialDep, PostAddress1, PostCode, Address1, TelCode1, Telephone1, EMail, TSSchoolStatus, TSTransactionCategory, TSStatusFlag)
  VALUES ('500123456', 'Tshwane South', 'Gauteng', 'PO Box 1', '0001', '1 School Street', '012', '3456789', 'office@school.test', 1, 3, 2);
INSERT INTO LuritsDatabaseDeployment (DeploymentCode, DeploymentDate) VALUES ('D1', '2026-01-10 08:00:00');
INSERT INTO Classes (ClassName, Type) VALUES ('7A', 1);

INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, ReasonForNoIDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, Citizenship, TSTransactionCategory, TSStatusFlag)
  VALUES ('A001', '', 'C', 1, '2020/01/15', 'Mokoena', 'Thabo', '1301015009087', NULL, '20130101', 'African', 'Male', 0, 7, 1, 2, 2, 2, 0, 'South Africa', 5, 2);
INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, ReasonForNoIDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, Citizenship, TSTransactionCategory, TSStatusFlag)
  VALUES ('A002', '123456789', 'C', 1, '2019/01/15', 'Naidoo', 'Priya', '1205050012083', NULL, '20120505', 'Indian', 'Female', 0, 7, 1, 2, 2, 2, 0, 'South Africa', 7, 2);
INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, ReasonForNoIDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, Citizenship, TSTransactionCategory, TSStatusFlag)
  VALUES ('A003', '', 'C', 1, '2020/01/15', 'Smith', 'Anna', '1302025009088', NULL, '20130202', 'White', 'Female', 0, 7, 1, 2, 2, 2, 0, 'South Africa', 5, 0);
INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, ReasonForNoIDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, Citizenship, TSTransactionCategory, TSStatusFlag)
  VALUES ('A004', '', 'C', 1, '2020/01/15', 'Dlamini', 'Sipho', '1303035009089', NULL, '20130303', 'African', 'Male', 0, 7, 1, 2, 2, 2, 0, 'South Africa', 6, 2);
INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, DateLeft, Reason, TSTransactionCategory, TSStatusFlag)
  VALUES ('A005', '223456789', 'A', 1, '2018/01/15', 'Botha', 'Karel', '1104045009080', '20110404', 'White', 'Male', 0, 7, 1, 1, 1, 1, 0, strftime('%Y', 'now') || '/03/01', 'Moved', 9, 2);
INSERT INTO Learner_Info (AccessionNo, LuritsNumber, Status, Class, TheDate, SName, FName, IDNo, BirthDate, Race, Gender, DeceasedParent, Grade, PreviousPlacementofSchool, HomeLanguage, InstructionLanguage, PreferredLanguage, LSENStatus, DateLeft, Reason, TSTransactionCategory, TSStatusFlag)
  VALUES ('A006', '323456789', 'A', 1, '2018/01/15', 'Zulu', 'Nomsa', '1106065009081', '20110606', 'African', 'Female', 0, 7, 1, 10, 10, 10, 0, strftime('%Y', 'now') || '/04/01', 'Deceased', 11, 2);

INSERT INTO Educators (LuritsNumber, Status, Title, FName, SName, Initials, IDNumber, PersalNumber, SACE, Gender, Race, BirthDate, Homelanguage, DateJoined, TSTransactionCategory, TSStatusFlag)
  VALUES (0, 'C', 'Mr', 'Johan', 'Pretorius', 'J', '7501015009082', '12345678', '1234567', 'Male', 'White', '19750101', 'Afrikaans', '2005/01/10', 13, 2);
INSERT INTO Educators (LuritsNumber, Status, Title, FName, SName, Initials, IDNumber, PersalNumber, SACE, Gender, Race, BirthDate, Homelanguage, DateJoined, TSTransactionCategory, TSStatusFlag)
  VALUES (423456789, 'C', 'Ms', 'Lerato', 'Khumalo', 'L', '8002020012084', '22345678', '2234567', 'Female', 'African', '19800202', 'IsiZulu', '2010/01/10', 14, 2);
INSERT INTO Educators (LuritsNumber, Status, Title, FName, SName, Initials, IDNumber, PersalNumber, SACE, Gender, Race, BirthDate, Homelanguage, DateJoined, TSTransactionCategory, TSStatusFlag)
  VALUES (523456789, 'A', 'Mr', 'Peter', 'Jacobs', 'P', '7003035009085', '32345678', '3234567', 'Male', 'Coloured', '19700303', 'English', '2000/01/10', 15, 2);
INSERT INTO StaffMembers (LuritsNumber, Status, Title, FName, SName, Initials, IDNumber, PersalNumber, Gender, Race, BirthDate, Homelanguage, DateJoined, TSTransactionCategory, TSStatusFlag)
  VALUES (623456789, 'A', 'Mrs', 'Grace', 'Mahlangu', 'G', '6504040012086', '42345678', 'Female', 'African', '19650404', 'IsiNdebele', '1999/01/10', 16, 2);
INSERT INTO Staffleave (LinkId, PersonnelCategory, "Year", DateStart, DateEnd, "Type", Days, Comment)
  VALUES (2, 'Educator', strftime('%Y', 'now'), '2026-02-01 00:00:00', '2026-02-05 00:00:00', 'Sick', 5, 'Flu');

INSERT INTO GovMembers (TypeOfMember, LinkID, Title, Initials, Fname, Sname, Gender, Race, LangHome, TelCode, TelNumber)
  VALUES ('Parent', 0, 'Mr', 'S', 'Sello', 'Moloi', 'Male', 'African', 'SeSotho', '012', '5550001');
INSERT INTO GovMemberShips (MemberID, GovType, Status, Capacity, DateElected, TermEnds)
  VALUES (1, 'SGB', 'A', 'Chairperson', '2024-03-01 00:00:00', '2027-03-01 00:00:00');

INSERT INTO Seriousincidents (datayear, IncDate, IncType, CompType, CompLinkID, CompName, CompGrade, PerpType, PerpLinkID, PerpName, PerpGrade, RepToPDE, RepToSACE, RepToSAP, StatusHearing, StatusSuspension, StatusWithdrawn, Comments)
  VALUES (strftime('%Y', 'now'), '2026-05-05 00:00:00', 1, 1, 1, '', 7, 3, 1, '', 0, 1, 0, 0, 1, 0, 0, 'Bullying');
