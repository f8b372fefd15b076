-- AlneTor database schema and seed rows (T-SQL for Microsoft SQL Server).
-- Run on an empty database named Jalrolia. The SQL Server stand-in under stubs/ runs it on a new database file.

CREATE TABLE stgJalroliaLog (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strStamp varchar(20),
    dtLog varchar(25),
    strType varchar(20),
    strProcess nvarchar(100),
    strAction nvarchar(100),
    txtLog nvarchar(max),
    blnEmail int NOT NULL DEFAULT 0
);
CREATE TABLE logJalrolia (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strStamp varchar(20),
    dtLog varchar(25),
    strType varchar(20),
    strProcess nvarchar(100),
    strAction nvarchar(100),
    txtLog nvarchar(max),
    blnEmail int NOT NULL DEFAULT 0
);

CREATE TABLE mstCompany (
    CompanyID int PRIMARY KEY,
    strCompany varchar(50),
    strFYStart varchar(2),
    strFYEnd varchar(2)
);
CREATE TABLE mstPeriod (
    strPeriod varchar(6) PRIMARY KEY,
    intFiscalYear int,
    intCalendarYear int,
    intFiscalQuarter int,
    intCalendarQuarter int,
    intFiscalMonth int,
    intCalendarMonth int,
    strMonth varchar(20)
);
CREATE TABLE sysQuery (
    ID int PRIMARY KEY,
    memQuery nvarchar(max)
);
CREATE TABLE dlyDataWarehouse (
    dtStamp varchar(20),
    strDate varchar(8),
    intCustomers int,
    intProducts int
);
CREATE TABLE dwdCustomer (
    strCustomerNo varchar(20) PRIMARY KEY,
    strCustomerName nvarchar(200)
);
CREATE TABLE dwdProduct (
    strProdCode varchar(20) PRIMARY KEY,
    strProductDesc nvarchar(200)
);
CREATE TABLE stgOffconSurvey (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strCustomerName nvarchar(200),
    strProdCode varchar(20),
    strProductDesc nvarchar(200),
    blnDistribution bit,
    dblRSP float,
    blnDisplayBin bit,
    blnDisplayGondola bit,
    blnDisplayTill bit,
    intFacings int,
    blnShelvingAccessible bit,
    blnShelvingPlinth bit,
    blnShelvingNone bit,
    strDateSurveyed varchar(8),
    blnLocation_AbsolutBlue_Next_To_White_Spirits bit,
    blnLocation_AbsolutFlavours_Next_To_AbsolutBlue bit,
    blnLocation_BlackGrouse_Next_To_TFG bit,
    blnLocation_Bombay_Next_To_White_Spirits bit,
    blnLocation_FamousGrouse_Next_To_Bells bit,
    blnLocation_JSDB_Next_To_White_JackDaniels bit,
    blnLocation_SocoLiquerCategory bit,
    blnLocation_Soco_Next_To_SpicedGold bit,
    blnLocation_SocoWhiskeyCategory bit,
    blnLocation_TullamoreDew_Next_To_Jameson bit,
    blnDisplay_Pallet bit,
    blnDisplay_PDU bit
);
CREATE TABLE dwfOffconSurvey (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strCustomerName nvarchar(200),
    strProdCode varchar(20),
    strProductDesc nvarchar(200),
    blnDistribution bit,
    dblRSP float,
    blnDisplayBin bit,
    blnDisplayGondola bit,
    blnDisplayTill bit,
    intFacings int,
    blnShelvingAccessible bit,
    blnShelvingPlinth bit,
    blnShelvingNone bit,
    strDateSurveyed varchar(8),
    blnLocation_AbsolutBlue_Next_To_White_Spirits bit,
    blnLocation_AbsolutFlavours_Next_To_AbsolutBlue bit,
    blnLocation_BlackGrouse_Next_To_TFG bit,
    blnLocation_Bombay_Next_To_White_Spirits bit,
    blnLocation_FamousGrouse_Next_To_Bells bit,
    blnLocation_JSDB_Next_To_White_JackDaniels bit,
    blnLocation_SocoLiquerCategory bit,
    blnLocation_Soco_Next_To_SpicedGold bit,
    blnLocation_SocoWhiskeyCategory bit,
    blnLocation_TullamoreDew_Next_To_Jameson bit,
    blnDisplay_Pallet bit,
    blnDisplay_PDU bit,
    strPeriod varchar(6),
    blnDelete int NOT NULL DEFAULT 0
);
CREATE TABLE stgOnconSurvey (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strCustomerName nvarchar(200),
    strBrand nvarchar(100),
    blnDistribution bit,
    dblRSP float,
    blnPermanentVisibility bit,
    blnTemporaryVisibility bit,
    blnDisplayOptic bit,
    blnDisplaySpeedRail bit,
    blnVisibleAccessories bit,
    blnVisibleClothing bit,
    blnVisibleMenu bit,
    blnVisibleSignage bit,
    strDateSurveyed varchar(8),
    blnBrandedWallsMirrors bit,
    blnLightBoxes bit,
    blnFridges bit,
    blnBrandArea bit,
    blnPlinth bit,
    blnPerfectServeTools bit,
    blnGeneralVisibility bit
);
CREATE TABLE dwfOnconSurvey (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strCustomerName nvarchar(200),
    strBrand nvarchar(100),
    blnDistribution bit,
    dblRSP float,
    blnPermanentVisibility bit,
    blnTemporaryVisibility bit,
    blnDisplayOptic bit,
    blnDisplaySpeedRail bit,
    blnVisibleAccessories bit,
    blnVisibleClothing bit,
    blnVisibleMenu bit,
    blnVisibleSignage bit,
    strDateSurveyed varchar(8),
    blnBrandedWallsMirrors bit,
    blnLightBoxes bit,
    blnFridges bit,
    blnBrandArea bit,
    blnPlinth bit,
    blnPerfectServeTools bit,
    blnGeneralVisibility bit,
    strPeriod varchar(6),
    blnDelete int NOT NULL DEFAULT 0
);
CREATE TABLE stgRepCalls (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strDate varchar(8),
    strRepName nvarchar(100),
    RepID varchar(20),
    strRegionDesc2 nvarchar(100),
    intAppointmentScheduled int,
    intAppointmentOpen int,
    intAppointmentCompleted int,
    intAppointmentCompletedNoAccount int,
    intAppointmentCancelled int,
    intOutOfOfficeScheduled int,
    intSpecialActivityScheduled int,
    memOutOfOfficeDetails nvarchar(max),
    memSpecialActivityDetails nvarchar(max),
    intSurveyOn int,
    intSurveyOff int,
    intOrders int
);
CREATE TABLE dwfRepCalls (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strDate varchar(8),
    strRepName nvarchar(100),
    RepID varchar(20),
    strRegionDesc2 nvarchar(100),
    intAppointmentScheduled int,
    intAppointmentOpen int,
    intAppointmentCompleted int,
    intAppointmentCompletedNoAccount int,
    intAppointmentCancelled int,
    intOutOfOfficeScheduled int,
    intSpecialActivityScheduled int,
    memOutOfOfficeDetails nvarchar(max),
    memSpecialActivityDetails nvarchar(max),
    intSurveyOn int,
    intSurveyOff int,
    intOrders int,
    strPeriod varchar(6),
    blnDelete int NOT NULL DEFAULT 0
);
CREATE TABLE dwfOffconPromo (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strProdCode varchar(20),
    strPromotion nvarchar(200),
    strPeriod varchar(6)
);
CREATE TABLE dwfOnconPromo (
    ID int IDENTITY(1,1) PRIMARY KEY,
    strCustomerNo varchar(20),
    strBrand nvarchar(100),
    strPromotion nvarchar(200),
    strPeriod varchar(6)
);
CREATE TABLE mstUser (
    UserID int PRIMARY KEY,
    strUserName nvarchar(100),
    strEmail varchar(200),
    refManagerExecutiveID int
);
CREATE TABLE fsrRequestType (
    RequestTypeID int PRIMARY KEY,
    strRequestType nvarchar(100),
    blnActive bit
);
CREATE TABLE fsrRequisition (
    RequisitionID int PRIMARY KEY,
    strPinkSlipNumber varchar(20),
    refUserID int,
    refRequestTypeID int,
    dtDate datetime,
    strRegion nvarchar(100),
    strExpense nvarchar(100),
    strBillToAccount varchar(20),
    strShipToAccount varchar(20),
    strContactPerson nvarchar(100),
    txtRequestDetail nvarchar(max),
    strContactNumber varchar(50),
    blnDelivery bit,
    strStatus varchar(20),
    strInvoiceNumber varchar(20),
    dtLastEdit datetime,
    strAuthorizedBy nvarchar(100),
    refManagerID int,
    refAlternateManagerID int,
    refExecutiveManagerID int
);
CREATE TABLE fsrItem (
    ItemID int IDENTITY(1,1) PRIMARY KEY,
    refRequisitionID int,
    strItem nvarchar(200),
    dblTotal float
);
GO

INSERT INTO mstCompany (CompanyID, strCompany, strFYStart, strFYEnd) VALUES (1, 'TORTERIO', '07', '06');
INSERT INTO mstPeriod (strPeriod, intFiscalYear, intCalendarYear, intFiscalQuarter, intCalendarQuarter, intFiscalMonth, intCalendarMonth, strMonth) VALUES
('202501', 2025, 2025, 3, 1, 7, 1, 'January'),
('202502', 2025, 2025, 3, 1, 8, 2, 'February'),
('202503', 2025, 2025, 3, 1, 9, 3, 'March'),
('202504', 2025, 2025, 4, 2, 10, 4, 'April'),
('202505', 2025, 2025, 4, 2, 11, 5, 'May'),
('202506', 2025, 2025, 4, 2, 12, 6, 'June'),
('202507', 2026, 2025, 1, 3, 1, 7, 'July'),
('202508', 2026, 2025, 1, 3, 2, 8, 'August'),
('202509', 2026, 2025, 1, 3, 3, 9, 'September'),
('202510', 2026, 2025, 2, 4, 4, 10, 'October'),
('202511', 2026, 2025, 2, 4, 5, 11, 'November'),
('202512', 2026, 2025, 2, 4, 6, 12, 'December'),
('202601', 2026, 2026, 3, 1, 7, 1, 'January'),
('202602', 2026, 2026, 3, 1, 8, 2, 'February'),
('202603', 2026, 2026, 3, 1, 9, 3, 'March'),
('202604', 2026, 2026, 4, 2, 10, 4, 'April'),
('202605', 2026, 2026, 4, 2, 11, 5, 'May'),
('202606', 2026, 2026, 4, 2, 12, 6, 'June'),
('202607', 2027, 2026, 1, 3, 1, 7, 'July'),
('202608', 2027, 2026, 1, 3, 2, 8, 'August'),
('202609', 2027, 2026, 1, 3, 3, 9, 'September'),
('202610', 2027, 2026, 2, 4, 4, 10, 'October'),
('202611', 2027, 2026, 2, 4, 5, 11, 'November'),
('202612', 2027, 2026, 2, 4, 6, 12, 'December');
INSERT INTO sysQuery (ID, memQuery) VALUES
(21, N'UPDATE dwfOffconSurvey SET strCustomerName = s.strCustomerName, strProductDesc = s.strProductDesc, blnDistribution = s.blnDistribution, dblRSP = s.dblRSP, blnDisplayBin = s.blnDisplayBin, blnDisplayGondola = s.blnDisplayGondola, blnDisplayTill = s.blnDisplayTill, intFacings = s.intFacings, blnShelvingAccessible = s.blnShelvingAccessible, blnShelvingPlinth = s.blnShelvingPlinth, blnShelvingNone = s.blnShelvingNone, blnLocation_AbsolutBlue_Next_To_White_Spirits = s.blnLocation_AbsolutBlue_Next_To_White_Spirits, blnLocation_AbsolutFlavours_Next_To_AbsolutBlue = s.blnLocation_AbsolutFlavours_Next_To_AbsolutBlue, blnLocation_BlackGrouse_Next_To_TFG = s.blnLocation_BlackGrouse_Next_To_TFG, blnLocation_Bombay_Next_To_White_Spirits = s.blnLocation_Bombay_Next_To_White_Spirits, blnLocation_FamousGrouse_Next_To_Bells = s.blnLocation_FamousGrouse_Next_To_Bells, blnLocation_JSDB_Next_To_White_JackDaniels = s.blnLocation_JSDB_Next_To_White_JackDaniels, blnLocation_SocoLiquerCategory = s.blnLocation_SocoLiquerCategory, blnLocation_Soco_Next_To_SpicedGold = s.blnLocation_Soco_Next_To_SpicedGold, blnLocation_SocoWhiskeyCategory = s.blnLocation_SocoWhiskeyCategory, blnLocation_TullamoreDew_Next_To_Jameson = s.blnLocation_TullamoreDew_Next_To_Jameson, blnDisplay_Pallet = s.blnDisplay_Pallet, blnDisplay_PDU = s.blnDisplay_PDU, blnDelete = 0 FROM stgOffconSurvey AS s WHERE dwfOffconSurvey.strCustomerNo = s.strCustomerNo AND dwfOffconSurvey.strProdCode = s.strProdCode AND dwfOffconSurvey.strDateSurveyed = s.strDateSurveyed'),
(22, N'INSERT INTO dwfOffconSurvey (strCustomerNo, strCustomerName, strProdCode, strProductDesc, blnDistribution, dblRSP, blnDisplayBin, blnDisplayGondola, blnDisplayTill, intFacings, blnShelvingAccessible, blnShelvingPlinth, blnShelvingNone, strDateSurveyed, blnLocation_AbsolutBlue_Next_To_White_Spirits, blnLocation_AbsolutFlavours_Next_To_AbsolutBlue, blnLocation_BlackGrouse_Next_To_TFG, blnLocation_Bombay_Next_To_White_Spirits, blnLocation_FamousGrouse_Next_To_Bells, blnLocation_JSDB_Next_To_White_JackDaniels, blnLocation_SocoLiquerCategory, blnLocation_Soco_Next_To_SpicedGold, blnLocation_SocoWhiskeyCategory, blnLocation_TullamoreDew_Next_To_Jameson, blnDisplay_Pallet, blnDisplay_PDU, strPeriod, blnDelete) SELECT s.strCustomerNo, s.strCustomerName, s.strProdCode, s.strProductDesc, s.blnDistribution, s.dblRSP, s.blnDisplayBin, s.blnDisplayGondola, s.blnDisplayTill, s.intFacings, s.blnShelvingAccessible, s.blnShelvingPlinth, s.blnShelvingNone, s.strDateSurveyed, s.blnLocation_AbsolutBlue_Next_To_White_Spirits, s.blnLocation_AbsolutFlavours_Next_To_AbsolutBlue, s.blnLocation_BlackGrouse_Next_To_TFG, s.blnLocation_Bombay_Next_To_White_Spirits, s.blnLocation_FamousGrouse_Next_To_Bells, s.blnLocation_JSDB_Next_To_White_JackDaniels, s.blnLocation_SocoLiquerCategory, s.blnLocation_Soco_Next_To_SpicedGold, s.blnLocation_SocoWhiskeyCategory, s.blnLocation_TullamoreDew_Next_To_Jameson, s.blnDisplay_Pallet, s.blnDisplay_PDU, LEFT(s.strDateSurveyed, 6), 0 FROM stgOffconSurvey AS s WHERE NOT EXISTS (SELECT 1 FROM dwfOffconSurvey AS d WHERE d.strCustomerNo = s.strCustomerNo AND d.strProdCode = s.strProdCode AND d.strDateSurveyed = s.strDateSurveyed)'),
(23, N'UPDATE dwfOnconSurvey SET strCustomerName = s.strCustomerName, blnDistribution = s.blnDistribution, dblRSP = s.dblRSP, blnPermanentVisibility = s.blnPermanentVisibility, blnTemporaryVisibility = s.blnTemporaryVisibility, blnDisplayOptic = s.blnDisplayOptic, blnDisplaySpeedRail = s.blnDisplaySpeedRail, blnVisibleAccessories = s.blnVisibleAccessories, blnVisibleClothing = s.blnVisibleClothing, blnVisibleMenu = s.blnVisibleMenu, blnVisibleSignage = s.blnVisibleSignage, blnBrandedWallsMirrors = s.blnBrandedWallsMirrors, blnLightBoxes = s.blnLightBoxes, blnFridges = s.blnFridges, blnBrandArea = s.blnBrandArea, blnPlinth = s.blnPlinth, blnPerfectServeTools = s.blnPerfectServeTools, blnGeneralVisibility = s.blnGeneralVisibility, blnDelete = 0 FROM stgOnconSurvey AS s WHERE dwfOnconSurvey.strCustomerNo = s.strCustomerNo AND dwfOnconSurvey.strBrand = s.strBrand AND dwfOnconSurvey.strDateSurveyed = s.strDateSurveyed'),
(24, N'INSERT INTO dwfOnconSurvey (strCustomerNo, strCustomerName, strBrand, blnDistribution, dblRSP, blnPermanentVisibility, blnTemporaryVisibility, blnDisplayOptic, blnDisplaySpeedRail, blnVisibleAccessories, blnVisibleClothing, blnVisibleMenu, blnVisibleSignage, strDateSurveyed, blnBrandedWallsMirrors, blnLightBoxes, blnFridges, blnBrandArea, blnPlinth, blnPerfectServeTools, blnGeneralVisibility, strPeriod, blnDelete) SELECT s.strCustomerNo, s.strCustomerName, s.strBrand, s.blnDistribution, s.dblRSP, s.blnPermanentVisibility, s.blnTemporaryVisibility, s.blnDisplayOptic, s.blnDisplaySpeedRail, s.blnVisibleAccessories, s.blnVisibleClothing, s.blnVisibleMenu, s.blnVisibleSignage, s.strDateSurveyed, s.blnBrandedWallsMirrors, s.blnLightBoxes, s.blnFridges, s.blnBrandArea, s.blnPlinth, s.blnPerfectServeTools, s.blnGeneralVisibility, LEFT(s.strDateSurveyed, 6), 0 FROM stgOnconSurvey AS s WHERE NOT EXISTS (SELECT 1 FROM dwfOnconSurvey AS d WHERE d.strCustomerNo = s.strCustomerNo AND d.strBrand = s.strBrand AND d.strDateSurveyed = s.strDateSurveyed)'),
(29, N'UPDATE dwfRepCalls SET strRepName = s.strRepName, strRegionDesc2 = s.strRegionDesc2, intAppointmentScheduled = s.intAppointmentScheduled, intAppointmentOpen = s.intAppointmentOpen, intAppointmentCompleted = s.intAppointmentCompleted, intAppointmentCompletedNoAccount = s.intAppointmentCompletedNoAccount, intAppointmentCancelled = s.intAppointmentCancelled, intOutOfOfficeScheduled = s.intOutOfOfficeScheduled, intSpecialActivityScheduled = s.intSpecialActivityScheduled, memOutOfOfficeDetails = s.memOutOfOfficeDetails, memSpecialActivityDetails = s.memSpecialActivityDetails, intSurveyOn = s.intSurveyOn, intSurveyOff = s.intSurveyOff, intOrders = s.intOrders, blnDelete = 0 FROM stgRepCalls AS s WHERE dwfRepCalls.strDate = s.strDate AND dwfRepCalls.RepID = s.RepID'),
(30, N'INSERT INTO dwfRepCalls (strDate, strRepName, RepID, strRegionDesc2, intAppointmentScheduled, intAppointmentOpen, intAppointmentCompleted, intAppointmentCompletedNoAccount, intAppointmentCancelled, intOutOfOfficeScheduled, intSpecialActivityScheduled, memOutOfOfficeDetails, memSpecialActivityDetails, intSurveyOn, intSurveyOff, intOrders, strPeriod, blnDelete) SELECT s.strDate, s.strRepName, s.RepID, s.strRegionDesc2, s.intAppointmentScheduled, s.intAppointmentOpen, s.intAppointmentCompleted, s.intAppointmentCompletedNoAccount, s.intAppointmentCancelled, s.intOutOfOfficeScheduled, s.intSpecialActivityScheduled, s.memOutOfOfficeDetails, s.memSpecialActivityDetails, s.intSurveyOn, s.intSurveyOff, s.intOrders, LEFT(s.strDate, 6), 0 FROM stgRepCalls AS s WHERE NOT EXISTS (SELECT 1 FROM dwfRepCalls AS d WHERE d.strDate = s.strDate AND d.RepID = s.RepID)');
GO
